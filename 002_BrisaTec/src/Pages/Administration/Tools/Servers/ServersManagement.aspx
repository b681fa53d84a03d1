<%@ Page Language="C#" Inherits="BrisaTec.ServersManagement" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= Server.HtmlEncode(m_strServerName) %></title><script src="../../../../Scripts/Servers.js"></script>
<script>
var initial={};
function check(f){var c=['cmbReferenceId','txtAVSPort','txtAVTPort','txtAVMPort','txtIPAddress'].some(function(n){return f[n].value!=initial[n];});
  if(c){var p=prompt('Password');if(p==null)return false;f.password.value=p;}return true;}
</script></head>
<body><ul id="servers"></ul>
<% if (m_strErrorMessage != "") { %><p id="error" style="color:red"><%= Server.HtmlEncode(m_strErrorMessage) %></p><% } %>
<form id="Form1" method="post" action="ServersManagement.aspx" onsubmit="return check(this)"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="srv" value="<%= m_nServerId %>"><input type="hidden" name="action" value="2"><input type="hidden" name="password">
<h3><%= Server.HtmlEncode(m_strServerName) %></h3>
IP <input name="txtIPAddress" value="<%= Server.HtmlEncode(m_strServerIP) %>"><br>
Description <input name="txtDescription" value="<%= Server.HtmlEncode(m_strServerDescription) %>"><br>
<select name="cmbServerType"><%= m_strServerType %></select> <select name="cmbReferenceId"><%= m_strRootServers %></select><br>
<label><input type="checkbox" name="chkIsWebSite" value="1"<%= m_strIsWebSite %>>Web site</label>
<label><input type="checkbox" name="chkDisableSurveyBrowsing" value="1"<%= m_strDisableSurveyBrowsing %>>Disable survey browsing</label><br>
BrisaTec server: port <input name="txtAVSPort" value="<%= m_nAVSPort %>"> timeout <input name="txtAVSTimeout" value="<%= m_nAVSTimeout %>">
<label><input type="checkbox" name="chkDisableAVS" value="1"<%= m_strDisableAVS %>>Disabled</label><br>
AVTasksManager port <input name="txtAVTPort" value="<%= m_nAVTPort %>"><br>BrisaTecManager port <input name="txtAVMPort" value="<%= m_nAVMPort %>"><br>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"></form>
<script>var f=document.getElementById('Form1');['cmbReferenceId','txtAVSPort','txtAVTPort','txtAVMPort','txtIPAddress'].forEach(function(n){initial[n]=f[n].value;});
drawServers('<%= m_strXmlDir %>',document.getElementById('servers'),'ServersManagement.aspx');</script>
</body></html>
