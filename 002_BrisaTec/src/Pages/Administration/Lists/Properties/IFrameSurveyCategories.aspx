<%@ Page Language="C#" Inherits="BrisaTec.IFrameSurveyCategories" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../../Scripts/Menu.js"></script><script src="../../../../Scripts/List.js"></script>
<script>
var list,latest='<%= m_strLatestPath %>';
function AddCategory(){var p=prompt('<%= m_MyTranslation["mnuAddCategory"] %> '+latest,'');if(p)post('IFrameSurveyCategories.aspx',{SurveyId:<%= m_nSurveyId %>,Action:1,sPath:p});}
function DeleteCategory(){if(list.id())post('IFrameSurveyCategories.aspx',{SurveyId:<%= m_nSurveyId %>,Action:2,CategoryId:list.id()});}
function move(d){var r=list.selected,i=list.rows.indexOf(r);if(!r||i+d<0||i+d>=list.rows.length)return;list.rows.splice(i,1);list.rows.splice(i+d,0,r);
 post('IFrameSurveyCategories.aspx',{SurveyId:<%= m_nSurveyId %>,Action:3,CategoryId:list.rows.map(function(x){return x.node.getAttribute('id');}).join(';')});}
</script><script><%= m_strContextualMenu %></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" method="post"><%= AppHelper.GetCsrfInput() %></form>
<div style="background:#eee;padding:2px"><a href="javascript:AddCategory()">+</a> <a href="javascript:move(-1)">&#9650;</a> <a href="javascript:move(1)">&#9660;</a></div>
<div id="list" style="min-height:180px"></div>
<script>list=new List('<%= m_strXmlFileName %>',document.getElementById('list'),{menu:mnuRoot});
if(<%= m_nErrorId %>!=0)alert('<%= BrisaTec.csFormatting.JavaScriptEncode(m_strErrorDescription) %>');</script>
</body></html>
