<%@ Page Language="C#" Inherits="BrisaTec.SelMyView" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuMyView"] %></title><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" method="post" action="SelMyViewAsynch.aspx" target="result"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="Action" value="1">
<button><%= m_MyTranslation["frmSave"] %></button></form><div id="tree"></div><iframe name="result" style="display:none"></iframe>
<script><%= m_strContextualMenu %>
var surveyId=<%= m_nSurveyId %>;qTree(document.getElementById('tree'),'<%= m_strXmlPath %>','TvwMyView');
</script></body></html>
