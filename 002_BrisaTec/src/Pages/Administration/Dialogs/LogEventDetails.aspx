<%@ Page Language="C#" Inherits="BrisaTec.LogEventDetails" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<html><body><uc:Baseline id="MyBaseline" runat="server" /><table id="tbl"></table>
<script>
var it = opener.logItem, t = document.getElementById("tbl");
["dt", "c", "d", "s", "usrName", "ip"].forEach(function (a) { var r = t.insertRow(-1); r.insertCell(-1).textContent = a; r.insertCell(-1).textContent = it.getAttribute(a); });
</script></body></html>
