<%@ Page Language="C#" Inherits="BrisaTec.SaveOpen" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_strFormTitle %></title><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="font:12px sans-serif"><h3><%= m_strFormTitle %></h3><div id="list" style="height:150px;overflow:auto;border:1px solid #ccc"></div>
<form id="save" method="post" action="CommonDialogAsynch.aspx" target="result"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="ActionId" value="<%= (int)m_nType %>"><input type="hidden" name="Value1" value="0"><input type="hidden" name="Value4" value="1">
<input type="hidden" name="SurveyId" value="<%= SyvonixCommon.AppContext.GetSurvey() == null ? 0 : SyvonixCommon.AppContext.GetSurvey().Id %>">
<input name="Value2" size="40"> <%= m_strTypeLabel %> <select name="Value3"><option value="1"><%= m_MyTranslation["mnuRows"] %></option><option value="2"><%= m_MyTranslation["mnuCols"] %></option><option value="3"><%= m_MyTranslation["mnuEdges"] %></option></select><br>
<% if (m_nProfileSaveLevel >= 1) { %><button type="button" onclick="save(1)" title="<%= m_strTTCmdApplyToUser %>"><%= m_strCmdApplyToUser %></button><% } %>
<% if (m_nProfileSaveLevel >= 2) { %><button type="button" onclick="save(2)" title="<%= m_strTTCmdApplyToGroup %>"><%= m_strCmdApplyToGroup %></button><% } %>
<% if (m_nProfileSaveLevel >= 3) { %><button type="button" onclick="save(3)" title="<%= m_strTTCmdApplyToCompany %>"><%= m_strCmdApplyToCompany %></button><% } %>
<button type="button" style="display:<%= m_strIsApplyToAll %>" onclick="save(4)" title="<%= m_strTTCmdApplyToAll %>"><%= m_strCmdApplyToAll %></button>
</form><div id="msg" style="color:#a00"></div><iframe name="result" style="display:none"></iframe>
<script>
var f=document.getElementById('save'),l=items('<%= m_strFileName %>');
itemRows(document.getElementById('list'),l,function(i){return i.getAttribute('c');},function(i){f.Value2.value=i.getAttribute('c');});
document.getElementById('list').onclick=function(){var i=this.sel;if(i)f.Value2.value=i.getAttribute('c');};
// An existing profile of that name is replaced once the user agrees.
function save(a){var o=l.filter(function(i){return i.getAttribute('c')==f.Value2.value.trim();})[0];
  if(o&&!confirm('<%= HttpUtility.JavaScriptStringEncode(m_strMsgReplace) %>'))return;f.Value1.value=o?o.getAttribute('id'):0;f.Value4.value=a;f.submit();}
function saved(e,m){document.getElementById('msg').textContent=e<0?m:'OK';if(e>=0)location.reload();}
</script></body></html>
