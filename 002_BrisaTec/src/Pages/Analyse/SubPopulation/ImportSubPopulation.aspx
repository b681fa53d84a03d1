<%@ Page Language="C#" Inherits="BrisaTec.ImportSubPopulation" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Menu.js"></script>
<script><%= m_strContextualMenu %>
var folder='<%= m_strFolderName %>',maxLevel=<%= m_nMaxSubPopLevel %>,selected=null;
function SelectItem(r){selected=r;}
function Rename(){if(!selected)return;var c=selected.querySelector('[index]'),n=c&&prompt('',c.textContent);if(n)c.textContent=n;}
function CheckedAll(){[].forEach.call(document.querySelectorAll('input[id^=chkSubPop]'),function(k){k.checked=true;});}
function UncheckedAll(){[].forEach.call(document.querySelectorAll('input[id^=chkSubPop]'),function(k){k.checked=false;});}
function go(){var f=document.getElementById('f'),ids=[],names=[];[].forEach.call(document.querySelectorAll('input[id^=chkSubPop]:checked'),function(k){var r=k.closest('tr');ids.push(r.getAttribute('RowId'));var c=r.querySelector('[index]');names.push(c?c.textContent:'');});
f.arrIds.value=ids.join(';');f.arrNames.value=names.join(';');f.submit();}</script></head>
<body style="font:12px sans-serif"><uc:Baseline id="MyBaseline" runat="server"/>
<table><%= m_strSubPopulationList %></table><select><%= m_strUserOption %></select>
<form id="Form1" runat="server"></form><form id="f" action="ImportSubPopulationIFrame.aspx" target="result" method="post"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="SurveyId" value="<%= m_nSurveyId %>"/><input type="hidden" name="arrIds"/><input type="hidden" name="arrNames"/>
<input type="hidden" name="nUserId" value="<%= SyvonixCommon.AppContext.GetUserId() %>"/><select name="ApplyTo"><% for (int i = 1; i <= m_nMaxSubPopLevel; i++) { %><option><%= i %></option><% } %></select> <button type="button" onclick="go()">OK</button></form>
<iframe name="result" style="width:100%;height:120px;border:0"></iframe></body></html>
