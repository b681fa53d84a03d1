<%@ Page Language="C#" Inherits="BrisaTec.PredefinedGradient" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="dlgLoad()"><form id="Form1" runat="server"><input type="hidden" name="tp" value="2" />
<fieldset><legend><%= m_MyTranslation["lblChartPredefined"] %></legend>
<% var names = m_cPredefinedGradientName.Split(';'); for (int i = 0; i < names.Length; i++) { %><label style="display:inline-block;width:48%"><input type="radio" name="pGr" value="<%= i %>" /><%= names[i] %></label><% } %></fieldset>
<button type="button" onclick="dlgOk()"><%= m_MyTranslation["btnOk"] %></button></form></body></html>
