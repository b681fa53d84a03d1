<%@ Page Language="C#" Inherits="BrisaTec.ImportFromSurvey" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation.GetValue("mnuImportFromSurvey") %></title>
<script>function load(){var f=document.getElementById('form1');document.getElementById('data').src='ImportFromSurveyIFrame.aspx?surveyid='+f.surveyid.value+'&datatype='+f.datatype.value;}</script></head>
<body style="margin:0;font:12px sans-serif"><uc:Baseline id="MyBaseline" runat="server"/>
<form id="form1" onchange="load()"><select name="surveyid"><option value="0"></option><%= SourceSurveyList %></select>
<select name="datatype"><option value="1"><%= m_MyTranslation["lblSubPop"] %></option><option value="2"><%= m_MyTranslation["mnuCreateVariable"] %></option><option value="3">Portfolio</option></select></form>
<iframe id="data" style="border:0;width:100%;height:360px"></iframe>
</body></html>
