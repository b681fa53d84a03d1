<%@ Page Language="C#" Inherits="BrisaTec.OpenExplorer" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_strWindowTitle %></title><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script></head>
<body style="font:12px sans-serif"><select id="type" onchange="load()"><%= m_strFileType %></select>
<iframe id="child" name="child" style="border:1px solid #ccc;width:100%;height:70vh"></iframe>
<script>var grpView='grpView';<%= m_strContextualMenu %>
// The folder browser is the frame; its choice goes to the opener's fileChosen(path).
var p_wndChild=window.frames.child;document.getElementById('type').value='<%= (int)m_nTypeOfFile %>';
function load(){document.getElementById('child').src='OpenExplorerIFrame.aspx?TypeOfFile='+document.getElementById('type').value+'&lastPath='+encodeURIComponent('<%= m_strLastPath %>');}
function chosen(path){var o=window.opener||parent;if(o!=window&&o.fileChosen)o.fileChosen(path);}
load();document.body.oncontextmenu=function(e){mnuRoot.popup(e.pageX,e.pageY);return false;};
</script></body></html>
