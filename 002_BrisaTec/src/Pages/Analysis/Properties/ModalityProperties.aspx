<%@ Page Language="C#" Inherits="BrisaTec.ModalityProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<%@ Register TagPrefix="uc" TagName="LSWU" Src="~/LSWUControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmResponseProperties"] %></title>
<script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/List.js"></script><script src="../../../Scripts/LSWU.js"></script>
<script>
function initStyle(b,i,u,fc,bc){var f=document.getElementById('Form1');f.b.checked=b;f.i.checked=i;f.u.checked=u;f.fC.value=fc||'#000000';f.bC.value=bc||'#ffffff';}
function v(k){return LSWUCtrl[k]?LSWUCtrl[k].value:-10;}
function save(){var f=document.getElementById('Form1'),x=new XMLHttpRequest(),d=new FormData(),
 p={action:1,loc:'<%= BrisaTec.csFormatting.JavaScriptEncode(m_strLocation) %>',q:'<%= BrisaTec.csFormatting.JavaScriptEncode(m_strQuestionKey) %>',r:'<%= BrisaTec.csFormatting.JavaScriptEncode(m_strResponseEntryCode) %>',
 rName:f.rName.value,rValue:f.rValue.value,sort:f.sort.checked,LSWU:[v('level'),v('subPopulation'),v('weighting'),v('universe')].join(';'),
 style:['b','i','u'].filter(function(k){return f[k].checked;}).concat(['fC='+f.fC.value,'bC='+f.bC.value]).join('|'),__AntiCsrfToken:f.__AntiCsrfToken.value};
 for(var k in p)d.append(k,p[k]);x.open('POST','ModalityProperties.aspx');
 x.onload=function(){var r=new DOMParser().parseFromString(x.responseText,'text/xml').documentElement;if(r&&r.getAttribute('id')=='0')close();else alert(r?r.textContent:x.responseText);};x.send(d);}
</script></head>
<body style="margin:0;font:12px sans-serif"><uc:Baseline id="VBaselineProperties" runat="server"/>
<form id="Form1" onsubmit="save();return false"><%= AppHelper.GetCsrfInput() %>
<label><%= m_MyTranslation["lblName"] %> <input name="rName" value="<%= HttpUtility.HtmlAttributeEncode(m_strName) %>"></label>
<label><%= m_MyTranslation["lblValue"] %> <input name="rValue" value="<%= HttpUtility.HtmlAttributeEncode(m_strValue) %>" size="6"></label>
<label><input type="checkbox" name="sort"<%= m_IsAllowSort ? " checked" : "" %>><%= m_MyTranslation["lblAllowSort"] %></label><br>
<label><input type="checkbox" name="b"><b>B</b></label> <label><input type="checkbox" name="i"><i>I</i></label> <label><input type="checkbox" name="u"><u>U</u></label>
<input type="color" name="fC"> <input type="color" name="bC">
<div style="<%= m_isShowLWSU %>"><uc:LSWU id="LSWUCtrl" runat="server"/></div>
<input type="submit" value="OK"></form>
<script>initStyle(<%= m_strStyleArgument == "" ? "false,false,false,'',''" : m_strStyleArgument %>);</script>
</body></html>
