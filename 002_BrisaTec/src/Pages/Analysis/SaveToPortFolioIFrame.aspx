<%@ Page Language="C#" Inherits="BrisaTec.SaveToPortFolioIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../Styles/css/MenuXp.css" /><script src="../../Scripts/Menu.js"></script></head>
<body><form id="Form1" runat="server" action="SaveToPortFolioIFrame.aspx"><%= AppHelper.GetCsrfInput() %>
<p class="error"><%= m_nErrorId != 0 ? HttpUtility.HtmlEncode(m_strErrorDescription) : "" %></p>
<div id="list" style="min-height:120px;border:1px solid #ccc"></div>
<% if (m_nFolderId != 0) { %><input type="hidden" name="ApplyTo" value="<%= m_nApplyTo %>" /><input type="hidden" name="FolderId" value="<%= m_nFolderId %>" />
<input type="hidden" name="sry" value="<%= Request.Params["sry"] %>" /><input type="hidden" name="Action" value="1" /><input type="hidden" name="ItemId" value="0" /><input type="hidden" name="loadOpt" />
<%= m_MyTranslation["lblName"] %> <input name="ItemCaption" /> <button type="submit" onclick="this.form.loadOpt.value=frames.opt.loadOpt()"><%= m_MyTranslation["btnSave"] %></button>
<a href="SaveToPortFolioIFrame.aspx?ApplyTo=<%= m_nApplyTo %>&amp;sry=<%= Request.Params["sry"] %>">..</a><br />
<iframe name="opt" src="SavePortfolioLoadingOptions.aspx?pId=0" style="width:100%;height:80px;border:0"></iframe><% } %>
</form><script>
var o={};
<% if (m_nFolderId == 0) { %>
function folder(a,id,name){var x=new XMLHttpRequest(),f=document.forms[0];x.open('POST','SaveToPortFolioAsynch.aspx',false);x.setRequestHeader('Content-Type','application/x-www-form-urlencoded');
  x.send('Action='+a+'&SurveyId=<%= Request.Params["sry"] %>&ApplyTo=<%= m_nApplyTo %>&FolderId='+id+'&FolderCaption='+encodeURIComponent(name||'')+'&__AntiCsrfToken='+encodeURIComponent(f.__AntiCsrfToken.value));
  var r=new DOMParser().parseFromString(x.responseText,'text/html').getElementById('r');if(r&&r.dataset.err!='0')alert(r.textContent);else location.reload();}
function createNewFolder(){var n=prompt('<%= m_MyTranslation["lblName"] %>');if(n)folder(1,0,n);}
function renameFolder(){if(!o.sel)return;var n=prompt('<%= m_MyTranslation["lblName"] %>',o.sel.getAttribute('caption'));if(n)folder(1,o.sel.getAttribute('id'),n);}
function removeFolder(){if(o.sel&&confirm(o.sel.getAttribute('caption')))folder(2,o.sel.getAttribute('id'));}
o.open=function(n){location='SaveToPortFolioIFrame.aspx?ApplyTo=<%= m_nApplyTo %>&sry=<%= Request.Params["sry"] %>&FolderId='+n.getAttribute('id');};
<%= m_strContextualMenu %>
o.menu=mnuMain;document.getElementById('list').oncontextmenu=function(e){if(e.target.id=='list'){o.sel=null;mnuMain.popup(e.pageX,e.pageY);return false;}};
<% } %>
XmlList(document.getElementById('list'),'<%= m_strXmlFileName %>',o);
</script></body></html>
