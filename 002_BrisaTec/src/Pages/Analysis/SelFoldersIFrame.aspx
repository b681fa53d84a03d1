<%@ Page Language="C#" Inherits="BrisaTec.SelFoldersIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" method="post"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="Action"><input type="hidden" name="FolderId" value="<%= m_nFolderId %>">
<input type="hidden" name="FolderContentId"><input type="hidden" name="FolderContentCaption"><input type="hidden" name="loadingOptions"><input type="hidden" name="exportOptions"><input name="FolderName"></form>
<div id="msg" style="color:#a00"><%= m_nErrorId != 0 ? HttpUtility.HtmlEncode(m_strErrorDescription) : "" %></div><div id="list"></div>
<script><%= m_strContextualMenu %>
// The items of the folder (<%= m_strParam %>, user <%= m_nUserId %>, reader <%= m_isUseBrisaTecReader %>, action <%= (int)m_nAction %>): rename, delete, reorder.
var f=document.forms[0],l=<%= m_strXmlFile == "" ? "null" : "new List('" + m_strXmlFile + "',document.getElementById('list'),{menu:window.mnuMain})" %>;
function go(a,extra){if(!l||!l.id())return;f.Action.value=a;f.FolderContentId.value=l.id();for(var k in extra)f[k].value=extra[k];f.submit();}
function renameContent(){var c=prompt('',l.selected.node.getAttribute('c'));if(c)go(3,{FolderContentCaption:c});}
function deleteContent(){go(2);}
function loadLoadingOptions(){var o=prompt('XTabSettings: 0/1','1');if(o)go(4,{loadingOptions:'XTabSettings:'+o});}
var displayContent,displayResult,doExportAll,doExportSelection,doExporTabsML,createFolderLink,createFolderContentLink;
</script></body></html>
