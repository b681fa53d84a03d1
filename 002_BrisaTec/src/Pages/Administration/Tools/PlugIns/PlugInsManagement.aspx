<%@ Page Language="C#" Inherits="BrisaTec.PlugInsManagement" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="FlatTab" Src="~/FlatTab.ascx" %>
<html><head><script src="../../../../Scripts/Menu.js"></script><script>
<%= m_strContextualMenu %>
var selectedId = 0;
function props(id) { window.open("../../Dialogs/PlugInProperties.aspx?PlugId=" + id, "plugin", "width=700,height=600"); }
function newPlugIn() { props(0); }
function showProperties() { if (selectedId) props(selectedId); }
function deletePlugIn() { if (selectedId) location.href = "PlugInsManagement.aspx?nAction=1&PlugInId=" + selectedId; }
function load() {
  var x = new XMLHttpRequest(), t = document.getElementById("tbl");
  x.onload = function () {
    var items = x.responseXML.getElementsByTagName("item");
    for (var i = 0; i < items.length; i++) {
      var r = t.insertRow(-1), it = items[i];
      r.insertCell(-1).textContent = it.getAttribute("c");
      r.insertCell(-1).textContent = it.getAttribute("d");
      r.className = it.getAttribute("isV") == "1" ? "ItemRed" : "ItemBlue";
      r.onmousedown = function (id, row) { return function () { for (var j = 0; j < t.rows.length; j++) t.rows[j].style.fontWeight = ""; row.style.fontWeight = "bold"; selectedId = id; }; }(it.getAttribute("id"), r);
      r.ondblclick = showProperties;
    }
  };
  x.open("GET", "<%= m_strXmlListPath %>"); x.send();
}
</script></head><body onload="load()">
<uc:FlatTab id="fltPlugInsList" runat="server" /><table id="tbl"></table>
<script>MyContextMenu.write(document.body.insertBefore(document.createElement("div"), document.body.firstChild));
document.oncontextmenu = function (e) { mnuPlugIn.popup(e.pageX, e.pageY); return false; };</script>
</body></html>
