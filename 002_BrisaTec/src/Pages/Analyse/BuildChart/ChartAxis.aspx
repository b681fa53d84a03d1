<%@ Page Language="C#" Inherits="BrisaTec.ChartAxis" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Axis" Src="~/ChartAxisProperties.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="chartFields()"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<div id="axes" data-tag="root"><fieldset><legend><%= m_MyTranslation["lblChartAxisX"] %></legend><av:Axis id="ChartAxisPropertiesX" runat="server" /></fieldset>
<fieldset><legend><%= m_MyTranslation["lblChartAxisY"] %></legend><av:Axis id="ChartAxisPropertiesY" runat="server" /></fieldset></div>
<button type="button" onclick="chartPost(11,{x:xmlOf(document.getElementById('axes'))})"><%= m_MyTranslation["btnApply"] %></button>
</form><script><%= m_strContextualMenu %></script></body></html>
