<%@ Page Language="C#" Inherits="BrisaTec.SelProfiles" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuProfiles"] %></title><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="ViewMode" value="<%= m_strViewMode %>"><input type="hidden" name="ProfileId" value="<%= m_nLastProfileId %>"></form>
<div id="list" style="height:30vh;overflow:auto;border-bottom:1px solid #ccc"></div>
<button onclick="act(1)"><%= m_MyTranslation["mnuOpen"] %></button> <button onclick="act(3)"><%= m_MyTranslation["mnuRemove"] %></button>
<iframe name="profile" id="profile" style="border:0;width:100%;height:60vh"></iframe>
<script><%= m_strContextualMenu %>
// The profiles of the levels in ViewMode; double click opens one in the frame below.
var el=document.getElementById('list'),modes=('<%= m_strViewMode %>').split(',');
function list(){itemRows(el,items('<%= m_strFileName %>').filter(function(i){return modes.indexOf(i.getAttribute('al'))>=0;}),function(i){return i.getAttribute('c');},function(){act(1);});}
function act(a){if(el.sel)document.getElementById('profile').src='SelProfilesIFrame.aspx?ActionId='+a+'&ProfileId='+el.sel.getAttribute('id')+'&ProfileName='+encodeURIComponent(el.sel.getAttribute('c'));}
el.oncontextmenu=function(e){if(window.mnuApplyTo)mnuApplyTo.popup(e.pageX,e.pageY);return false;};
function applyTo(l){var p=document.getElementById('profile').contentWindow;if(p.saveAs)p.saveAs(l);}
function applyToUser(){applyTo(1);}function applyToGroup(){applyTo(2);}function applyToCompany(){applyTo(3);}
// After a save or a delete the list is posted back, with the profile to show next (a new profile's id, else the one saved).
function profileDone(a,e,m,next,id){var f=document.forms[0];if(e<0)alert(m);else if(a>1){f.ProfileId.value=next>0?next:a==3?-1:id;f.submit();}}
list();<% if (m_nLastProfileId > 0) { %>document.getElementById('profile').src='SelProfilesIFrame.aspx?ActionId=1&ProfileId=<%= m_nLastProfileId %>';<% } %>
</script></body></html>
