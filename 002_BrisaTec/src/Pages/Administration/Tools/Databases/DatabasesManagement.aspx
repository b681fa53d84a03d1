<%@ Page Language="C#" Inherits="BrisaTec.DatabasesManagement" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["tabMainDatabase"] %></title>
<script src="../../../../Scripts/Menu.js"></script><script src="../../../../Scripts/Tabs.js"></script></head>
<body><div id="bar"></div>
<fieldset id="tab0"><legend><%= m_MyTranslation["tabMainDatabase"] %></legend><iframe src="DatabasesManagementIFrame.aspx?db=0" style="width:100%;height:300px;border:0"></iframe></fieldset>
<fieldset id="tab1"><legend><%= m_MyTranslation["tabReportDatabase"] %></legend><iframe src="DatabasesManagementIFrame.aspx?db=1" style="width:100%;height:300px;border:0"></iframe></fieldset>
<script><%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));ManageTabWithMenu();</script>
</body></html>
