<%@ Page Language="C#" Inherits="BrisaTec.MainCalculationProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmCalculationProperties"] %></title><script src="../../../Scripts/Analyse.js"></script>
<script>// The General tab stays loaded in its frame; another tab hands its part to the calculation (frameSave) before the next one opens ('' = General).
function tab(u){var p=document.getElementById('pane');function go(){p.style.display=u?'':'none';document.getElementById('general').style.display=u?'none':'';if(u)p.src=u;}pane(go);}
function pane(cb){var p=document.getElementById('pane'),f=p.contentWindow;if(p.style.display!='none'&&f.frameSave)f.frameSave(cb);else cb();}
// Each tab page saves its part into the calculation of the cache (frameSave), then the calculation goes into the collection.
function save(){pane(function(){document.getElementById('general').contentWindow.frameSave(done);});}
function done(){var o=fieldsOf(document.getElementById('Form1'));o.asynch='true';o.k='<%= m_strCalculationKey %>';o.kBef='<%= m_strCalculationKeyBefore %>';
ajax('MainCalculationProperties.aspx',o,function(t){document.getElementById('msg').textContent=t.indexOf('<r>0</r>')>=0?'OK':t;});}</script></head>
<body style="font:12px sans-serif"><uc:Baseline id="VBaselineProperties" runat="server"/>
<form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<%= m_MyTranslation["lblName"] %> <input name="n"/><input type="hidden" name="ct" value="true"/><input type="hidden" name="r" value="false"/>
<input type="hidden" name="c" value="false"/><input type="hidden" name="imp" value="true"/><input type="hidden" name="h" value="false"/>
<% for (int i = 0; i < 3; i++) { %><input type="hidden" name="c<%= i %>"/><input type="hidden" name="lswu<%= i %>" value="-10;-10;-10;-10"/><% } %></form>
<div><a href="#" onclick="tab('')">General</a> | <a href="#" onclick="tab('CalculationTotalIn.aspx?t=1')">Total in</a> | <a href="#" onclick="tab('CalculationAdvancedOptions.aspx')">Advanced</a> | <a href="#" onclick="tab('CalculationScript.aspx')">Script</a> |
<a href="#" onclick="tab('RankingOptions.aspx')">Ranking</a> | <a href="#" onclick="tab('ConditionalFormatting.aspx')">Conditional formatting</a></div>
<iframe id="general" src="../../Analysis/Properties/GeneralProperties.aspx" style="width:100%;height:260px;border:1px solid #ccc"></iframe><iframe id="pane" style="display:none;width:100%;height:260px;border:1px solid #ccc"></iframe><br/><button type="button" onclick="save()">OK</button> <span id="msg"></span> type <%= m_nCalculationType %>
</body></html>
