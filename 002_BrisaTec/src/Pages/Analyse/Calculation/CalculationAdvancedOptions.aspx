<%@ Page Language="C#" Inherits="BrisaTec.CalculationAdvancedOptions" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script>
<script>var options={<%= m_strAdvancedOptions %>};
function frameSave(cb){var p=document.getElementById('p').value.split('\n').filter(function(l){return l.indexOf('|')>0;}).join('§');ajax('CalculationAdvancedOptions.aspx',{asynch:'true',p:p},function(){cb();});}</script></head>
<body style="font:12px sans-serif" onload="document.getElementById('p').value=Object.keys(options).map(function(k){return k+'|'+options[k];}).join('\n')"><%= AppHelper.GetCsrfInput() %>
key|value<br/><textarea id="p" rows="8" cols="50"></textarea></body></html>
