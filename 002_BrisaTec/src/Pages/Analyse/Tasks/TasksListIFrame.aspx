<%@ Page Language="C#" Inherits="BrisaTec.TasksListIFrame" AutoEventWireup="false" %>
<html><head><script src="../../../Scripts/Menu.js"></script><script>
<%= m_strContextualMenu %>
var selectedId = 0;
if (<%= m_nErrorId %> != 0) alert("<%= m_strErrorDescription %>");
function select(id) { var r = document.getElementById("t" + selectedId); if (r) r.style.fontWeight = ""; selectedId = id; document.getElementById("t" + id).style.fontWeight = "bold"; }
function props(id) { window.open("../TaskProperties.aspx?TaskId=" + id + "&sry=<%= m_nSurveyId %>", "task", "width=700,height=600"); }
function AddTask() { props(0); }
function ShowProperties() { if (selectedId) props(selectedId); }
function DeleteTask() { if (selectedId) location.href = "TasksListIFrame.aspx?SurveyId=<%= m_nSurveyId %>&Action=1&TaskId=" + selectedId; }
</script></head><body>
<table><asp:Repeater id="rptTasks" runat="server"><ItemTemplate>
<tr id="t<%# Eval("[TaskId]") %>" class="<%# Eval("[ClassName]") %>" onmousedown="select(<%# Eval("[TaskId]") %>)" ondblclick="ShowProperties()">
<td><%# Server.HtmlEncode(Eval("[Caption]") + "") %></td><td><%# Server.HtmlEncode(Eval("[Description]") + "") %></td><td><%# Eval("[Type]") %></td></tr>
</ItemTemplate></asp:Repeater></table>
<script>MyContextMenu.write(document.body.insertBefore(document.createElement("div"), document.body.firstChild));
document.oncontextmenu = function (e) { mnuMain.popup(e.pageX, e.pageY); return false; };</script>
</body></html>
