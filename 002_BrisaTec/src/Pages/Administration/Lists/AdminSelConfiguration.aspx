<%@ Page Language="C#" Inherits="BrisaTec.AdminSelConfiguration" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["lblConfiguration"] %></title>
<link rel="stylesheet" href="../../../Styles/css/MenuXp.css"><script src="../../../Scripts/Menu.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" runat="server"><div id="bar"></div>
<div id="list" style="float:left;width:25%;padding:4px">
<% string[][] entries = {new[]{m_strReport,"mnuReport","../Tools/Events/report.aspx"},new[]{m_strStats,"mnuStats","../Tools/Statistics/Statistics.aspx"},new[]{m_strEventViewer,"mnuEventViewer","../Tools/Events/LogEvent.aspx"},
  new[]{m_strServers,"mnuServers","../Tools/Servers/ServersManagement.aspx"},new[]{m_strServices,"mnuServices","../Tools/Services/ServiceManagement.aspx"},new[]{m_strSessions,"mnuSessions","Properties/sessionsmanagement.aspx"},
  new[]{m_strDatabases,"mnuDatabases","../Tools/Databases/DatabasesManagement.aspx"},new[]{m_strStorageAndLinks,"mnuStorageAndLinks","../Tools/Storage/Storage.aspx"},new[]{m_strLanguages,"mnuLanguages","../Configuration/Panels/LanguagesManagement.aspx"},
  new[]{m_strEmails,"mnuEmails","../Configuration/Panels/EmailsManagement.aspx"},new[]{m_strTasks,"mnuTasks","../Tools/Tasks/TasksManagement.aspx"},new[]{m_strPlugIns,"mnuPlugIns","../Tools/PlugIns/PlugInsManagement.aspx"},
  new[]{m_strLicence,"mnuLicence","../Tools/Licences/Licences.aspx"},new[]{m_strBin,"mnuBin","../../Analysis/Bin.aspx"}};
  foreach (var en in entries) { %><div class="entry" style="display:<%= en[0] %>" data-url="<%= en[2] %>"><%= en[1] == "mnuBin" ? "<img src=\"../../../Styles/Images/Icon16x/" + m_strBinIcon + "\" alt=\"\"> " : "" %><%= m_MyTranslation[en[1]] %></div><% } %></div>
<iframe id="prop" style="border:0;width:73%;height:calc(100vh - 30px)"></iframe></form>
<script>
<%= m_strContextualMenu %>
MyMenu.caption='<%= BrisaTec.csFormatting.JavaScriptEncode(m_MyTranslation["mnuRoot"]) %>';MyContextMenu.write(document.getElementById('bar'));
var selected=null;
[].forEach.call(document.querySelectorAll('.entry'),function(d){d.onclick=function(){if(selected)selected.className='entry';selected=d;d.className='entry sel';};
  d.ondblclick=DisplaySelection;d.oncontextmenu=function(e){d.onclick();mnuRoot.popup(e.pageX,e.pageY);return false;};});
function DisplaySelection(){if(selected)document.getElementById('prop').src=selected.getAttribute('data-url');}
</script></body></html>
