<%@ Page Language="C#" Inherits="BrisaTec.ChartSeries" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Fill" Src="~/ChartFillEffects.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="init()"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<script type="text/xml" id="flow"><%= m_strXmlFlow %></script>
<fieldset><legend><%= m_MyTranslation["lblChartSeries"] %></legend>
<select id="list" size="6" style="min-width:8em;vertical-align:top" onchange="show()" oncontextmenu="mnuSeries.popup(event.pageX,event.pageY);return false"></select>
<span id="fx"><av:Fill id="Series" runat="server" /></span></fieldset>
<button type="button" onclick="chartPost(12,{x:new XMLSerializer().serializeToString(doc)})"><%= m_MyTranslation["btnApply"] %></button>
</form><script>
var doc,fx=document.getElementById('fx'),list=document.getElementById('list');
function items(){return doc.documentElement.getElementsByTagName('item');}
function draw(k){list.innerHTML='';[].forEach.call(items(),function(i,n){i.setAttribute('id',n+1);i.setAttribute('c',n+1);list.add(new Option('<%= m_MyTranslation["lblChartSeries"] %> '+(n+1),n));});list.selectedIndex=Math.min(k,list.length-1);show();}
function show(){var i=items()[list.selectedIndex];if(i)fx.querySelectorAll('[name]').forEach(function(e){var v=i.getAttribute(e.name);e.value=e.type=='color'?'#'+v:v;});}
function init(){doc=new DOMParser().parseFromString(document.getElementById('flow').textContent,'text/xml');draw(0);
  fx.onchange=function(){var i=items()[list.selectedIndex];if(i)fx.querySelectorAll('[name]').forEach(function(e){i.setAttribute(e.name,e.type=='color'?e.value.substr(1).toUpperCase():e.value);});};}
function insertSerie(){var i=items()[list.selectedIndex]||doc.createElement('item');doc.documentElement.appendChild(i.cloneNode());draw(items().length-1);}
function removeSerie(){var i=items()[list.selectedIndex];if(i&&items().length>1){i.parentNode.removeChild(i);draw(list.selectedIndex);}}
<%= m_strContextualMenu %>
</script></body></html>
