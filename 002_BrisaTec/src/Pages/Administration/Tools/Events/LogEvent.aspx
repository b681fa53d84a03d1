<%@ Page Language="C#" Inherits="BrisaTec.LogEvent" AutoEventWireup="false" %>
<html><head><script>
function act(a) { var f = document.forms[0]; f.action.value = a; f.submit(); }
function show() {
  var x = new XMLHttpRequest(), t = document.getElementById("tbl"), file = document.getElementById("selFile").value;
  t.innerHTML = "";
  if (!file || file == "-1") return;
  x.onload = function () {
    var items = x.responseXML.getElementsByTagName("item");
    for (var i = 0; i < items.length; i++) {
      var r = t.insertRow(-1), it = items[i];
      ["dt", "t", "c", "s", "usrName"].forEach(function (a) { r.insertCell(-1).textContent = a == "t" ? ["Information", "Error", "Warning"][it.getAttribute(a)] : it.getAttribute(a); });
      r.onclick = function () { window.logItem = this; window.open("../../Dialogs/LogEventDetails.aspx", "details", "width=500,height=400"); }.bind(it);
    }
  };
  x.open("GET", "../../../../Logs/" + file); x.send();
}
</script></head><body onload="show()">
<form method="post" action="LogEvent.aspx"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="action" />
<select name="logsType" onchange="act(2)"><option value="0">Events</option><option value="1" <%= (int)m_nLogType == 1 ? "selected" : "" %>>E-mailing</option></select>
<select id="selFile" onchange="show()"><%= m_strDateOption %></select>
<input name="dtOfDeletion" value="<%= m_strDateMin %>" /> <input type="button" value="Delete before" onclick="act(1)" />
</form><table id="tbl" border="1"></table>
</body></html>
