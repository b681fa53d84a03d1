<%@ Page Language="C#" Inherits="BrisaTec.LicencesManagement" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["tabInformationOfLicence"] %></title>
<script src="../../../../Scripts/Menu.js"></script><script src="../../../../Scripts/Tabs.js"></script>
<script>
function checkFile(f){var n=f.licence.value.toLowerCase();return n.endsWith('<%= m_strLicenceExtension %>')||n.endsWith('<%= m_strZipExtension %>');}
</script></head>
<body><div id="bar"></div>
<% if (m_nErrorId == -1) { %><p id="error" style="color:red"><%= Server.HtmlEncode(m_strErrorDescription) %></p><% } %>
<fieldset id="tab0"><legend><%= m_MyTranslation["tabInformationOfLicence"] %></legend><table>
<tr><td colspan="2"><%= Server.HtmlEncode(m_strCompanyName) %></td></tr>
<tr><td>Creation</td><td><%= m_strCreationDate %></td></tr><tr><td>Expiration</td><td><%= m_strExpirationDate %></td></tr>
<tr><td>Duration</td><td><%= m_strTimeDuration %></td></tr><tr><td>Remaining</td><td><%= m_strTimeBeforeExpiration %></td></tr>
<tr><td><%= m_MyTranslation["lblUsers"] %></td><td><%= m_strCurrentUserCount %> / <%= m_strAvailableUserCount %> (<%= m_strSimultaneousUserCount %>)</td></tr>
<tr><td><%= m_MyTranslation["lblSurveys"] %></td><td><%= m_strCurrentSurveyCount %> / <%= m_strAvailableSurveyCount %></td></tr>
<tr><td>Servers</td><td><%= m_strCurrentServerCount %> / <%= m_strAvailableServerCount %></td></tr>
<tr><td>Dundas</td><td><%= m_strIsDundas %></td></tr>
<tr><td colspan="2"><a href="<%= m_strKeyFileName %>" download>Licence key file</a></td></tr></table></fieldset>
<form id="tab1" method="post" enctype="multipart/form-data" action="Licences.aspx" onsubmit="return checkFile(this)"><fieldset><legend><%= m_MyTranslation["tabLicenceUpgrade"] %></legend>
<%= AppHelper.GetCsrfInput() %><input type="hidden" name="nAction" value="1"><input type="file" name="licence"> <input type="submit" value="OK"></fieldset></form>
<form id="tab2" method="post" action="Licences.aspx"><fieldset><legend><%= m_MyTranslation["tabAlertLicence"] %></legend>
<%= AppHelper.GetCsrfInput() %><input type="hidden" name="nAction" value="2">
<% foreach (var d in new[]{"60","45","30","15","8","3","1","0"}) { %><label><input type="checkbox" name="chkDays<%= d %>" value="1"<%= m_MyAlertDays[d] %>><%= d %> <%= m_MyTranslation["lblDays"] %></label> <% } %>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"></fieldset></form>
<script><%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));if(window['mnuTab<%= (int)m_nActionId %>'])window['mnuTab<%= (int)m_nActionId %>'].checked=true;ManageTabWithMenu();</script>
</body></html>
