<%@ Page Language="C#" Inherits="BrisaTec.SurveyProperties" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= HttpUtility.HtmlEncode(m_MySurvey.Name) %></title>
<script src="../../../../Scripts/Menu.js"></script><script src="../../../../Scripts/List.js"></script>
<style>body{font:12px sans-serif;margin:0}fieldset{margin:6px}.tab{cursor:pointer;background:#eee;padding:3px;margin:6px 6px 0}label{display:inline-block;min-width:160px}iframe{width:100%;height:220px;border:0}</style>
<script>
var langs,tabs=[6,0,1,2,3,5];
function show(n,on){document.getElementById('tab'+n).style.display=on?'block':'none';var m=window['mnuTab'+n];if(m)m.checked=on;}
function OpenAllTab(){tabs.forEach(function(n){show(n,true);});}
function CloseAllTab(){tabs.forEach(function(n){show(n,false);});}
function ManageTabWithMenu(){var me=this;tabs.forEach(function(n){if(window['mnuTab'+n]===me)show(n,me.checked);});}
function toggle(n){var d=document.getElementById('tab'+n);show(n,d.style.display=='none');}
function setLangByDefault(){var r=langs.selected;if(!r)return;document.getElementById('defaultLanguageId').value=r.node.getAttribute('id');langs.rows.forEach(function(x){x.lastChild.textContent=x==r?' (<%= m_MyTranslation["optDefault"] %>)':'';});}
function save(){document.getElementById('removedLanguages').value=langs.rows.filter(function(r){return !r.firstChild.checked;}).map(function(r){return r.node.getAttribute('id')+';';}).join('');document.getElementById('Form1').submit();}
</script>
<script><%= m_strContextualMenu %></script>
</head><body>
<form id="Form1" method="post" action="SurveyProperties.aspx"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="SurveyId" value="<%= m_MySurvey.Id %>"><input type="hidden" name="Action" value="1">
<input type="hidden" name="defaultLanguageId" id="defaultLanguageId" value="<%= m_nDefaultLanguageId %>"><input type="hidden" name="removedLanguages" id="removedLanguages" value="">
<div class="tab" onclick="toggle(6)" oncontextmenu="mnuTab.popup(event.pageX,event.pageY);return false">Status</div>
<div id="tab6"><fieldset><%= m_strGeneralSurveyState %></fieldset></div>
<div class="tab" onclick="toggle(0)" oncontextmenu="mnuTab.popup(event.pageX,event.pageY);return false"><%= m_MyTranslation["tabGeneral"] %></div>
<div id="tab0"><fieldset>
<label><%= m_MyTranslation["lblName"] %></label><b><%= HttpUtility.HtmlEncode(m_MySurvey.Name) %></b><br>
<label><%= m_MyTranslation["lblDescription"] %></label><input name="txtDescription" size="50" value="<%= HttpUtility.HtmlAttributeEncode(m_MySurvey.Description) %>"><br>
<label><%= m_MyTranslation["lblCaptionInTree"] %></label><select name="cmbCaptionInTree"><%= m_strCaptionInTree %></select><br>
<label><%= m_MyTranslation["lblCaptionInProfile"] %></label><select name="cmbCaptionInProfile"><%= m_strCaptionInProfile %></select><br>
<label><input type="checkbox" name="isShowDK" value="1"<%= m_strIsShowDK %>>DK</label><label><input type="checkbox" name="selectDKByDefault" value="1"<%= m_strSelectDKByDefault %>>DK <%= m_MyTranslation["optDefault"] %></label><br>
<label><input type="checkbox" name="isShowNA" value="1"<%= m_strIsShowNA %>>NA</label><label><input type="checkbox" name="selectNAByDefault" value="1"<%= m_strSelectNAByDefault %>>NA <%= m_MyTranslation["optDefault"] %></label><br>
<label><input type="checkbox" name="showCompletedOnly" value="1"<%= m_strShowCompletedOnly %>><%= m_MyTranslation["lblShowCompletedOnly"] %></label>
<label><input type="checkbox" name="useInvertData" value="1"<%= m_strUseInvertData %>><%= m_MyTranslation["lblUseInvertData"] %></label><br>
<div style="<%= m_strIsServersSelection %>"><label><%= m_MyTranslation["lblServer"] %></label><select name="cmbServer"><%= m_strServersList %></select></div>
<div style="<%= m_strIsCCAServer %>"><label>CCA</label><select name="cmbCCAServer"><%= m_strCCAServersList %></select> <input name="txtCCASurveyId" value="<%= m_nCCASurveyId %>" size="6"></div>
<label><%= m_MyTranslation["lblDataStorage"] %></label><select name="cmbDataStorage"><%= m_strDataStorage %></select><br>
<label><%= m_MyTranslation["lblLanguage"] %></label><div id="langs" style="display:inline-block;vertical-align:top;min-width:200px"></div>
<br><input type="button" value="<%= m_MyTranslation["cmdSave"] %>" onclick="save()">
</fieldset></div>
<div class="tab" onclick="toggle(1)"><%= m_MyTranslation["tabSurveyTasks"] %></div><div id="tab1"></div>
<div class="tab" onclick="toggle(2)" style="<%= m_strIsCategories %>"><%= m_MyTranslation["tabCategoriesOfSurvey"] %></div>
<div id="tab2" style="display:none"><iframe src="IFrameSurveyCategories.aspx?SurveyId=<%= m_MySurvey.Id %>"></iframe></div>
<div class="tab" onclick="toggle(3)"><%= m_MyTranslation["tabPackagesOfSurvey"] %></div>
<div id="tab3" style="display:none"><iframe src="IFrameSurveyPackages.aspx?SurveyId=<%= m_MySurvey.Id %>"></iframe></div>
<div class="tab" onclick="toggle(5)"><%= m_MyTranslation["tabWeightingsOfSurvey"] %></div>
<div id="tab5" style="display:none"><iframe src="IFrameSurveyWeightings.aspx?SurveyId=<%= m_MySurvey.Id %>"></iframe></div>
</form>
<script>
langs=new List('<%= m_strXmlLgs %>',document.getElementById('langs'),{check:true,menu:mnuLang,extra:function(n){return '';}});
langs.rows.forEach(function(r){r.firstChild.checked=r.node.getAttribute('isC')=='1';r.appendChild(document.createElement('i')).textContent=r.node.getAttribute('isD')?' '+r.node.getAttribute('isD'):'';});
if(<%= m_nErrorId %>!=0)alert('<%= BrisaTec.csFormatting.JavaScriptEncode(m_strErrorDescription) %>');
</script>
</body></html>
