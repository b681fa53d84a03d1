<%@ Page Language="C#" Inherits="BrisaTec.CommonDialogAsynch" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><body><form id="frmAsynch" runat="server"></form><p id="r" data-action="<%= (int)m_nAction %>"><%= m_nErrorId %> <%= HttpUtility.HtmlEncode(m_strErrorDescription) %></p>
<script>if(parent.saved)parent.saved(<%= m_nErrorId %>,'<%= HttpUtility.JavaScriptStringEncode(m_strErrorDescription) %>');</script></body></html>
