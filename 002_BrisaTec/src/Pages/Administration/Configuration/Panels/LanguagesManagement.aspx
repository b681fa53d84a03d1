<%@ Page Language="C#" Inherits="BrisaTec.LanguagesManagement" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="FlatTab" Src="~/FlatTab.ascx" %>
<!DOCTYPE html>
<html><head><title><%= m_MyTranslation["tabLanguages"] %></title>
<link rel="stylesheet" href="../../../../Styles/css/MenuXp.css" />
<script src="../../../../Scripts/Menu.js"></script>
<script>
function lst() { return document.getElementById("lstLanguages"); }
function dlg(a) { var id = lst().value; if (a != 0 && !id) return; window.open("../../Dialogs/LanguageProperties.aspx?Action=" + a + (a ? "&LanguageId=" + id : ""), "LanguageProperties", "width=480,height=420"); }
function addLanguage() { dlg(0); }
function showProperties() { dlg(1); }
function importLanguage() { dlg(2); }
function exportLanguage() { dlg(3); }
function refresh() { location.href = location.pathname; }
function post(action, fields) {
  var f = document.forms[0]; f.action.value = action;
  for (var k in fields) f[k].value = fields[k];
  f.submit();
}
function deleteLanguage() { if (lst().value && confirm(lst().options[lst().selectedIndex].text)) post(2, { LgId: lst().value }); }
function loadList() {
  var x = new XMLHttpRequest(); x.open("GET", "<%= m_strXmlFilePath %>", false); x.send();
  var n = x.responseXML.documentElement.children;
  for (var i = 0; i < n.length; i++) {
    var o = new Option(n[i].getAttribute("c") || n[i].getAttribute("caption"), n[i].getAttribute("id"));
    if (n[i].getAttribute("isD") == "1") o.style.color = "gray";
    lst().add(o);
  }
}
</script>
<script><%= m_strContextualMenu %></script>
</head>
<body onload="loadList()">
<form id="Form1" runat="server" method="post">
<%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="action" value="0" /><input type="hidden" name="LgId" /><input type="hidden" name="LgName" />
<input type="hidden" name="DecSymbol" /><input type="hidden" name="ThousandSep" /><input type="hidden" name="IsRightToLeft" /><input type="hidden" name="IsDisabled" />
<div id="bar"></div><script>MyContextMenu.write(document.getElementById("bar"));</script>
<av:FlatTab id="FlatTabLanguage" runat="server" />
<div><select id="lstLanguages" size="15" style="width:100%" ondblclick="showProperties()"></select></div>
<% if (m_nErrorId != 0) { %><div class="error"><%= HttpUtility.HtmlEncode(m_strErrorDescription) %></div><% } %>
</form>
</body></html>
