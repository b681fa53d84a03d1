<%@ Page Language="C#" Inherits="BrisaTec.CalculationTotalIn" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="LSWU" Src="~/LSWUControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/List.js"></script><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/LSWU.js"></script>
<script>var t=<%= m_nTotalInType %>,code=<%= m_nCalculationCode %>,lswu='<%= m_strLSWU %>',isImplicit=<%= m_strIsImplicit %>;
// Hands the code and level/sub-population/weighting/universe of this part to the dialog's fields c{t}, lswu{t}.
function frameSave(cb){var f=parent.document.getElementById('Form1'),g=function(k){return LSWUCtrl[k]?LSWUCtrl[k].value:'-10';};
f['c'+t].value=g('calculations')=='-10'?code:g('calculations');f['lswu'+t].value=[g('level'),g('subPopulation'),g('weighting'),g('universe')].join(';');cb();}</script></head>
<body style="font:12px sans-serif"><form id="Form1" runat="server"><uc:LSWU id="LSWUCtrl" runat="server"/></form></body></html>
