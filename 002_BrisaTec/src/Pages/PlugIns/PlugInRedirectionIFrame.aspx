<%@ Page Language="C#" Inherits="BrisaTec.PlugInRedirectionIFrame" AutoEventWireup="false" %>
<html><body onload="document.forms[0].submit()"><form method="post" action="<%= Server.HtmlEncode(m_MyPlugIn.Url) %>"><%= m_strParameters %></form></body></html>
