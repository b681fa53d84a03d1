<%@ Page Language="C#" Inherits="BrisaTec.SelSearchsIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" runat="server"></form><div id="pages"></div><div id="tree"></div>
<script><%= m_strContextualMenu %>
// Pages of found questions: Q~-1 is the first; showing another page loads its questions into TvwSearch.
var count=<%= m_nXmlCount %>,path='<%= m_strXmlPath %>',pages=document.getElementById('pages');
function show(i){qTree(document.getElementById('tree'),path,'TvwSearch','Q~'+i);}
function page(i){var x=new XMLHttpRequest();x.open('GET','SelSearchsIFrame.aspx?asynch=true&idx='+i);x.onload=function(){if(/id="0"/.test(x.responseText))show(i);else alert(x.responseText);};x.send();}
if(<%= (int)m_nAction %>==1&&path){for(var i=-1;i<count;i++)pages.insertAdjacentHTML('beforeend','<a href="#" onclick="page('+i+');return false">'+(i+2)+'</a> ');show(-1);}
</script></body></html>
