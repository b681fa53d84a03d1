<%@ Page Language="C#" Inherits="BrisaTec.ChartCustom" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body><form id="Form1" runat="server" action="ChartCustom.aspx" enctype="multipart/form-data"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="action" value="1" />
<fieldset><legend><%= m_MyTranslation["lblChartCustom"] %></legend>
<%= m_MyTranslation["lblChartImportFile"] %> <% MyInputFile.Attributes["accept"] = m_strFileExt; %><input type="file" id="MyInputFile" runat="server" /> <button type="submit"><%= m_MyTranslation["mnuImport"] %></button><br />
<%= m_MyTranslation["lblChartImageFormat"] %> <select name="ImageFormat" onchange="chartPost(15,{imgType:this.value})"><%= m_strImageFormatOptions %></select></fieldset>
<p class="error"><%= m_nErrorId != 0 ? m_strErrorDescription : "" %></p>
</form><script><% if (m_nAction == BrisaTec.ChartCustom.eAction.Import && m_nErrorId == 0) { %>chartPost(5,{});<% } %></script></body></html>
