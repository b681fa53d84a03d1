<%@ Page Language="C#" Inherits="BrisaTec.ProfileScripting" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation.GetMyString("frmCalculatedQuestion") %></title><script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/Analyse.js"></script>
<script><%= m_strContextualMenu %>
var m_nSaveLevel=1,m_isEdit=false,surveyId=<%= m_nSurveyId %>,userId=<%= m_nUserId %>,rightForSave=<%= m_nRightForSave %>;
function SetLevelUser(){m_nSaveLevel=1;}function SetLevelGroup(){m_nSaveLevel=2;}function SetLevelCompany(){m_nSaveLevel=3;}function SetLevelAll(){m_nSaveLevel=4;}
function kind(t){document.getElementById('pane').src=(t==0?'NumVariable.aspx?':'ModVariable.aspx?Type=1&')+'VarId=<%= m_nVariableId %>&SurveyId=<%= m_nSurveyId %>';}</script></head>
<body style="font:12px sans-serif" onload="kind(0)"><uc:Baseline id="VBaselineVariable" runat="server"/><%= AppHelper.GetCsrfInput() %>
<select onchange="kind(this.value)"><option value="0">Numeric</option><option value="1">Multiple</option></select>
<%= m_MyTranslation.GetMyString("lblLevel") %> <select id="LoopLevel"><%= m_strLevel %></select>
<button type="button" onclick="mnuRoot.popup(event.pageX,event.pageY)"><img src="../../../Styles/Images/Icon16x/User.png" alt=""/> <%= m_MyTranslation.GetMyString("lblSaveLevel") %></button>
<iframe id="pane" style="width:100%;height:380px;border:0"></iframe></body></html>
