<%@ Page Language="C#" Inherits="BrisaTec.OpenExplorerIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="sPath" value="<%= HttpUtility.HtmlAttributeEncode(m_strPath) %>"><input type="hidden" name="FileType" value="<%= (int)m_nFileType %>">
<input type="hidden" name="OldItemName"><input type="hidden" name="NewItemName"><input type="hidden" name="isBack">
<button type="button" onclick="back()">..</button> <b><%= HttpUtility.HtmlEncode(m_strSelDirName) %></b>
<button type="button" onclick="item('',prompt('')||'')">+</button> <button type="button" onclick="sel()&&item(sel(),prompt('',sel())||'')">ab</button> <button type="button" onclick="sel()&&confirm(sel())&&item(sel(),'')">x</button>
</form><div id="msg" style="color:#a00"><%= m_nErrorId != 0 ? "Error " + HttpUtility.HtmlEncode(m_strErrorDescription) : "" %></div><div id="list"></div>
<script>
// Folders (type 0) open on double click; a file (type 1) is the choice. Images show as thumbnails with showAsThumbnail.
var f=document.forms[0],l=new List('<%= m_strXmlFileName %>',document.getElementById('list'),{open:function(n){var c=n.getAttribute('caption');
  if(n.getAttribute('type')=='0'){f.sPath.value+=c+'\\';f.submit();}else parent.chosen&&parent.chosen(f.sPath.value+c);},extra:function(n){return n.getAttribute('type')=='0'?'\\':'';}});
function sel(){var r=l.selected;return r?r.node.getAttribute('caption'):'';}
function item(o,n){if(!o&&!n)return;f.OldItemName.value=o;f.NewItemName.value=n;f.submit();}
function back(){f.isBack.value='true';f.submit();}
function showAsList(){[].forEach.call(document.querySelectorAll('img'),function(i){i.remove();});}
function showAsThumbnail(){l.rows.forEach(function(r){if(r.node.getAttribute('type')=='1'&&<%= (int)m_nFileType %>==99)r.insertAdjacentHTML('afterbegin','<img height="48" src="<%= m_strUrl %>'+r.node.getAttribute('caption')+'"> ');});}
</script></body></html>
