<%@ Page Language="C#" Inherits="BrisaTec.ServiceManagementPerServer" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>Services</title><script src="../../../../Scripts/Servers.js"></script></head>
<body style="display:flex;margin:0"><ul id="servers"></ul>
<iframe name="service" src="ServiceManagement.aspx?srv=<%= m_nCurrentServerId %>" style="flex:1;height:100vh;border:0"></iframe>
<script>var p_wndMain=parent.p_wndMain;if(<%= m_strIsServerVisible %>)drawServers('<%= m_strXmlDir %>',document.getElementById('servers'),'ServiceManagement.aspx','service');</script>
</body></html>
