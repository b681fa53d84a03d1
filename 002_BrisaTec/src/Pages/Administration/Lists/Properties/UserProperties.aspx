<%@ Page Language="C#" Inherits="BrisaTec.UserProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Account" Src="~/UserAccountControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= HttpUtility.HtmlEncode(m_MyUser.Name) %></title>
<link rel="stylesheet" href="../../../../Styles/css/MenuXp.css"><script src="../../../../Scripts/Menu.js"></script></head>
<body style="font:12px sans-serif"><div id="bar"></div>
<form id="Form1" runat="server">
<input type="hidden" name="ActionId" id="ActionId" value="1"><input type="hidden" name="nUserId" value="<%= m_MyUser.Id %>"><input type="hidden" name="nGroupId" value="<%= m_MyUser.GroupId %>">
<fieldset id="tab0"><legend><%= m_MyTranslation["tabGeneral"] %></legend>
<bt:Account id="MyUserInfo" runat="server" />
<p><label>SAM <input name="txtSAMAccountName" value="<%= HttpUtility.HtmlAttributeEncode(m_strSAMAccountName) %>"></label></p>
<p><label><%= m_MyTranslation["lblRight"] %> <select name="cmbRight" id="cmbRight" onchange="rightChanged()"<%= m_strRightDisable %>><%= m_strRightOption %></select></label></p>
<p id="surveyDir"><label><%= m_MyTranslation["lblSurveyDirectory"] %> <input name="txtSurveyDir" value="<%= HttpUtility.HtmlAttributeEncode(m_MyUser.SurveyDirectory) %>"></label></p>
<p><label><%= m_MyTranslation["lblSubPopulation"] %> <select name="cmbDefaultSubPopMode"><%= m_strSubPopModeOption %></select></label>
<label><select name="cmbProfileDefViewMode"><%= m_strProfileDefViewModeOptions %></select></label></p>
<p><label><input type="checkbox" name="chkIsVirtual" value="1" <%= m_strIsVirtualUser %>> <%= m_MyTranslation["lblVirtualUser"] %></label>
<label><input type="checkbox" name="chkIsDisable" value="1"<%= m_strIsDisable %>> <%= m_MyTranslation["lblDisabled"] %></label></p>
<p><label>Token <input readonly value="<%= m_strAuthenticityToken %>" size="34"></label> <label><input type="checkbox" name="regentoken" value="1"> <%= m_MyTranslation["lblNewToken"] %></label></p>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>" onclick="act(1)"> <input type="submit" value="<%= m_MyTranslation["mnuSendEmail"] %>" onclick="act(3)"<%= m_MyUser.Id == 0 ? " disabled" : "" %>>
</fieldset>
<fieldset id="tab1"><legend><%= m_MyTranslation["tabSurveysOfUser"] %></legend>
<p><select name="defaultSurvey"><%= m_strDefaultSurveyOptions %></select> <input type="hidden" name="uiPreferences" value="<%= HttpUtility.HtmlAttributeEncode(m_strUiPreferences) %>">
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>" onclick="act(6)"></p>
<iframe style="border:0;width:100%" src="<%= m_MyUser.Id == 0 ? "about:blank" : "IFrameSurveySettings.aspx?t=1&iId=" + m_MyUser.Id %>"></iframe></fieldset>
<fieldset id="tab2"><legend>Manageable users</legend><input type="hidden" name="administrateAll">
<div id="admin"></div><input type="hidden" name="administrateComp"><input type="hidden" name="administrateGroup"><input type="hidden" name="administrateUser">
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>" onclick="act(4)"></fieldset>
<fieldset id="tab3"><legend>Contacts</legend><input type="hidden" name="contactAll">
<div id="contact"></div><input type="hidden" name="contactComp"><input type="hidden" name="contactGroup"><input type="hidden" name="contactUser">
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>" onclick="act(5)"></fieldset>
</form>
<p style="color:<%= m_nErrorId == 0 ? "green" : "red" %>"><%= HttpUtility.HtmlEncode(m_strErrorDescription) %></p>
<script>
<%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));
function act(a){var f=document.forms[0];document.getElementById('ActionId').value=a;
  ['Comp','Group','User'].forEach(function(t,i){f['administrate'+t].value=kept('admin','cgu'[i]);f['contact'+t].value=kept('contact','c'+'cgu'[i]);});
  f.administrateAll.value=checkedIds(document.getElementById('admin'),'a')?'1':'';f.contactAll.value=checkedIds(document.getElementById('contact'),'ca')?'1':'';}
function rightChanged(){var o=document.getElementById('cmbRight').selectedOptions[0];document.getElementById('surveyDir').style.display=o&&o.getAttribute('showSurveyDir')=='1'?'block':'none';
  ['tab2','tab3'].forEach(function(t){document.getElementById(t).style.display=o&&o.getAttribute('showEntity')=='1'?'block':'none';});}
// The checked ids of a selection tree, and the saved ones under a node never expanded (not drawn, so not changed).
function kept(el,prefix){el=document.getElementById(el);var drawn=[].map.call(el.querySelectorAll('input[type=checkbox]'),function(k){return k.value;});
  return (el.saved||[]).filter(function(v){return v.indexOf(prefix)==0&&drawn.indexOf(v)<0;}).map(function(v){return v.substr(prefix.length);}).concat(checkedIds(el,prefix)||[]).join(';');}
// The selection lists: the company tree with the saved entities checked.
function selection(el,folder,file){var x=new XMLHttpRequest();x.open('GET',file);x.onload=function(){
  var ids=document.getElementById(el).saved=[].map.call(x.responseXML.getElementsByTagName('node'),function(n){return n.getAttribute('id');});
  XmlList(document.getElementById(el),folder+'root.xml',{checked:ids,child:function(n){var t=n.getAttribute('type'),i=n.getAttribute('id').replace(/^[a-z]+/,'');return t=='0'?folder+'Company_'+i+'.xml':t=='1'?folder+'Group_'+i+'.xml':null;}});};x.send();}
selection('admin','<%= m_strFolderName %>','<%= m_strSelectionFileName %>');
selection('contact','<%= m_strContactFolderName %>','<%= m_strSelectionContactFileName %>');
function tabs(show){for(var i=0;i<4;i++)document.getElementById('tab'+i).hidden=!show;}
function OpenAllTab(){tabs(true);}
function CloseAllTab(){tabs(false);}
function ManageTabWithMenu(){document.getElementById('tab'+[mnuTab0,mnuTab1,mnuTab2,mnuTab3].indexOf(this)).hidden=!this.checked;}
rightChanged();
if(<%= (int)m_nActionId %>>0&&<%= m_nErrorId %>==0&&parent.reloadTree)parent.reloadTree();
</script>
</body></html>
