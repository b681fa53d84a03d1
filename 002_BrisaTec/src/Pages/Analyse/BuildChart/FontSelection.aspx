<%@ Page Language="C#" Inherits="BrisaTec.FontSelection" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="dlgLoad()"><form id="Form1" runat="server">
<fieldset><legend><%= m_MyTranslation["lblChartFont"] %></legend>
<select name="n"><option>Arial</option><option>Verdana</option><option>Tahoma</option><option>Times New Roman</option><option>Courier New</option><option>Georgia</option></select>
<input type="number" name="sz" min="4" max="72" step="any" style="width:4em" />
<select name="st"><option value="0">Standard</option><option value="1"><b>B</b></option><option value="2"><i>I</i></option><option value="3">B+I</option></select>
<input type="color" name="cr" /> <select name="al"><option value="0">&#8801;</option><option value="1">&#8676;</option><option value="2">&#8677;</option></select></fieldset>
<button type="button" onclick="dlgOk()"><%= m_MyTranslation["btnOk"] %></button></form></body></html>
