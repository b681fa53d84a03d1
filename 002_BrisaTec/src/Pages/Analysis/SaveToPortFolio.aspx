<%@ Page Language="C#" Inherits="BrisaTec.SaveToPortFolio" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["lblPortfolio"] %></title></head>
<body onload="level()"><form id="Form1" runat="server">
<%= m_MyTranslation["lblApplyTo"] %> <select id="ApplyTo" onchange="level()"><% for (int i = 1; i <= Math.Max(1, m_nRightToSave); i++) { %><option value="<%= i %>"><%= m_MyTranslation[new[] {"", "mnuSaveLevelUser", "mnuSaveLevelGroup", "mnuSaveLevelCompany", "mnuSaveLevelAll"}[i]] %></option><% } %></select>
<select id="portfolios" size="4" style="min-width:12em"></select>
<iframe id="folders" style="width:100%;height:360px;border:0"></iframe>
</form><script>
var options=['',<%= string.Join(",", Array.ConvertAll(m_arrOptions, o => "'" + HttpUtility.JavaScriptStringEncode(o ?? "") + "'")) %>];
function level(){var l=document.getElementById('ApplyTo').value;document.getElementById('portfolios').innerHTML=options[+l+1];
  document.getElementById('folders').src='SaveToPortFolioIFrame.aspx?ApplyTo='+l+'&sry=<%= m_nSurveyId %>';}
</script></body></html>
