<%@ Page Language="C#" Inherits="BrisaTec.GradientSelection" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="dlgLoad()"><form id="Form1" runat="server"><input type="hidden" name="tp" value="1" />
<fieldset><legend><%= m_MyTranslation["lblChartGradient"] %></legend>
<select name="grT"><option value="0">&#8645;</option><option value="1">&#8644;</option><option value="2">&#10530;</option><option value="3">&#10529;</option></select>
<select name="grV"><option value="1">1</option><option value="2">2</option></select>
<input type="color" name="bCr" /> <input type="color" name="eCr" /></fieldset>
<button type="button" onclick="dlgOk()"><%= m_MyTranslation["btnOk"] %></button></form></body></html>
