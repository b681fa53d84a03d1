<%@ Page Language="C#" Inherits="BrisaTec.ChartAnnotation" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Fill" Src="~/ChartFillEffects.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="chartFields()"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<% var a = m_MyTemplate.Definition.Annotation; %>
<fieldset id="annotation" data-tag="annotation"><legend><%= m_MyTranslation["lblChartAnnotation"] %></legend>
<label><input type="checkbox" name="v" data-v="<%= a.Visible ? 1 : 0 %>" /><%= m_MyTranslation["lblChartVisible"] %></label><br />
<av:Fill id="Annotation" runat="server" /><br />
<%= m_MyTranslation["lblChartData"] %> <span data-tag="df" data-font="<%= a.DataFont.Name %>|<%= a.DataFont.Size %>|<%= (int)m_nFontDataStyle %>|<%= a.DataFont.HexaColor %>|<%= a.DataFont.Align %>"></span></fieldset>
<button type="button" onclick="chartPost(14,{x:xmlOf(document.getElementById('annotation'))})"><%= m_MyTranslation["btnApply"] %></button>
</form></body></html>
