<%@ Page Language="C#" Inherits="BrisaTec.Statistics" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>Statistics</title></head>
<body><form id="Form1" method="post" action="Statistics.aspx"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="Action" value="1">
<select name="sDate" onchange="if(this.value!='-1')this.form.submit()"><%= m_strOption %></select>
<input name="dtOfDeletion" placeholder="dd/mm/yyyy" title="<%= m_strMinDate %> - <%= m_strMaxDate %>">
<input type="submit" value="Delete older days" onclick="this.form.Action.value=2"></form>
<asp:Xml id="XmlList" runat="server" />
</body></html>
