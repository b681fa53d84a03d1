<%@ Page Language="C#" Inherits="BrisaTec.ProfileSettingsAsynch" AutoEventWireup="false" %>
<form id="frmAsynch" runat="server"><r id="<%= m_nResult %>"><%= HttpUtility.HtmlEncode(m_strErrorMessage) %></r></form>
