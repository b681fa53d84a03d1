<%@ Page Language="C#" Inherits="BrisaTec.DatabasesManagementIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>Databases</title>
<script>function act(f,a){f.ActionId.value=a;var s=[];f.querySelectorAll('input[name=bk]:checked').forEach(function(c){s.push(c.value);});f.DeleteBackup.value=s.join(';');}</script></head>
<body><% if (m_nAction != 0 && m_strErrorDescription != "") { %><p id="message" style="color:<%= m_nErrorId == -1 ? "red" : "green" %>"><%= Server.HtmlEncode(m_strErrorDescription) %></p><% } %>
<form id="Form1" method="post" action="DatabasesManagementIFrame.aspx"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="db" value="<%= (int)m_nDbType %>"><input type="hidden" name="ActionId"><input type="hidden" name="DeleteBackup">
Latest backup: <span id="latest"><%= m_strLatestBackup %></span><br>
<input type="submit" value="Backup" onclick="act(this.form,1)"> <input type="submit" value="Compact and repair" onclick="act(this.form,2)"> <input type="submit" value="Delete" onclick="act(this.form,3)">
<table><asp:Repeater id="MyRepeater" runat="server"><ItemTemplate><tr><td><input type="checkbox" name="bk" value="<%# ((System.Collections.Hashtable)Container.DataItem)["FileName"] %>"></td><td><%# ((System.Collections.Hashtable)Container.DataItem)["FileName"] %></td><td><%# ((System.Collections.Hashtable)Container.DataItem)["CreationDate"] %></td></tr></ItemTemplate></asp:Repeater></table>
</form></body></html>
