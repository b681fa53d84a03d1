<%@ Page Language="C#" Inherits="BrisaTec.About" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_strAbout %></title></head>
<body><h3><%= m_strAbout %></h3>
<p><%= m_strNameOfProduct %><br><%= m_strVersionOfProduct %><br><%= m_strLatestUpdate %><br><%= m_strDBDriver %></p>
<table><asp:Repeater id="rptVersion" runat="server"><ItemTemplate><tr><td><%# Eval("Name") %></td><td><%# ((BrisaTec.About.FileInformation)Container.DataItem).GetVersionInfo() %></td></tr></ItemTemplate></asp:Repeater></table>
<p><%= m_strAllRightReserved %></p></body></html>
