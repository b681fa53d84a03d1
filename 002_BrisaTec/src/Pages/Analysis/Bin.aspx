<%@ Page Language="C#" Inherits="BrisaTec.Bin" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuBin"] %></title><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="font:12px sans-serif"><form id="Form1" method="post"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="Action"><input type="hidden" name="ItemType"><input type="hidden" name="ItemId"></form>
<div id="msg" style="color:#a00"><%= m_nErrorId != 0 ? HttpUtility.HtmlEncode(m_strErrorDescription) : "" %></div><div id="list"></div>
<script><%= m_strContextualMenu %>
// The deleted items (id "Id-Type"); right click: restore, remove, empty the bin.
var el=document.getElementById('list');itemRows(el,items('<%= m_strFileName %>'),function(i){return i.getAttribute('c')+' ('+i.getAttribute('t')+', '+i.getAttribute('dt')+')';},restoreItem);
el.oncontextmenu=function(e){mnuRoot.popup(e.pageX,e.pageY);return false;};
function act(a){var f=document.forms[0],i=el.sel;if(a<3&&!i)return;f.Action.value=a;if(i){var p=i.getAttribute('id').split('-');f.ItemId.value=p[0];f.ItemType.value=p[1];}f.submit();}
function removeItem(){act(1);}function restoreItem(){act(2);}function removeAllItems(){act(3);}function refreshList(){location=location.pathname;}
</script></body></html>
