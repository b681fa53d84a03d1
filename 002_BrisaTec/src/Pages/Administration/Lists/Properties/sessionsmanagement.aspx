<%@ Page Language="C#" Inherits="BrisaTec.SessionsManagement" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Tab" Src="~/FlatTab.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["tabSessionsSettings"] %></title>
<link rel="stylesheet" href="../../../../Styles/css/MenuXp.css"><script src="../../../../Scripts/Menu.js"></script></head>
<body style="font:12px sans-serif"><div id="bar"></div>
<form id="form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="action" id="action" value="2"><input type="hidden" name="password" id="password"><input type="hidden" name="sessionUsrName" id="sessionUsrName"><input type="hidden" name="sessionindex" id="sessionindex">
<bt:Tab id="FlatTabSettings" runat="server" />
<p><label>ConnexionTimeOut <input name="txtConnectionTimeOut" value="<%= m_nConnectionTimeOut %>"></label> <label>ActivityTimeOut <input name="txtActivityTimeOut" value="<%= m_nActivityTimeOut %>"></label>
<label>MaxSessionTimeOut <input name="txtMaxSessionDuration" value="<%= m_nMaxTimeOut %>"></label></p>
<p><label>NumberOfAttempts <input name="txtAttemptsBeforeLock" value="<%= m_nNumberOfAttempts %>"></label> <label>LockDuration <input name="txtLockDuration" value="<%= m_nLockDuration %>"></label>
<label>SessionTimeOut V6 <input name="txtSessionTimeoutV6" value="<%= m_strSessionTimeoutV6 %>"></label> <label><input type="checkbox" name="chkDisableConcurrentUsers" value="1" <%= m_strDisallowConcurrentUsersV6 %>> DisallowConcurrentUsers</label></p>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"> <input type="button" id="restart" value="<%= m_MyTranslation["cmdRestartSessionManager"] %>" onclick="restartManager()">
<bt:Tab id="FlatTabSessions" runat="server" />
<table id="sessions"><% int i = 0; foreach (var s in SyvonixExchange.SessionComFactory.GetClientSession().GetSessions()) { %>
<tr data-index="<%= i++ %>" data-name="<%= HttpUtility.HtmlAttributeEncode(s.User.Name) %>"><td><%= HttpUtility.HtmlEncode(s.User.Name) %></td><td><%= s.User.Login %></td><td><%= s.LastActivity %></td></tr><% } %></table>
</form>
<p style="color:red"><%= HttpUtility.HtmlEncode(m_strErrorMessage) %></p>
<script>
<%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));
var selected=null;
[].forEach.call(document.querySelectorAll('#sessions tr'),function(r){r.oncontextmenu=function(e){selected=r;mnuSession.popup(e.pageX,e.pageY);return false;};});
function disconnectSession(){if(!selected)return;var p=prompt('<%= m_MyTranslation["lblPassword"] %>');if(!p)return;
  document.getElementById('action').value=1;document.getElementById('password').value=p;document.getElementById('sessionindex').value=selected.getAttribute('data-index');
  document.getElementById('sessionUsrName').value=selected.getAttribute('data-name');document.forms[0].submit();}
function restartManager(){var p=prompt('<%= m_MyTranslation["lblPassword"] %>');if(!p)return;
  document.getElementById('action').value=3;document.getElementById('password').value=p;document.forms[0].submit();}
</script></body></html>
