<%@ Page Language="C#" Inherits="BrisaTec.NumVariable" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="ScriptToolBar" Src="~/ScriptToolBar.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script>
<script>// Compiles (3) or saves (1) the calculated question through Script.aspx; a script error is selected in the editor.
function CompileScript(a){var f=document.getElementById('Form1'),p=parent,l=p.document.getElementById('LoopLevel');
ajax('Script.aspx',{Action:a||3,VariableId:document.getElementById('VarId').value,Type:<%= m_nType %>,SaveLevel:p.m_nSaveLevel||<%= m_nApplyTo %>||1,Caption:f.Caption.value,LoopLevel:l&&l.value||<%= m_nLoopLevel %>,SurveyId:<%= m_nSurveyId %>,
Script:document.getElementById('EditScript').value,DefaultScriptSeparator:f.DefaultScriptSeparator.value,isUseBreakLine:f.isUseBreakLine.checked},function(t,x){var r=x.documentElement;
document.getElementById('msg').innerHTML=r.textContent;if(+r.getAttribute('var')>0)document.getElementById('VarId').value=r.getAttribute('var');showError(document.getElementById('EditScript'),+r.getAttribute('start'),+r.getAttribute('length'));});}</script></head>
<body style="font:12px sans-serif"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %><input type="hidden" id="VarId" value="<%= m_nVariableId %>"/>
<%= m_MyTranslation.GetMyString("lblName") %> <input name="Caption" value="<%= HttpUtility.HtmlAttributeEncode(m_strCaption) %>" <%= m_strIsDisabled == "true" ? "disabled" : "" %>/>
<uc:ScriptToolBar id="ScriptToolBar" runat="server"/>
<button type="button" onclick="CompileScript(3)"><%= m_MyTranslation.GetMyString("mnuCompile") %></button> <button type="button" onclick="CompileScript(1)" <%= m_strIsDisabled == "true" ? "disabled" : "" %>>OK</button>
<span id="msg"><%= m_strErrorMessage %></span></form></body></html>
