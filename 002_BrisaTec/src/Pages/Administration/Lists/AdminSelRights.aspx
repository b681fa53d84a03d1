<%@ Page Language="C#" Inherits="BrisaTec.AdminSelRights" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["lblRights"] %></title>
<link rel="stylesheet" href="../../../Styles/css/MenuXp.css"><script src="../../../Scripts/Menu.js"></script></head>
<body style="margin:0;font:12px sans-serif"><div id="bar"></div>
<div id="list" style="float:left;width:30%;height:calc(100vh - 40px);overflow:auto;padding:4px"></div>
<iframe id="prop" style="border:0;width:68%;height:calc(100vh - 30px)"></iframe>
<form id="Form1" method="post" action="AdminSelRights.aspx" style="display:none"><%= AppHelper.GetCsrfInput() %><input name="action" value="1"><input name="rightId" id="rightId"></form>
<p style="color:red"><%= HttpUtility.HtmlEncode(m_strErrorDescription) %></p>
<script>
<%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));
var o={menu:mnuRoot,open:showRightProperties};
function showRightProperties(){if(o.sel)document.getElementById('prop').src='Properties/RightProperties.aspx?nRightId='+o.sel.getAttribute('id');}
function addNewRight(){document.getElementById('prop').src='Properties/RightProperties.aspx?nRightId=0';}
function refreshList(){location='AdminSelRights.aspx';}
function deleteRight(){if(o.sel&&confirm(o.sel.getAttribute('caption'))){document.getElementById('rightId').value=o.sel.getAttribute('id');document.getElementById('Form1').submit();}}
var reloadTree=refreshList;
document.getElementById('list').oncontextmenu=function(e){mnuRoot.popup(e.pageX,e.pageY);return false;};
XmlList(document.getElementById('list'),'<%= m_strXmlFileName %>',o);
</script></body></html>
