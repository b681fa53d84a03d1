<%@ Page Language="C#" Inherits="BrisaTec.MainProfile" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmProfile"] %></title><script src="../../../Scripts/Analyse.js"></script>
<script>function run(){ajax('ProfileAsynch.aspx',{act:1},function(t,x){var r=x.documentElement;document.getElementById('msg').textContent=r.getAttribute('id')=='0'?r.getAttribute('k'):r.textContent;});}
function dlg(u){window.open(u,'_blank','width=640,height=520');}</script></head>
<body style="font:12px sans-serif"><%= AppHelper.GetCsrfInput() %>
<button onclick="run()"><%= m_MyTranslation["mnuRun"] %></button> <button onclick="dlg('MainProfileSettings.aspx')"><%= m_MyTranslation["lblSettings"] %></button>
<button onclick="dlg('../Calculation/MainCalculationProperties.aspx?k=nC')"><%= m_MyTranslation["frmCalculationProperties"] %></button>
<button onclick="dlg('../SubPopulation/BuildSubPopulation.aspx?SurveyId=0')"><%= m_MyTranslation["lblSubPop"] %></button>
<button onclick="dlg('../Variable/ProfileScripting.aspx?VarId=0&SurveyId=0&lg=0')"><%= m_MyTranslation["mnuCreateVariable"] %></button> <span id="msg"></span>
</body></html>
