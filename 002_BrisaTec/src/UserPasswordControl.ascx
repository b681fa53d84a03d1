<%@ Control Language="C#" Inherits="BrisaTec.UserPasswordControl" AutoEventWireup="false" %>
<fieldset id="pwdCtrl"><legend><%= m_MyTranslation["lblPassword"] %></legend><%= AppHelper.GetCsrfInput() %>
<p style="display:<%= m_isActualPassRequired ? "block" : "none" %>"><label><%= m_MyTranslation["lblActualPassword"] %> <input type="password" name="actual" id="pwdActual" autocomplete="current-password"></label></p>
<p><label><%= m_MyTranslation["lblNewPassword"] %> <input type="password" name="new" id="pwdNew" autocomplete="new-password" oninput="pwdQuality()"></label> <span id="pwdQuality"></span></p>
<p><label><%= m_MyTranslation["lblConfirmPassword"] %> <input type="password" id="pwdConfirm" autocomplete="new-password"></label>
<input type="button" value="<%= m_MyTranslation["cmdChangePassword"] %>" onclick="pwdSave()"> <span id="pwdResult"></span></p>
<small><%= string.Format(m_MyTranslation["MsgBadPasswordQuality"], m_strMinStrength) %></small></fieldset>
<script>
// Asks UserPassword.aspx for the quality of the new password (action 1) and saves it (action 2).
function pwdPost(action,done){var f=new FormData(),x=new XMLHttpRequest();
  [].forEach.call(document.querySelectorAll('#pwdCtrl input[name]'),function(i){f.append(i.name,i.value);});f.append('action',action);
  x.open('POST','<%= m_strPathToRoot %>Pages/Account/UserPassword.aspx<%= m_isActualPassRequired ? "" : "?nUserId=" + m_MyUser.Id + "&FTL=" + HttpUtility.UrlEncode(Request.QueryString["FTL"]) %>');
  x.onload=function(){done(x.responseText);};x.send(f);}
function pwdTag(text,tag){var m=new RegExp('<'+tag+'>([^<]*)</'+tag+'>').exec(text);return m?m[1]:'';}
var pwdLevels=['','<%= m_MyTranslation["lblWeak"] %>','<%= m_MyTranslation["lblMediocre"] %>','<%= m_MyTranslation["lblGood"] %>','<%= m_MyTranslation["lblGreat"] %>'];
function pwdQuality(){pwdPost(1,function(t){document.getElementById('pwdQuality').textContent=pwdLevels[pwdTag(t,'<%= QUALITY_TAG %>')]||'';});}
function pwdSave(){var r=document.getElementById('pwdResult');
  if(document.getElementById('pwdNew').value!=document.getElementById('pwdConfirm').value){r.textContent='<%= m_MyTranslation["MsgPasswordsDiffer"] %>';return;}
  pwdPost(2,function(t){r.textContent=/<<%= SAVE_RESULT_TAG %>\/>/.test(t)?'<%= m_MyTranslation["MsgPasswordChanged"] %>':pwdTag(t,'<%= SAVE_RESULT_TAG %>');});}
</script>
