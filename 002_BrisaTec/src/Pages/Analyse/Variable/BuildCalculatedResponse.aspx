<%@ Page Language="C#" Inherits="BrisaTec.BuildCalculatedResponse" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmCalculatedResponse"] %></title><script src="../../../Scripts/Analyse.js"></script>
<script>var responses=[<%= m_strResponsesList %>],entryCode='<%= HttpUtility.JavaScriptStringEncode(m_strEntryCode) %>',script='<%= HttpUtility.JavaScriptStringEncode(m_strScript) %>';
// Compiles (1) or validates (2) the response through AsynchCalculatedResponse.aspx.
function act(a){var e=document.getElementById('pane').contentDocument.getElementById('EditScript');
ajax('AsynchCalculatedResponse.aspx',{act:a,loc:'<%= HttpUtility.JavaScriptStringEncode(m_strLocation) %>',n:document.getElementById('n').value,k:'<%= HttpUtility.JavaScriptStringEncode(m_strQuestionKey) %>',eC:entryCode,s:e.value},
function(t,x){var r=x.documentElement;if(r.getAttribute('eC'))entryCode=r.getAttribute('eC');document.getElementById('msg').textContent=r.textContent;showError(e,+r.getAttribute('start'),+r.getAttribute('length'));});}</script></head>
<body style="font:12px sans-serif"><uc:Baseline id="VBaselineVariable" runat="server"/><%= AppHelper.GetCsrfInput() %>
<%= m_MyTranslation["lblName"] %> <input id="n" value="<%= HttpUtility.HtmlAttributeEncode(m_strResponseCaption) %>"/>
<iframe id="pane" src="CalculatedResponseScript.aspx" onload="this.contentDocument.getElementById('EditScript').value=script" style="width:100%;height:300px;border:0"></iframe>
<button type="button" onclick="act(1)"><%= m_MyTranslation["mnuCompile"] %></button> <button type="button" onclick="act(2)">OK</button> <span id="msg"></span></body></html>
