<%@ Page Language="C#" Inherits="BrisaTec.BuildSubPopulation" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmSubPopulation"] %></title><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Analyse.js"></script>
<script><%= m_strContextualMenu %>
var m_nSaveLevel=1,m_isEdit=false,surveyId=<%= m_nSurveyId %>,userId=<%= m_nUserId %>,rightForSave=<%= m_nRightForSave %>,mode=<%= m_nDefaultMode %>;
function setLevel(n){m_nSaveLevel=n;}
function sel(){return document.getElementById('SubPop');}
// Opens the selected (or a new) sub-population in the editor of its mode: 0 by GUI, 1 by script.
function edit(isNew){var o=sel().selectedOptions[0],id=isNew||!o?0:o.value;if(o&&!isNew)mode=+o.getAttribute('SubPopMode');document.getElementById('mode').value=mode;
document.getElementById('pane').src=(mode==0?'SubPopulationByGUI.aspx?sry='+surveyId+'&SubPopId=':'SubPopulationByScript.aspx?sry='+surveyId+'&SubPopId=')+id;}
// Saves (1), compiles (2) or deletes (3) through AsynchSubPopulation.aspx.
function act(a){var w=document.getElementById('pane').contentWindow,e=w.document.getElementById('EditScript'),f=w.document.forms[0];
ajax('AsynchSubPopulation.aspx',{Action:a,Type:mode,Caption:document.getElementById('Caption').value,Description:(f&&f.Description?f.Description.value:''),SaveLevel:m_nSaveLevel,SurveyId:surveyId,Script:e?e.value:'',
nLogic12:f&&f.logic12?f.logic12.value:1,nLogic14:f&&f.logic14?f.logic14.value:1,nLogic34:f&&f.logic34?f.logic34.value:1,DefaultScriptSeparator:f&&f.DefaultScriptSeparator?f.DefaultScriptSeparator.value:'',isUseBreakLine:!!(f&&f.isUseBreakLine&&f.isUseBreakLine.checked)},
function(t,x){var r=x.documentElement;document.getElementById('msg').innerHTML=r.textContent;showError(e,+r.getAttribute('start'),+r.getAttribute('length'));});}</script></head>
<body style="font:12px sans-serif" onload="edit(false)"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %></form><uc:Baseline id="VBaselineSubPop" runat="server"/>
<select id="SubPop" onchange="edit(false)"><%= m_strSubPopOption %></select> <button type="button" onclick="edit(true)">New</button>
<select id="mode" onchange="mode=+this.value;edit(true)"><option value="0">GUI</option><option value="1">Script</option></select>
<%= m_MyTranslation["lblName"] %> <input id="Caption"/> <button type="button" onclick="mnuRoot.popup(event.pageX,event.pageY)">&#9662;</button>
<iframe id="pane" style="width:100%;height:320px;border:0"></iframe>
<button type="button" onclick="act(2)"><%= m_MyTranslation["mnuCompile"] %></button> <button type="button" onclick="act(1)">OK</button> <button type="button" onclick="act(3)"><%= m_MyTranslation["mnuRemove"] %></button> <span id="msg"></span>
</body></html>
