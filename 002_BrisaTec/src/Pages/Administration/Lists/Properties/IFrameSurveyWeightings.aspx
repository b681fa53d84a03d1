<%@ Page Language="C#" Inherits="BrisaTec.IFrameSurveyWeightings" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../../Scripts/Menu.js"></script><script src="../../../../Scripts/List.js"></script>
<script>
var list;
function ImportWeighting(){window.open('../ImportWeighting.aspx?SurveyId=<%= Request.Params["SurveyId"] %>','iw','width=480,height=420');}
function Delete(){if(list.id())post('IFrameSurveyWeightings.aspx',{SurveyId:<%= m_nSurveyId %>,Action:1,WeightingId:list.id()});}
function ReloadPage(){location='IFrameSurveyWeightings.aspx?SurveyId=<%= m_nSurveyId %>';}
</script><script><%= m_strContextualMenu %></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" method="post"><%= AppHelper.GetCsrfInput() %></form>
<div id="list" style="min-height:180px"></div>
<script>list=new List('<%= m_strXmlFileName %>',document.getElementById('list'),{menu:mnuRoot});
if(<%= m_nErrorId %>!=0)alert('<%= BrisaTec.csFormatting.JavaScriptEncode(m_strErrorDescription) %>');</script>
</body></html>
