<%@ Page Language="C#" Inherits="BrisaTec.TasksManagementIFrame" AutoEventWireup="false" %>
<html><head><script src="../../../../Scripts/Menu.js"></script><script>
<%= m_strContextualMenu %>
var selectedId = 0, properties = "../../../Analyse/TaskProperties.aspx?TaskId=";
if (<%= m_nErrorId %> != 0) alert("<%= m_strErrorDescription %>");
function select(id) { var r = document.getElementById("t" + selectedId); if (r) r.style.fontWeight = ""; selectedId = id; document.getElementById("t" + id).style.fontWeight = "bold"; }
function go(action) { if (selectedId) location.href = "TasksManagementIFrame.aspx?surveyid=<%= m_nSurveyId %>&Action=" + action + "&TaskId=" + selectedId; }
function NewTask() { window.open(properties + "0" + (<%= m_nSurveyId %> ? "&sry=<%= m_nSurveyId %>" : ""), "task", "width=700,height=600"); }
function ShowProperties() { if (selectedId) window.open(properties + selectedId, "task", "width=700,height=600"); }
function startTask() { go(2); }
function DeleteTask() { go(1); }
setInterval(function () {
  var x = new XMLHttpRequest();
  x.onload = function () {
    eval(x.responseText).forEach(function (s) {
      var r = document.getElementById("t" + s.id);
      if (r) { r.className = s.className; r.cells[2].innerHTML = s.lastExecution; r.cells[3].innerHTML = s.nextExecution; }
    });
  };
  x.open("GET", "TasksManagementIFrame.aspx?Action=3"); x.send();
}, 5000);
</script></head><body>
<table><asp:Repeater id="rptTasks" runat="server"><ItemTemplate>
<tr id="t<%# Eval("[TaskId]") %>" class="<%# Eval("[ClassName]") %>" onmousedown="select(<%# Eval("[TaskId]") %>)" ondblclick="ShowProperties()">
<td><%# Server.HtmlEncode(Eval("[Caption]") + "") %></td><td><%# Server.HtmlEncode(Eval("[Type]") + "") %></td><td><%# Eval("[LastExecution]") %></td><td><%# Server.HtmlEncode(Eval("[NextExecution]") + "") %></td></tr>
</ItemTemplate></asp:Repeater></table>
<script>MyContextMenu.write(document.body.insertBefore(document.createElement("div"), document.body.firstChild));
document.oncontextmenu = function (e) { mnuTask.popup(e.pageX, e.pageY); return false; };</script>
</body></html>
