<%@ Page Language="C#" Inherits="BrisaTec.ServiceManagement" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="FlatTab" Src="~/FlatTab.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= Server.HtmlEncode(m_strServerName) %></title><script src="../../../../Scripts/Menu.js"></script>
<script>
function act(n){var f=document.getElementById('Form1');if(n==9){var p=prompt('Password');if(p==null)return;f.password.value=p;}f.nAction.value=n;f.submit();}
function state(id){fetch('ServiceManagement.aspx?st='+id).then(function(r){return r.text();}).then(function(t){document.getElementById(id).textContent=t;});}
</script></head>
<body><div id="bar"></div><h3><%= Server.HtmlEncode(m_strServerName) %></h3>
<% if (m_strErrorMessage != "") { %><p id="error" style="color:red"><%= Server.HtmlEncode(m_strErrorMessage) %></p><% } %>
<form id="Form1" method="post" action="ServiceManagement.aspx"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="srv" value="<%= m_strServerId %>"><input type="hidden" name="nAction"><input type="hidden" name="password">
<bt:FlatTab id="FlatTabAVSMgt" runat="server" /><div style="<%= m_IsAVS ? "" : "display:none" %>">
<% if (!m_isRoot) { %>State: <span id="txtAVSState"></span><% } %>
<input type="button" value="Start" onclick="act(1)"><input type="button" value="Stop" onclick="act(2)"><input type="button" value="Restart" onclick="act(3)">
<label><input type="checkbox" name="chkIsAutoStart" value="1"<%= m_isAutoRestartAVSChecked %>>Auto start</label></div>
<bt:FlatTab id="FlatTabAVTasksMgr" runat="server" /><div style="<%= m_IsAVT ? "" : "display:none" %>">
<% if (!m_isRoot) { %>State: <span id="txtAVTasksState"></span><% } %>
<input type="button" value="Start" onclick="act(4)"><input type="button" value="Stop" onclick="act(5)"><input type="button" value="Restart" onclick="act(6)">
<label><input type="checkbox" name="chkIsAutoStartAVTasks" value="1"<%= m_isAutoRestartAVTasksChecked %>>Auto start</label></div>
<bt:FlatTab id="FlatTabChartEngine" runat="server" /><div style="<%= m_isCurrentServer ? "" : "display:none" %>"><select name="cmbChartEngine"><%= m_strCmbChartEngine %></select></div>
<bt:FlatTab id="FlatTabMisc" runat="server" /><div style="<%= m_isCurrentServer ? "" : "display:none" %>">
<label><input type="checkbox" name="chkIsAllowLiveUpdate" value="1"<%= m_isAllowLiveUpdate %>>Live update</label>
<label><input type="checkbox" name="chkAllowSupportAccount" value="1"<%= m_isAllowSupportAccount %>>Support account</label>
<input type="button" value="Download manifest" onclick="act(10)"<%= m_strButtonDownloadManifest %>> <a href="<%= m_strManifestFile %>">Manifest</a> <%= m_strVersion %><br>
<input type="button" value="Restart the application" onclick="act(9)"></div>
<input type="button" value="<%= m_MyTranslation["cmdSave"] %>" onclick="act(7)"></form>
<script><%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));<% if (!m_isRoot) { %>state('txtAVSState');state('txtAVTasksState');<% } %></script>
</body></html>
