<%@ Page Language="C#" Inherits="BrisaTec.DefineConditionByGui" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script>
<script>var list=[],idx=new URLSearchParams(location.search).get('idx');
function r(code,caption,selected){this.code=code;this.caption=caption;this.selected=selected;}
function addResponse(x){list.push(x);}
<%= m_strResponses %>
// Saves the condition (question key, type, selected entry codes or the value) into the cached sub-population.
function save(){var f=document.getElementById('Form1'),v=<%= m_isCloseQuestion %>?[].map.call(f.querySelectorAll('input[name=c]:checked'),function(k){return k.value;}).join(';'):f.v.value;
ajax('DefineConditionByGUI.aspx',{asynch:'true',idx:idx,q:f.q.value,t:f.t.value,v:v},function(t,x){var o=window.opener;if(o){var s=o.document.getElementById('c'+idx);if(s)s.textContent=x.documentElement.textContent;}window.close();});}</script></head>
<body style="font:12px sans-serif"><uc:Baseline id="VBaselineCondition" runat="server"/><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<input name="q" value="<%= m_strQuestionKey %>"/> <b>"<%= m_strQuestionCaption %>"</b> (<%= m_nQuestionType %>)
<select name="t"><option value="0">=</option><option value="1" <%= m_nConditionType == 1 ? "selected" : "" %>>&lt;&gt;</option><option value="2" <%= m_nConditionType == 2 ? "selected" : "" %>>all</option></select>
<div id="resp"></div><input name="v" value="<%= m_strSelections %>"/><br/><button type="button" onclick="save()">OK</button></form>
<script>document.getElementById('resp').innerHTML=list.map(function(x){return '<label><input type="checkbox" name="c" value="'+x.code+'"'+(x.selected?' checked':'')+'/>'+x.caption.replace(/</g,'&lt;')+'</label><br/>';}).join('');</script></body></html>
