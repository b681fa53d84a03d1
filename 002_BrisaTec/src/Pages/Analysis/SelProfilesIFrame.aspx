<%@ Page Language="C#" Inherits="BrisaTec.SelProfilesIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="frmProfileIFrame" method="post" action="SelProfilesIFrame.aspx"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="ActionId" value="2"><input type="hidden" name="ProfileId" value="<%= Request["ProfileId"] ?? "0" %>"><input type="hidden" name="ProfileDefinition">
<input type="hidden" name="ApplyTo"><input type="hidden" name="NextProfileToLoad" value="<%= m_nNextProfileToLoad %>">
<input name="ProfileName" value="<%= HttpUtility.HtmlAttributeEncode(Request["ProfileName"]) %>"> <button onclick="saveAs('')"><%= m_MyTranslation["frmSave"] %></button></form>
<div id="tree"></div>
<script><%= m_strContextualMenu %>
// The profile's questions (the cached tree TvwMyProfile); saving posts the cached tree with the name and level.
function saveAs(l){var f=document.forms[0];f.ApplyTo.value=l;f.submit();}
var err=<%= m_nErrorId %>;if(parent.profileDone)parent.profileDone(<%= (int)m_nAction %>,err,'<%= HttpUtility.JavaScriptStringEncode(m_strErrorDescription) %>',<%= m_nNextProfileToLoad %>,<%= Request["ProfileId"] ?? "0" %>);
qTree(document.getElementById('tree'),'<%= m_strFilePath %>','TvwMyProfile');
</script></body></html>
