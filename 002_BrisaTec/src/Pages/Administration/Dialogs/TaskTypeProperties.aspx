<%@ Page Language="C#" Inherits="BrisaTec.TaskTypeProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<html><body><uc:Baseline id="MyBaseline" runat="server" />
<table><tr><td>Type</td><td><%= Server.HtmlEncode(m_strCaption) %></td></tr>
<tr><td>Attempts</td><td><input value="<%= m_nMaxAttempts %>" /></td></tr>
<tr><td>Retry after</td><td><input value="<%= m_nHour %>" size="2" />:<input value="<%= m_nMinute %>" size="2" /></td></tr>
<tr><td>E-mail</td><td><select><%= m_strEmailOption %></select></td></tr></table>
</body></html>
