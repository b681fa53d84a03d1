<%@ Page Language="C#" Inherits="BrisaTec.BuildChart" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmChartBuilder"] %></title><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="load()"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<av:Baseline id="VBaselineChart" runat="server" />
<input type="hidden" id="userId" value="<%= m_nUserId %>" /><select id="tpl" onchange="load()"><%= m_strChartOption %></select>
<button type="button" onclick="chartPost(4,{},function(){tab(cur)})"><%= m_MyTranslation["btnNew"] %></button>
<button type="button" id="btnSave" onclick="if(<%= m_nRightForSave %>>0){var r=this.getBoundingClientRect();mnuRoot.popup(r.left+scrollX,r.bottom+scrollY);}"><%= m_MyTranslation["btnSave"] %></button>
<button type="button" onclick="if(confirm(sel().text))chartPost(2,{})"><%= m_MyTranslation["btnDelete"] %></button>
<div><a href="#" onclick="tab('ChartType')"><%= m_MyTranslation["lblChartType"] %></a> | <a href="#" onclick="tab('ChartSeries')"><%= m_MyTranslation["lblChartSeries"] %></a> |
<a href="#" onclick="tab('ChartAxis')">X / Y</a> | <a href="#" onclick="tab('ChartLegend')"><%= m_MyTranslation["lblChartLegend"] %></a> |
<a href="#" onclick="tab('ChartAnnotation')"><%= m_MyTranslation["lblChartAnnotation"] %></a> | <a href="#" onclick="tab('ChartCustom')"><%= m_MyTranslation["lblChartCustom"] %></a></div>
<iframe id="tab" style="width:100%;height:230px;border:0"></iframe>
<fieldset><legend><%= m_MyTranslation["lblChartPreview"] %></legend><div id="preview"></div></fieldset>
</form><script>
var cur='ChartType';
function sel(){var s=document.getElementById('tpl');return s.options[s.selectedIndex];}
function tab(p){cur=p;document.getElementById('tab').src=p+'.aspx?'+Date.now();}
function load(){var o=sel();chartPost(3,{id:o?o.value:1},function(){tab(cur);});}
function showChart(r){if(!r)return;if(r.getAttribute('err'))alert(r.getAttribute('err'));document.getElementById('preview').innerHTML=r.textContent;
  var id=r.getAttribute('newId')||r.getAttribute('selId');if(id)location.href='BuildChart.aspx?nChartTemplateId='+id;}
function save(level){var o=sel(),n=prompt('<%= m_MyTranslation["lblName"] %>',o?o.text:'');if(n)chartPost(1,{n:n,aT:level});}
function setLevelUser(){save(1);}function setLevelGroup(){save(2);}function setLevelCompany(){save(3);}function setLevelAll(){save(4);}
<%= m_strContextualMenu %>
</script></body></html>
