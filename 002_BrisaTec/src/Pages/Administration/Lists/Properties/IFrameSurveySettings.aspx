<%@ Page Language="C#" Inherits="BrisaTec.IFrameSurveySettings" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../../Scripts/Menu.js"></script><script src="../../../../Scripts/List.js"></script>
<style>td,th{font:12px sans-serif;padding:2px 6px;text-align:left}tr.sel{background:#cde}</style>
<script>
var t=<%= (int)m_nApplyTo %>,iId=<%= m_nItemId %>,sel=null;
function send(a,f){f.t=t;f.iId=iId;f.action=a;post('IFrameSurveySettings.aspx',f);}
function addSurvey(){var s=document.getElementById('add');s.style.display=s.style.display=='none'?'':'none';}
function addChecked(){var ids=[].filter.call(document.querySelectorAll('#add input'),function(c){return c.checked;}).map(function(c){return c.value+';';}).join('');if(ids)send(1,{sry:ids});}
function setSurveyOnLine(){if(sel)send(4,{sry:sel,v:0});}
function setSurveyOffLine(){if(sel)send(4,{sry:sel,v:1});}
function resetOfflineState(){if(sel)send(4,{sry:sel,v:-9999});}
function deleteSurvey(){if(sel)send(3,{sry:sel});}
function refresh(){location='IFrameSurveySettings.aspx?t='+t+'&iId='+iId;}
function showSurveySettings(){if(sel)window.open('../SurveyOfGroupProperties.aspx?aTo='+t+'&iId='+iId+'&sryId='+sel,'sog','width=640,height=700');}
</script><script><%= m_strContextualMenu %></script></head>
<body style="margin:0"><form id="form1" method="post"><%= AppHelper.GetCsrfInput() %></form>
<div id="add" style="display:none;background:#eee;padding:4px;font:12px sans-serif"><%= string.Join("", System.Linq.Enumerable.Select(SyvonixSurvey.SurveyFactory.GetCollection(), s => "<label><input type=\"checkbox\" value=\"" + s.Id + "\">" + HttpUtility.HtmlEncode(s.Name) + "</label> ")) %><input type="button" value="OK" onclick="addChecked()"></div>
<table id="grid" style="width:100%;min-height:100px" oncontextmenu="mnuSurvey.popup(event.pageX,event.pageY);return false"><tr><th><%= m_MyTranslation["lblSurveys"] %></th><th>Status</th><th><%= m_MyTranslation["lblSubPop"] %></th><th><%= m_MyTranslation["lblWeighting"] %></th><th><%= m_MyTranslation["lblUniverse"] %></th><th><%= m_MyTranslation["lblPackage"] %></th><th><%= m_MyTranslation["lblLanguage"] %></th></tr></table>
<script>
var d=new DOMParser().parseFromString('<%= m_strXml %>','text/xml');
[].forEach.call(d.getElementsByTagName('s'),function(s){
  var r=document.getElementById('grid').insertRow(-1),a=function(n){return s.getAttribute(n);};
  r.onmousedown=function(){[].forEach.call(r.parentNode.rows,function(x){x.className='';});r.className='sel';sel=a('id');};r.ondblclick=showSurveySettings;
  [a('n'),a('off')=='0'?'Online':a('off')=='-9999'?'':'Offline','','','','',''].forEach(function(v){r.insertCell(-1).textContent=v;});
  var x=new XMLHttpRequest();x.open('GET','IFrameSurveySettings.aspx?asynch=1&id='+a('id')+'&s='+a('s')+'&w='+a('w')+'&u='+a('u')+'&p='+a('p')+'&lg='+a('lg'));
  x.overrideMimeType('text/xml');x.onload=function(){var c=x.responseXML&&x.responseXML.documentElement;if(c)['s','w','u','p','lg'].forEach(function(k,i){r.cells[i+2].textContent=c.getAttribute(k);});};x.send();
});
if('<%= BrisaTec.csFormatting.JavaScriptEncode(m_strErrorDescrption) %>')alert('<%= BrisaTec.csFormatting.JavaScriptEncode(m_strErrorDescrption) %>');
</script></body></html>
