<%@ Page Language="C#" Inherits="BrisaTec.ChartLegend" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Fill" Src="~/ChartFillEffects.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="chartFields()"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<% var l = m_MyTemplate.Definition.Legend; %>
<fieldset id="legend" data-tag="legend"><legend><%= m_MyTranslation["lblChartLegend"] %></legend>
<label><input type="checkbox" name="v" data-v="<%= l.Visible ? 1 : 0 %>" /><%= m_MyTranslation["lblChartVisible"] %></label><br />
<av:Fill id="Backplane" runat="server" /><br />
<%= m_MyTranslation["lblChartHeader"] %> <input name="h" value="<%= HttpUtility.HtmlAttributeEncode(l.Header) %>" /> <span data-tag="hf" data-font="<%= l.HeaderFont.Name %>|<%= l.HeaderFont.Size %>|<%= (int)m_nFontHeaderStyle %>|<%= l.HeaderFont.HexaColor %>|<%= l.HeaderFont.Align %>"></span><br />
<%= m_MyTranslation["lblChartData"] %> <span data-tag="df" data-font="<%= l.DataFont.Name %>|<%= l.DataFont.Size %>|<%= (int)m_nFontDataStyle %>|<%= l.DataFont.HexaColor %>|<%= l.DataFont.Align %>"></span><br />
<%= m_MyTranslation["lblChartFooter"] %> <input name="f" value="<%= HttpUtility.HtmlAttributeEncode(l.Footer) %>" /> <span data-tag="ff" data-font="<%= l.FooterFont.Name %>|<%= l.FooterFont.Size %>|<%= (int)m_nFontFooterStyle %>|<%= l.FooterFont.HexaColor %>|<%= l.FooterFont.Align %>"></span></fieldset>
<button type="button" onclick="chartPost(13,{x:xmlOf(document.getElementById('legend'))})"><%= m_MyTranslation["btnApply"] %></button>
</form></body></html>
