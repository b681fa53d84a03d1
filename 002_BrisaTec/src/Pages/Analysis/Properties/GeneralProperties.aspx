<%@ Page Language="C#" Inherits="BrisaTec.GeneralProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="LSWU" Src="~/LSWUControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/List.js"></script><script src="../../../Scripts/LSWU.js"></script>
<script>var calculation={key:'<%= BrisaTec.csFormatting.JavaScriptEncode(m_strCalculationKey) %>',code:<%= m_nCaculationCode %>,lswu:'<%= m_strLSWU %>',ranking:<%= m_strIsRankingActivate %>,conditional:<%= m_strHasConditional %>};</script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1">
<b><%= HttpUtility.HtmlEncode(m_strCalculationName) %></b><br>
<label><input type="checkbox" name="isCrossTab"<%= m_strIsCrossTab %>>Cross tab</label>
<label><input type="checkbox" name="isTotalRow"<%= m_strIsTotalRow %>>Total row</label>
<label><input type="checkbox" name="isTotalCol"<%= m_strIsTotalCol %>>Total column</label>
<label><input type="checkbox" name="isImplicit"<%= m_strIsImplicit %>>Implicit total</label>
<label><input type="checkbox" name="isHidden"<%= m_strIsHidden %>>Hidden</label>
<uc:LSWU id="LSWUCtrl" runat="server"/>
<div style="<%= m_isShowRanking %>">Ranking</div><div style="<%= m_isShowConditionalFormatting %>">Conditional formatting</div>
<div style="<%= m_isShowAdvancedOptions %>">Advanced options</div><div style="<%= m_isShowScript %>">Script</div>
</form></body></html>
