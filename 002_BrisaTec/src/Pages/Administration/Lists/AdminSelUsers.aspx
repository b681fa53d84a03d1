<%@ Page Language="C#" Inherits="BrisaTec.AdminSelUsers" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["lblUsers"] %></title>
<link rel="stylesheet" href="../../../Styles/css/MenuXp.css"><script src="../../../Scripts/Menu.js"></script></head>
<body style="margin:0;font:12px sans-serif"><div id="bar"></div>
<div id="tree" style="float:left;width:30%;height:calc(100vh - 40px);overflow:auto;padding:4px"></div>
<iframe name="p_wndProp" id="prop" style="border:0;width:68%;height:calc(100vh - 30px)"></iframe>
<form id="Form1" method="post" style="display:none"><%= AppHelper.GetCsrfInput() %><input name="Password" id="Password"><input name="focusOnIds" id="focusOnIds"></form>
<script>
<%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));
var folder='<%= m_strFolderName %>', isLicenceAvailable=<%= m_StrIsLicenceAvailable %>, o={menu:mnuRoot};
var error='<%= m_strErrorMessage %>'; if(error)alert(error);
o.child=function(n){var t=n.getAttribute('type');return t=='0'?folder+'Company_'+id(n)+'.xml':t=='1'?folder+'Group_'+id(n)+'.xml':null;};
o.open=displayPropertiesWithMenu;
o.drop=function(n,target){var a=n.getAttribute('type')=='2'&&target.getAttribute('type')=='1'?1:n.getAttribute('type')=='1'&&target.getAttribute('type')=='0'?2:0;
  if(!a)return;var x=new XMLHttpRequest();x.open('GET','AdminSelUsersAsynch.aspx?Action='+a+'&ElementId='+id(n)+'&DestId='+id(target));x.onload=reloadTree;x.send();};
function id(n){return n.getAttribute('id').replace(/^[a-z]+/,'');}
function type(){return o.sel?o.sel.getAttribute('type'):'';}
function show(url){document.getElementById('prop').src=url;}
function reloadTree(){var t=document.getElementById('tree');t.innerHTML='';o.sel=null;XmlList(t,folder+'root.xml',o);}
function displayPropertiesWithMenu(){var t=type();if(t)show('Properties/'+['Company','Group','User'][t]+'Properties.aspx?'+['Company','Group','User'][t]+'Id='+id(o.sel));}
function addCompany(){if(isLicenceAvailable)show('Properties/CompanyProperties.aspx?CompanyId=0');}
function addGroup(){var t=type();if(t=='0')show('Properties/GroupProperties.aspx?CompanyId='+id(o.sel));}
function addUser(){var t=type();if(t=='1')show('Properties/UserProperties.aspx?GroupId='+id(o.sel));}
function sendEmail(){if(type()=='2')show('Properties/UserProperties.aspx?UserId='+id(o.sel)+'&nUserId='+id(o.sel)+'&ActionId=3');}
function connectAsUser(){if(type()!='2')return;var p=prompt('Password');if(!p)return;
  document.getElementById('Password').value=p;document.getElementById('focusOnIds').value=id(o.sel.p.p)+';'+id(o.sel.p)+';'+id(o.sel);document.getElementById('Form1').submit();}
function exportList(){if('<%= m_strExportFileName %>')location='<%= m_strExportFileName %>';}
function importList(){show('ImportUsers.aspx');}
function reloadPage(){location='AdminSelUsers.aspx';}
// Deletes by a POST into the properties frame, with the anti-forgery field of the page's form.
function deleteItem(){var t=type(),f=document.createElement('form');if(t&&confirm(o.sel.getAttribute('caption'))){f.method='post';f.target='p_wndProp';
  f.action='Properties/'+['Company','Group','User'][t]+'Properties.aspx?isDelete=1&'+['Company','Group','User'][t]+'Id='+id(o.sel);
  f.appendChild(document.querySelector('input[name=__AntiCsrfToken]').cloneNode());document.body.appendChild(f).submit();}}
document.getElementById('tree').oncontextmenu=function(e){mnuRoot.popup(e.pageX,e.pageY);return false;};
reloadTree();
</script></body></html>
