<%@ Page Language="C#" Inherits="BrisaTec.CalculationScript" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script>
<script>function frameSave(cb){ajax('CalculationScript.aspx',{asynch:'true',s:document.getElementById('s').value},function(){cb();});}
function compile(){ajax('CalculationScriptAsynch.aspx',{Action:2,SurveyId:parent.parent.surveyId||1,Script:document.getElementById('s').value},function(t,x){var r=x.documentElement;document.getElementById('msg').textContent=r.textContent;showError(document.getElementById('s'),+r.getAttribute('start'),+r.getAttribute('length'));});}</script></head>
<body style="font:12px sans-serif" onload="document.getElementById('s').value='<%= m_strScript %>'"><%= AppHelper.GetCsrfInput() %>
<textarea id="s" rows="8" cols="60"></textarea><br/><button type="button" onclick="compile()"><%= m_MyTranslation["mnuCompile"] %></button> <span id="msg"></span></body></html>
