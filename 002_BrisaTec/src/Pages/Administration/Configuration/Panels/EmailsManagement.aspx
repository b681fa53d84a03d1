<%@ Page Language="C#" Inherits="BrisaTec.EmailsManagement" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><title><%= m_MyTranslation["tabEmailsList"] %></title>
<link rel="stylesheet" href="../../../../Styles/css/MenuXp.css" />
<script src="../../../../Scripts/Menu.js"></script>
<script>
function lst() { return document.getElementById("lstEmails"); }
function ManageTabWithMenu() { for (var i = 0; i < 2; i++) document.getElementById("tab" + i).style.display = window["mnuTab" + i].checked ? "" : "none"; }
function setTabs(v) { mnuTab0.checked = mnuTab1.checked = v; ManageTabWithMenu(); }
function OpenAllTab() { setTabs(true); }
function CloseAllTab() { setTabs(false); }
function NewEmail() { window.open("../../Dialogs/EmailProperties.aspx", "EmailProperties", "width=560,height=480"); }
function ShowProperties() { if (lst().value) window.open("../../Dialogs/EmailProperties.aspx?EmailId=" + lst().value, "EmailProperties", "width=560,height=480"); }
function DeleteEmail() { if (lst().value && confirm(lst().options[lst().selectedIndex].text)) { var f = document.forms[0]; f.nAction.value = 2; f.EmailId.value = lst().value; f.submit(); } }
function sendEmail() { if (lst().value) window.open("../../Dialogs/SendEmail.aspx?type=-1&id=" + lst().value, "SendEmail", "width=640,height=520"); }
function loadList() {
  var x = new XMLHttpRequest(); x.open("GET", "<%= m_strXmlFileName %>", false); x.send();
  var n = x.responseXML.documentElement.children;
  for (var i = 0; i < n.length; i++) { var o = new Option(n[i].getAttribute("c") || n[i].getAttribute("caption"), n[i].getAttribute("id")); o.title = n[i].getAttribute("d"); lst().add(o); }
}
</script>
<script><%= m_strContextualMenu %></script>
</head>
<body onload="loadList()">
<form id="Form1" runat="server" method="post">
<%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="nAction" value="1" /><input type="hidden" name="EmailId" />
<div id="bar"></div><script>MyContextMenu.write(document.getElementById("bar"));</script>
<fieldset id="tab0"><legend><%= m_MyTranslation["tabMailConfig"] %></legend>
<table>
<tr><td><%= m_MyTranslation["lblSmtpServer"] %></td><td><input name="txtSmtpServer" value="<%= HttpUtility.HtmlEncode(m_strSmtpServer) %>" /></td></tr>
<tr><td><%= m_MyTranslation["lblSmtpPort"] %></td><td><input name="txtSmtpPort" value="<%= m_nSmtpPort %>" /></td></tr>
<tr><td colspan="2"><label><input type="checkbox" name="chkEnableSsl" value="1"<%= m_strIsSSL %> />SSL</label></td></tr>
<tr><td><%= m_MyTranslation["lblSmtpUserName"] %></td><td><input name="txtSmtpUserName" value="<%= HttpUtility.HtmlEncode(m_strSmtpUserName) %>" /></td></tr>
<tr><td><%= m_MyTranslation["lblSmtpPassword"] %></td><td><input type="password" name="txtSmtpPassword" value="<%= HttpUtility.HtmlEncode(m_strSmtpPassword) %>" /></td></tr>
<tr><td><%= m_MyTranslation["lblSenderDisplayName"] %></td><td><input name="txtSenderDisplayName" value="<%= HttpUtility.HtmlEncode(m_strSenderDisplayName) %>" /></td></tr>
<tr><td><%= m_MyTranslation["lblSenderAddress"] %></td><td><input name="txtSenderAddress" value="<%= HttpUtility.HtmlEncode(m_strSenderAddress) %>" /></td></tr>
</table>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>" />
</fieldset>
<fieldset id="tab1"><legend><%= m_MyTranslation["tabEmailsList"] %></legend>
<select id="lstEmails" size="10" style="width:100%"></select>
</fieldset>
</form>
</body></html>
