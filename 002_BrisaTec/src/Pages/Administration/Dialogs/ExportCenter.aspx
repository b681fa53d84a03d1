<%@ Page Language="C#" Inherits="BrisaTec.ExportCenter" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Baseline" Src="~/Baseline.ascx" %>
<% string n = Request.Params["eT"] == "-2" ? Request.Params["aRpt"] : Request.Params["eT"] == "99" ? Request.Params["fName"] : ".zip", x = System.IO.Path.GetExtension(n ?? "").ToLower(); %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmDownloadCenter"] %></title>
<script>var file='<%= m_strFileName %><%= x == ".xls" || x == ".zip" ? x : "" %>';<%= m_strJsCall %>
function loadPage(){document.getElementById('lnk').href=file;location.href=file;}</script></head>
<body onload="<%= m_strOnLoad %>"><form id="Form1" runat="server">
<av:Baseline id="VBaselineExportCenter" runat="server" />
<p><a id="lnk" href="#"><%= m_MyTranslation["frmDownloadCenter"] %></a></p>
</form></body></html>
