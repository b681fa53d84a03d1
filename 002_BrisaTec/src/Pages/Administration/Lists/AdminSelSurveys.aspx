<%@ Page Language="C#" Inherits="BrisaTec.AdminSelSurveys" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["lblSurveys"] %></title>
<script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/List.js"></script>
<script>
var m_arrServers=new Array(),list;
function act(a){var id=list.id();if(a!=5&&!id)return;post('AdminSelSurveys.aspx',{Action:a,SurveyId:id});}
function ShowSurveyProperties(){if(list.id())window.open('Properties/SurveyProperties.aspx?SurveyId='+list.id(),'sp','width=720,height=640');}
function AddSurvey(){document.getElementById('add').style.display='block';}
function RefreshSurveyList(){location='AdminSelSurveys.aspx';}
function ReloadSurvey(){act(6);}
function ReloadSurveyData(){act(7);}
function ReloadAllSurveys(){act(5);}
function DeleteSurvey(){if(list.id()&&confirm('<%= m_MyTranslation["mnuRemove"] %>?'))act(2);}
function ImportSubPop(){if(list.id())window.open('../../Analyse/SubPopulation/ImportSubPopulation.aspx?SurveyId='+list.id());}
function ImportPortfolio(){if(list.id())window.open('../../Analysis/ImportPortfolio.aspx?SurveyId='+list.id());}
function GenerateXmlOfSurvey(){if(list.id())window.open('SurveyGenerationProgress.aspx?sId='+list.id(),'sg','width=420,height=200');}
</script>
<script><%= m_strServesList %><%= m_strContextualMenu %></script>
</head>
<body style="margin:0;font:12px sans-serif">
<form id="Form1" method="post" action="AdminSelSurveys.aspx" onsubmit="return <%= m_strIsLicenceAvailabled %>"><%= AppHelper.GetCsrfInput() %>
<div id="add" style="display:none;padding:6px;background:#eee">
<input type="hidden" name="Action" value="1">
<%= m_MyTranslation["mnuAddSurvey"] %>: <input name="sPath" size="40" title="path in the survey folder">
<select name="ServerId" id="ServerId"></select> <input type="submit" value="OK">
</div></form>
<div id="surveys" style="min-height:90vh"></div>
<script>
m_arrServers.forEach(function(o){document.getElementById('ServerId').add(o);});
list=new List('<%= m_strXmlFileName %>',document.getElementById('surveys'),{menu:mnuRoot,open:ShowSurveyProperties,extra:function(n){return n.getAttribute('d')?' - '+n.getAttribute('d'):'';}});
if(<%= m_nErrorId %>!=0)alert('<%= BrisaTec.csFormatting.JavaScriptEncode(m_strErrorDescription) %>');
list.rows.forEach(function(r){if(r.node.getAttribute('id')=='<%= m_nAddedSurveyId %>'){list.select(r);ShowSurveyProperties();}});
</script>
</body></html>
