<%@ Page Language="C#" Inherits="BrisaTec.Storage" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["tabLinks"] %></title>
<script src="../../../../Scripts/Menu.js"></script><script src="../../../../Scripts/Tabs.js"></script></head>
<body><div id="bar"></div>
<form id="Form1" method="post" action="Storage.aspx" onsubmit="this.hdAppToolBarTitle.value=this.txtAppToolBarTitle.value"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="isSave" value="true">
<fieldset id="tab0"><legend><%= m_MyTranslation["tabPhysicalPath"] %></legend>
BrisaTec: <%= Server.HtmlEncode((string)m_MyConst["BrisaTecPath"]) %><br>SyvonixCtrl: <%= Server.HtmlEncode((string)m_MyConst["SyvonixCtrlPath"]) %><br>SyvonixBase: <%= Server.HtmlEncode((string)m_MyConst["SyvonixBasePath"]) %><br>
QES: <input name="txtSyvonixQesPath" size="60" value="<%= Server.HtmlEncode((string)m_MyConst["SyvonixQesPath"]) %>"></fieldset>
<fieldset id="tab1"><legend><%= m_MyTranslation["tabLinks"] %></legend>
<% foreach (var k in new[]{"BrisaTecURLPath","URLOfApplication","URLForComment","URLForFAQ","URLForDownloadCenter","URLOfWebSite","URLForHelp","HelpURLVista6"}) { %><%= k %>: <input name="txt<%= k %>" size="60" value="<%= Server.HtmlEncode((string)m_MyConst[k]) %>"><br><% } %></fieldset>
<fieldset id="tab2"><legend><%= m_MyTranslation["tabOtherProperties"] %></legend>
Title: <input name="txtAppToolBarTitle" value="<%= Server.HtmlEncode((string)m_MyConst["AppToolBarTitle"]) %>"><input type="hidden" name="hdAppToolBarTitle"></fieldset>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"></form>
<script><%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));ManageTabWithMenu();</script>
</body></html>
