<%@ Page Language="C#" Inherits="BrisaTec.GeneralProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="LSWU" Src="~/LSWUControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/List.js"></script><script src="../../../Scripts/LSWU.js"></script>
<script>var calculation={key:'<%= BrisaTec.csFormatting.JavaScriptEncode(m_strCalculationKey) %>',code:<%= m_nCaculationCode %>,lswu:'<%= m_strLSWU %>',ranking:<%= m_strIsRankingActivate %>,conditional:<%= m_strHasConditional %>,name:'<%= BrisaTec.csFormatting.JavaScriptEncode(m_strCalculationName) %>'};
// The General tab of MainCalculationProperties: hands its fields and sub-calculation 0 to the dialog's form.
function frameSave(cb){var f=parent.document.getElementById('Form1'),g=document.getElementById('Form1'),v=function(k){return LSWUCtrl[k]?LSWUCtrl[k].value:'-10';};
  f.n.value=f.n.value||calculation.name;f.ct.value=g.isCrossTab.checked;f.r.value=g.isTotalRow.checked;f.c.value=g.isTotalCol.checked;f.imp.value=g.isImplicit.checked;f.h.value=g.isHidden.checked;
  f.c0.value=v('calculations')=='-10'?calculation.code:v('calculations');f.lswu0.value=[v('level'),v('subPopulation'),v('weighting'),v('universe')].join(';');cb();}
function tab(u){parent.tab(u);return false;}</script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1">
<b><%= HttpUtility.HtmlEncode(m_strCalculationName) %></b><br>
<label><input type="checkbox" name="isCrossTab"<%= m_strIsCrossTab %>>Cross tab</label>
<label><input type="checkbox" name="isTotalRow"<%= m_strIsTotalRow %>>Total row</label>
<label><input type="checkbox" name="isTotalCol"<%= m_strIsTotalCol %>>Total column</label>
<label><input type="checkbox" name="isImplicit"<%= m_strIsImplicit %>>Implicit total</label>
<label><input type="checkbox" name="isHidden"<%= m_strIsHidden %>>Hidden</label>
<uc:LSWU id="LSWUCtrl" runat="server"/>
<div style="<%= m_isShowRanking %>"><a href="#" onclick="return tab('RankingOptions.aspx')">Ranking</a></div><div style="<%= m_isShowConditionalFormatting %>"><a href="#" onclick="return tab('ConditionalFormatting.aspx')">Conditional formatting</a></div>
<div style="<%= m_isShowAdvancedOptions %>"><a href="#" onclick="return tab('CalculationAdvancedOptions.aspx')">Advanced options</a></div><div style="<%= m_isShowScript %>"><a href="#" onclick="return tab('CalculationScript.aspx')">Script</a></div>
</form></body></html>
