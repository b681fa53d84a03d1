<%@ Page Language="C#" Inherits="BrisaTec.LiveUpdateState" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>LiveUpdateState</title></head>
<body style="font:12px sans-serif"><form id="Form1" runat="server">
<p><%= m_isManualUpdate ? "Manual update" : "Live update" %>: <%= BrisaTec.mdUsefull.GetStateOfUpdate() %></p></form>
<script>setTimeout(function(){location.reload();},10000);</script></body></html>
