<%@ Page Language="C#" Inherits="BrisaTec.ChartTooltip" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body><form id="form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<fieldset><legend><%= m_MyTranslation["lblChartAnnotation"] %></legend>
<label><input type="checkbox" name="v" <%= m_isVisible ? "checked" : "" %> /><%= m_MyTranslation["lblChartVisible"] %></label>
<input type="hidden" name="dt" value="<%= m_nDataType %>" /><br />
<%= m_MyTranslation["lblChartHeader"] %> <input name="h" value="<%= HttpUtility.HtmlAttributeEncode(m_strHeader) %>" /><br />
<%= m_MyTranslation["lblChartSeries"] %> <input name="s" value="<%= HttpUtility.HtmlAttributeEncode(m_strSeries) %>" /><br />
<%= m_MyTranslation["lblChartAxisX"] %> <input name="a" value="<%= HttpUtility.HtmlAttributeEncode(m_strAxis) %>" /></fieldset>
</form></body></html>
