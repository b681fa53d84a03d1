<%@ Page Language="C#" Inherits="BrisaTec.PlugInPropertiesTranslation" AutoEventWireup="false" %>
<html><head><script>
var T = [], current = 0;
function Translation(id, menu, toolTip, popupTitle) { this.menu = menu; this.toolTip = toolTip; this.popupTitle = popupTitle; T.push(this); }
<%= m_strTranslations %>
var fields = ["menu", "toolTip", "popupTitle"];
function keep() { fields.forEach(function (f) { T[current][f] = document.getElementById(f).value; }); }
function show() { current = document.getElementById("lang").selectedIndex; fields.forEach(function (f) { document.getElementById(f).value = T[current][f]; }); }
function save() {
  keep();
  var d = document.implementation.createDocument(null, "t", null), o = document.getElementById("lang").options;
  T.forEach(function (t, i) { var e = d.createElement("l"); e.setAttribute("id", o[i].value); fields.forEach(function (f) { e.setAttribute(f, t[f]); }); d.documentElement.appendChild(e); });
  document.getElementById("Translation").value = new XMLSerializer().serializeToString(d);
}
</script></head><body onload="show()"><form id="Form1" runat="server" onsubmit="save()"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="PlugInId" value="<%= m_nPlugInId %>" /><input type="hidden" id="Translation" name="Translation" />
<select id="lang" onfocus="keep()" onchange="show()"><%= m_strLanguages %></select>
<table><tr><td>Menu</td><td><input id="menu" /></td></tr><tr><td>Tool tip</td><td><input id="toolTip" /></td></tr><tr><td>Popup title</td><td><input id="popupTitle" /></td></tr></table>
<input type="submit" value="OK" /></form></body></html>
