<%@ Page Language="C#" Inherits="BrisaTec.BuildSubPopulation" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmSubPopulation"] %></title><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Analyse.js"></script>
<script><%= m_strContextualMenu %>
var m_nSaveLevel=1,m_isEdit=false,surveyId=<%= m_nSurveyId %>,userId=<%= m_nUserId %>,rightForSave=<%= m_nRightForSave %>,mode=<%= m_nDefaultMode %>;
function setLevel(n){m_nSaveLevel=n;}
function sel(){return document.getElementById('SubPop');}
function fr(id){return document.getElementById(id).contentWindow;}
// Loads the selected (or a new) sub-population into the cache (GUI frame) and shows the editor of its mode: 0 by GUI, 1 by script.
function edit(isNew){var o=sel().selectedOptions[0],id=isNew||!o||o.value<0?0:o.value;if(o&&!isNew)mode=+o.getAttribute('SubPopMode');document.getElementById('mode').value=mode;
document.getElementById('Caption').value=id?o.textContent:'';var g=document.getElementById('gui');g.onload=function(){var e=fr('script').document.getElementById('EditScript');if(e)e.value=fr('gui').script||'';};
g.src='SubPopulationByGUI.aspx?sry='+surveyId+'&SubPopId='+id;show();}
function show(){document.getElementById('gui').style.display=mode==0?'':'none';document.getElementById('script').style.display=mode==1?'':'none';}
// Saves (1), deletes (2) or compiles (3) through AsynchSubPopulation.aspx.
function act(a){var g=fr('gui').document.forms[0],w=fr('script').document,e=w.getElementById('EditScript'),f=w.forms[0];
ajax('AsynchSubPopulation.aspx',{Action:a,Type:mode,Caption:document.getElementById('Caption').value,Description:g.Description.value,SaveLevel:m_nSaveLevel,SurveyId:surveyId,Script:e.value,
nLogic12:g.logic12.value,nLogic14:g.logic14.value,nLogic34:g.logic34.value,DefaultScriptSeparator:f.DefaultScriptSeparator.value,isUseBreakLine:f.isUseBreakLine.checked},
function(t,x){var r=x.documentElement;document.getElementById('msg').innerHTML=r.textContent;showError(e,+r.getAttribute('start'),+r.getAttribute('length'));});}</script></head>
<body style="font:12px sans-serif" onload="edit(false)"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %></form><uc:Baseline id="VBaselineSubPop" runat="server"/>
<select id="SubPop" onchange="edit(false)"><%= m_strSubPopOption %></select> <button type="button" onclick="edit(true)">New</button>
<select id="mode" onchange="mode=+this.value;show()"><option value="0">GUI</option><option value="1">Script</option></select>
<%= m_MyTranslation["lblName"] %> <input id="Caption"/> <button type="button" onclick="mnuRoot.popup(event.pageX,event.pageY)">&#9662;</button>
<iframe id="gui" style="width:100%;height:320px;border:0"></iframe><iframe id="script" src="SubPopulationByScript.aspx" style="width:100%;height:320px;border:0"></iframe>
<button type="button" onclick="act(3)"><%= m_MyTranslation["mnuCompile"] %></button> <button type="button" onclick="act(1)">OK</button> <button type="button" onclick="act(2)"><%= m_MyTranslation["mnuRemove"] %></button> <span id="msg"></span>
</body></html>
