<%@ Page Language="C#" Inherits="BrisaTec.ImportWeightingIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/List.js"></script>
<script>
var list;
function rename(){var r=list.selected,c;if(r&&(c=prompt('<%= m_MyTranslation["mnuRename"] %>',r.node.getAttribute('caption')))){r.node.setAttribute('caption',c);r.lastChild.textContent=c;}}
function checkAll(){list.rows.forEach(function(r){r.firstChild.checked=true;});}
function unCheckAll(){list.rows.forEach(function(r){r.firstChild.checked=false;});}
function importChecked(){var d=document.implementation.createDocument('','root',null);
 list.checked().forEach(function(r){var w=d.createElement('w');w.setAttribute('id',r.node.getAttribute('id'));w.setAttribute('c',r.node.getAttribute('caption'));d.documentElement.appendChild(w);});
 post('ImportWeightingIFrame.aspx',{SurveyId:<%= m_nSurveyId %>,sValue:new XMLSerializer().serializeToString(d)});}
</script><script><%= m_strContextualMenu %></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" method="post"><%= AppHelper.GetCsrfInput() %></form>
<div id="list" style="min-height:200px"></div><input type="button" value="<%= m_MyTranslation["mnuImportWeighting"] %>" onclick="importChecked()" <%= (int)m_nActionId == 1 ? "style=\"display:none\"" : "" %>>
<script>if('<%= m_strXmlFileName %>')list=new List('<%= m_strXmlFileName %>',document.getElementById('list'),{check:true,menu:mnuRoot});
if(<%= (int)m_nActionId %>==1){document.getElementById('list').innerHTML='<%= m_nErrorId %>'==0?'OK':'<%= BrisaTec.csFormatting.JavaScriptEncode(m_strErrorDescription) %>';try{window.top.opener.location.reload();}catch(e){}}</script>
</body></html>
