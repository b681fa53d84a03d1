<%@ Page Language="C#" Inherits="BrisaTec.SelMyViewAsynch" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><body><form id="Form1" runat="server"></form><p data-action="<%= (int)m_nAction %>"><%= m_nErrorId %> <%= HttpUtility.HtmlEncode(m_strErrorDescription) %></p></body></html>
