<%@ Page Language="C#" Inherits="BrisaTec.ChartType" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../../Styles/css/MenuXp.css" /><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Chart.js"></script></head>
<body onload="init()"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<script type="text/xml" id="flow"><%= m_strXmlFlow %></script>
<% var d = m_MyTemplate.Definition; %>
<fieldset><legend><%= m_MyTranslation["lblChartType"] %></legend><div id="types" data-v="<%= (int)d.ChartType %>"></div>
<%= m_MyTranslation["lblChartStyle"] %> <select id="s" data-v="<%= d.Style %>"><option value="0">&#9632;</option><option value="1">&#9679;</option></select>
<label><input type="checkbox" id="stck" data-v="<%= d.IsStack ? 1 : 0 %>" /><%= m_MyTranslation["lblChartStack"] %></label> <select id="stckSt" data-v="<%= d.StackStyle %>"><option value="0">&Sigma;</option><option value="1">100%</option></select>
<label><input type="checkbox" id="is3d" data-v="<%= d.Is3dView ? 1 : 0 %>" /><%= m_MyTranslation["lbl3D"] %></label></fieldset>
<button type="button" onclick="apply()"><%= m_MyTranslation["btnApply"] %></button>
<p><%= m_MyTranslation["lblChartImageFormat"] %> <select id="imgType" onchange="chartPost(15,{imgType:this.value})"><%= m_strImageFormatOptions %></select></p>
<input type="hidden" id="templateType" value="<%= (int)m_nTemplateType %>" />
</form><script>
function init(){var x=new DOMParser().parseFromString(document.getElementById('flow').textContent,'text/xml'),b=document.getElementById('types');
  [].forEach.call(x.getElementsByTagName('item'),function(i){b.insertAdjacentHTML('beforeend','<label><input type="radio" name="t" value="'+i.getAttribute('t')+'"'+(i.getAttribute('t')==b.dataset.v?' checked':'')+'>'+esc(i.getAttribute('c'))+'</label> ');});
  b.removeAttribute('data-v');chartInit();}
function v(id){var e=document.getElementById(id);return e.type=='checkbox'?e.checked:e.value;}
function apply(){chartPost(10,{t:document.querySelector('[name=t]:checked').value,s:v('s'),stck:v('stck'),stckSt:v('stckSt'),is3d:v('is3d')});}
</script></body></html>
