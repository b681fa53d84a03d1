<%@ Page Language="C#" Inherits="BrisaTec.AdminSelConfiguration" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>Configuration</title><script src="../../../Scripts/Menu.js"></script>
<script>var sel;function DisplaySelection(){if(sel)location=sel.href;}</script></head>
<body><div id="bar"></div><ul>
<% foreach (var e in new[]{new[]{m_strReport,"Tools/Events/report.aspx","Report"},new[]{m_strStats,"Tools/Statistics/Statistics.aspx","Statistics"},
  new[]{m_strEventViewer,"Tools/Events/LogEvent.aspx","Event viewer"},new[]{m_strServers,"Tools/Servers/ServersManagement.aspx","Servers"},
  new[]{m_strServices,"Tools/Services/ServiceManagementPerServer.aspx","Services"},new[]{m_strDatabases,"Tools/Databases/DatabasesManagement.aspx","Databases"},
  new[]{m_strStorageAndLinks,"Tools/Storage/Storage.aspx","Storage and links"},new[]{m_strLanguages,"Configuration/Panels/LanguagesManagement.aspx","Languages"},
  new[]{m_strEmails,"Configuration/Panels/EmailsManagement.aspx","E-mails"},new[]{m_strTasks,"Tools/Tasks/TasksManagement.aspx","Scheduled tasks"},
  new[]{m_strPlugIns,"Tools/PlugIns/PlugInsManagement.aspx","Plug-ins"},new[]{m_strLicence,"Tools/Licences/Licences.aspx","Licence"}}) { %>
<li style="display:<%= e[0] %>"><a href="../<%= e[1] %>" onfocus="sel=this"><%= e[2] %></a></li><% } %>
</ul>
<script><%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));</script>
</body></html>
