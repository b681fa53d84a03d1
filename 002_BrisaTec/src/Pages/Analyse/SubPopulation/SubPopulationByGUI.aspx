<%@ Page Language="C#" Inherits="BrisaTec.SubPopulationByGui" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script>
<script>var script="<%= m_strScript %>";
function cond(i){window.open('DefineConditionByGUI.aspx?idx='+i,'_blank','width=520,height=420');}
function logic(){var f=document.forms[0];ajax('SubPopulationByGUI.aspx',{action:1,logic12:f.logic12.value,logic14:f.logic14.value,logic34:f.logic34.value});}</script></head>
<body style="font:12px sans-serif"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="SubPopId" value="<%= m_nSubPopulationId %>"/>
<textarea name="Description" rows="2" cols="60"><%= HttpUtility.HtmlEncode(m_strDescription) %></textarea>
<% string[] logic = {"<option value=\"1\">AND</option><option value=\"0\">OR</option>", "<option value=\"0\" selected>OR</option><option value=\"1\">AND</option>"}; %>
<table><tr><td><a href="#" onclick="cond(0)">1</a> <span id="c0"><%= HttpUtility.HtmlEncode(m_arrCondition[0]) %></span></td></tr>
<tr><td><select name="logic12" onchange="logic()"><%= logic[m_nLogic12 == 0 ? 1 : 0] %></select></td></tr>
<tr><td><a href="#" onclick="cond(1)">2</a> <span id="c1"><%= HttpUtility.HtmlEncode(m_arrCondition[1]) %></span></td></tr>
<tr><td><select name="logic14" onchange="logic()"><%= logic[m_nLogic14 == 0 ? 1 : 0] %></select></td></tr>
<tr><td><a href="#" onclick="cond(2)">3</a> <span id="c2"><%= HttpUtility.HtmlEncode(m_arrCondition[2]) %></span></td></tr>
<tr><td><select name="logic34" onchange="logic()"><%= logic[m_nlogic34 == 0 ? 1 : 0] %></select></td></tr>
<tr><td><a href="#" onclick="cond(3)">4</a> <span id="c3"><%= HttpUtility.HtmlEncode(m_arrCondition[3]) %></span></td></tr></table></form></body></html>
