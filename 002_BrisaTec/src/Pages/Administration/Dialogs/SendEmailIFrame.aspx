<%@ Page Language="C#" Inherits="BrisaTec.SendEmailIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><title><%= m_MyTranslation["frmDoEmailing"] %></title>
<script>
var folder = "<%= m_strFolderName %>", preset = [<%= m_strArrUserId %>];
function list(file) {
  var x = new XMLHttpRequest(); x.open("GET", folder + file, false); x.send();
  return x.status == 200 && x.responseXML ? [].slice.call(x.responseXML.documentElement.children).map(function (n) {
    return { id: n.getAttribute("id").replace(/^\D+/, ""), c: n.getAttribute("c") || n.getAttribute("caption") }; }) : [];
}
function add(parent, text, tag) { var e = parent.appendChild(document.createElement(tag || "div")); e.textContent = text; return e; }
function load() {
  var box = document.getElementById("recipients");
  list("root.xml").forEach(function (c) {
    var dc = add(box, c.c, "fieldset");
    list("Company_" + c.id + ".xml").forEach(function (g) {
      var dg = add(dc, g.c);
      list("Group_" + g.id + ".xml").forEach(function (u) {
        var l = add(dg, "", "label"), k = l.appendChild(document.createElement("input"));
        k.type = "checkbox"; k.name = "usr"; k.value = u.id; l.appendChild(document.createTextNode(u.c + " "));
        k.checked = u.id == <%= m_nUserId %> || g.id == <%= m_nGroupId %> || c.id == <%= m_nCompanyId %> || preset.indexOf(+u.id) >= 0;
      });
    });
  });
  var cmb = document.getElementById("cmbEmail");
  if (<%= m_nEmailId %>) cmb.value = "<%= m_nEmailId %>";
  showDesc();
}
function showDesc() { var o = document.getElementById("cmbEmail").selectedOptions[0]; document.getElementById("desc").innerHTML = o ? o.getAttribute("desc") : ""; }
function send() {
  var ids = [].slice.call(document.getElementsByName("usr")).filter(function (k) { return k.checked; }).map(function (k) { return k.value; });
  var f = document.forms[0], msg = document.getElementById("msg");
  if (!ids.length || !f.cmbEmail.value) { msg.className = "error"; msg.textContent = "<%= m_MyTranslation["MsgNoRecipient"] %>"; return; }
  var x = new XMLHttpRequest(); x.open("POST", "SendEmailAsynch.aspx", false);
  x.setRequestHeader("Content-Type", "application/x-www-form-urlencoded"); x.send("action=1&userIds=" + encodeURIComponent(f.cmbEmail.value + "#" + ids.join(";")) + "&__AntiCsrfToken=" + encodeURIComponent(f.__AntiCsrfToken.value));
  var r = x.responseXML && x.responseXML.documentElement;
  msg.className = r && r.getAttribute("id") == "0" ? "message" : "error";
  msg.textContent = r && r.getAttribute("id") != "0" ? r.textContent : "<%= m_MyTranslation["MsgEmailingStarted"] %>";
}
</script>
</head>
<body onload="load()">
<form id="Form1" runat="server">
<%= AppHelper.GetCsrfInput() %>
<div><%= m_MyTranslation["lblEmailTemplate"] %> <select id="cmbEmail" name="cmbEmail" onchange="showDesc()"><%= m_strEmailList %></select></div>
<div id="desc"></div>
<div><%= m_MyTranslation["lblRecipients"] %></div>
<div id="recipients" style="height:250px;overflow:auto"></div>
<input type="button" value="<%= m_MyTranslation["cmdSend"] %>" onclick="send()" />
<div id="msg"></div>
</form>
</body></html>
