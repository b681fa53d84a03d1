<%@ Page Language="C#" Inherits="BrisaTec.ConditionalFormatting" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script>
<script>function Conditional(id,type,a,b,extent,on,style){this.id=id;this.type=type;this.a=a;this.b=b;this.extent=extent;this.on=on;this.style=style;}
function ConditionalCalculateOn(ct,tr,tc){this.v=[ct,tr,tc];}
function ConditionalStyle(b,i,u,fore,back){this.b=b;this.i=i;this.u=u;this.fore=fore;this.back=back;}
var ConditionalHandler={items:[],add:function(c){this.items.push(c);}};
<%= m_strConditionals %>
// One condition a line: type|a|b|extent|crossTab,totalRow,totalColumn|b|i|u|fC=#rrggbb|bC=#rrggbb
function text(c){var s=c.style;return [c.type,c.a,c.b,c.extent,c.on.v.join(',')].concat(s.b?['b']:[],s.i?['i']:[],s.u?['u']:[],['fC='+s.fore,'bC='+s.back]).join('|');}
function frameSave(cb){ajax('ConditionalFormatting.aspx',{k:'<%= m_isComingFromContextMenu ? m_strCalculationKey : "" %>',asynch:'true',cm:'<%= m_isComingFromContextMenu.ToString().ToLower() %>',c:document.getElementById('c').value.split('\n').filter(String).join('§')},function(){if(cb)cb();});}</script></head>
<body style="font:12px sans-serif" onload="document.getElementById('c').value=ConditionalHandler.items.map(text).join('\n')"><%= AppHelper.GetCsrfInput() %>
<textarea id="c" rows="8" cols="60"></textarea><br/><button type="button" onclick="frameSave()">OK</button></body></html>
