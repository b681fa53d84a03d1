<%@ Page Language="C#" Inherits="BrisaTec.SurveyOfGroupProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<%@ Register TagPrefix="uc" TagName="LSWU" Src="~/LSWUControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= HttpUtility.HtmlEncode(m_strSurveyName) %></title>
<script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/List.js"></script><script src="../../../Scripts/LSWU.js"></script>
<script>
LSWUCtrl.weightingDefault=<%= m_nDefaultWeighting %>;
function weights(on){LSWUCtrl.weighting.list.rows.forEach(function(r){r.firstChild.checked=on;});}
function setWeightingByDefault(){var l=LSWUCtrl.weighting.list;if(l.selected){LSWUCtrl.weightingDefault=l.id();l.rows.forEach(function(r){r.lastChild.style.fontWeight=r==l.selected?'bold':'';});}}
function checkAllWeight(){weights(true);}
function unCheckAllWeight(){weights(false);}
function waves(on){if(LSWUCtrl.waves)LSWUCtrl.waves.list.rows.forEach(function(r){r.firstChild.checked=on;});}
function selectAllWaves(){waves(true);}
function displayWaves(){document.getElementById('wavesContainer').style.display='';}
function hideWaves(){document.getElementById('wavesContainer').style.display='none';}
function checkAllWaves(){waves(true);}
function unCheckAllWaves(){waves(false);}
function save(){var d=LSWUCtrl.toXml();
 if(<%= m_strIsHiearchySriptVisible %>){var x=d.createElement('x');x.setAttribute('k','hierarchyScript');x.setAttribute('v',encodeURIComponent(document.getElementById('script').value));d.documentElement.appendChild(x);}
 opener.post('IFrameSurveySettings.aspx',{t:<%= Request.Params["aTo"] %>,iId:<%= m_nItemId %>,action:2,sry:<%= m_nSurveyId %>,v:new XMLSerializer().serializeToString(d)});close();}
addEventListener('load',function(){if(LSWUCtrl.weighting&&LSWUCtrl.weighting.list)LSWUCtrl.weighting.list.rows.forEach(function(r){if(r.node.getAttribute('id')==LSWUCtrl.weightingDefault)r.lastChild.style.fontWeight='bold';});});
</script><script><%= m_strContextualMenu %></script></head>
<body style="margin:0"><uc:Baseline id="MyBaseline" runat="server"/>
<form id="Form1"><b><%= HttpUtility.HtmlEncode(m_strSurveyName) %></b>
<uc:LSWU id="SurveySettingsCtrl" runat="server"/>
<div style="display:<%= m_strIsHiearchySriptVisible == "true" ? "block" : "none" %>"><textarea id="script" rows="4" style="width:98%"><%= HttpUtility.HtmlEncode(m_strHierarchyScript) %></textarea></div>
<input type="button" value="OK" onclick="save()"> <input type="button" value="Cancel" onclick="close()"></form>
</body></html>
