<%@ Page Language="C#" Inherits="BrisaTec.SelFoldersIFrame" AutoEventWireup="false" %>
<script runat="server">
// An item of the folder shown with show=r (its results, made by csPortfolioController, in the result index) or show=d (its rows and columns, as text).
protected override void OnLoad(EventArgs e) {
  int id; if (Request["show"] != null && int.TryParse(Request["FolderContentId"], out id)) {
    if (Request["show"] == "r") { var r = new BrisaTec.csPortfolioController(int.Parse(Request["FolderId"])).GetResults(id); if (r != null) Response.Redirect("SelProfileResultIndex.aspx?iKey=" + r.InputKey); }
    var d = Analysis.UserData.PortfolioFactory.GetPortfolioItem(id).Definition as Analysis.XTab.IXTabDefinition; Response.Clear();
    if (d != null) Response.Write(m_MyTranslation["mnuRows"] + ": " + string.Join(", ", d.Rows.ConvertAll(q => q.Caption)) + "; " + m_MyTranslation["mnuCols"] + ": " + string.Join(", ", d.Columns.ConvertAll(q => q.Caption)));
    Response.End(); return; }
  base.OnLoad(e);
}
</script>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" method="post" action="SelFoldersIFrame.aspx"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="Action"><input type="hidden" name="FolderId" value="<%= m_nFolderId %>">
<input type="hidden" name="FolderContentId"><input type="hidden" name="FolderContentCaption"><input type="hidden" name="loadingOptions"><input type="hidden" name="exportOptions"><input name="FolderName"></form>
<div id="msg" style="color:#a00"><%= m_nErrorId != 0 ? HttpUtility.HtmlEncode(m_strErrorDescription) : "" %></div><div id="list"></div>
<script><%= m_strContextualMenu %>
// The items of the folder (<%= m_strParam %>, user <%= m_nUserId %>, reader <%= m_isUseBrisaTecReader %>, action <%= (int)m_nAction %>): rename, delete, reorder.
var f=document.forms[0],l=<%= m_strXmlFile == "" ? "null" : "new List('" + m_strXmlFile + "',document.getElementById('list'),{menu:window.mnuMain})" %>;
function go(a,extra){if(!l||!l.id())return;f.Action.value=a;f.FolderContentId.value=l.id();for(var k in extra)f[k].value=extra[k];f.submit();}
function renameContent(){var c=l&&l.id()&&prompt('',l.selected.node.getAttribute('caption'));if(c)go(3,{FolderContentCaption:c});}
function deleteContent(){go(2);}
function loadLoadingOptions(){var o=prompt('XTabSettings: 0/1','1');if(o)go(4,{loadingOptions:'XTabSettings:'+o});}
var folder=<%= m_nFolderId %>,here=location.href.split('?')[0];
function displayContent(){if(!l||!l.id())return;var x=new XMLHttpRequest();x.open('GET',here+'?show=d&FolderContentId='+l.id(),false);x.send();document.getElementById('msg').textContent=x.responseText;}
function displayResult(){if(l&&l.id())open(here+'?show=r&FolderId='+folder+'&FolderContentId='+l.id(),'_blank');}
// Exports to Excel the results of the items given (ExportResult.aspx), or the folder as TabsML.
function exportItems(ids){if(ids)location='ExportResult.aspx?pgIx=-1&portfolioId='+folder+'&pCIds='+ids;}
function doExportAll(){exportItems(l&&l.rows.map(function(r){return r.node.getAttribute('id');}).join(';'));}
function doExportSelection(){exportItems(l&&l.id());}
function doExporTabsML(){location='ExportResult.aspx?format=tabsML&portfolioId='+folder;}
// A link to the folder, or to the results of its selected item, to copy.
function createFolderLink(){prompt('<%= m_MyTranslation["mnuCreateFolderLink"] %>',here+'?FolderId='+folder);}
function createFolderContentLink(){if(l&&l.id())prompt('<%= m_MyTranslation["mnuCreateLinkFolderContent"] %>',here+'?show=r&FolderId='+folder+'&FolderContentId='+l.id());}
</script></body></html>
