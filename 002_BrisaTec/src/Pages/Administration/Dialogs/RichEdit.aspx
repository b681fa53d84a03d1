<%@ Page Language="C#" Inherits="BrisaTec.RichEdit" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Menu.js"></script></head>
<body><form id="Form1"><%= AppHelper.GetCsrfInput() %>
<button type="button" onclick="var r=this.getBoundingClientRect();mnuCmdKeyWord.popup(r.left+scrollX,r.bottom+scrollY)"><%= m_MyTranslation["mnuEmlKeyWords"] %></button>
<div id="body" contenteditable="true" style="border:1px solid #999;min-height:300px" oncontextmenu="mnuRoot.popup(event.pageX,event.pageY);return false"></div>
</form><script>
var urlOfImages='<%= m_strUrlOfImage %>',body=document.getElementById('body');
function cmd(c,v){body.focus();document.execCommand(c,false,v);}
function Undo(){cmd('undo');}function Cut(){cmd('cut');}function Copy(){cmd('copy');}function Delete(){cmd('delete');}function SelectAll(){cmd('selectAll');}
function Paste(){if(navigator.clipboard)navigator.clipboard.readText().then(function(t){cmd('insertText',t);});}
function InsertKeyWord(t){cmd('insertText',t);}
<%= m_strFunctions %>
<%= m_strContextualMenu %>
</script></body></html>
