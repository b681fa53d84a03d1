<%@ Page Language="C#" Inherits="BrisaTec.SelVariables" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuVariables"] %></title><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" runat="server"></form><div id="tree"></div>
<script>
// The saved calculated questions of level <%= m_nLevelId %> (the cached tree TvwVariables); right click sends one to a panel.
var mnuMain=new Menu();mnuMain.add(new MenuItem('<%= m_MyTranslation["mnuRows"] %>',sendToRows));mnuMain.add(new MenuItem('<%= m_MyTranslation["mnuCols"] %>',sendToCols));mnuMain.add(new MenuItem('<%= m_MyTranslation["mnuEdges"] %>',sendToEdges));
<% if (m_strXmlPath != "") { %>qTree(document.getElementById('tree'),'<%= m_strXmlPath %>','TvwVariables');<% } %>
</script></body></html>
