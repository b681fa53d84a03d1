<%@ Page Language="C#" Inherits="BrisaTec.Report" AutoEventWireup="false" %>
<html><head><script src="../../../../Scripts/Menu.js"></script><script>
<%= m_strContextualMenu %>
function $(id) { return document.getElementById(id); }
function types() { return [].slice.call(document.querySelectorAll("input[TypeId]")); }
function go(action) {
  $("arrTypeRetrieve").value = types().filter(function (c) { return !c.checked; }).map(function (c) { return c.getAttribute("TypeId"); }).join(";");
  $("Action").value = action; document.forms[0].submit();
}
function OpenTab(n) { $("tab" + n).style.display = ""; }
function OpenAllTab() { OpenTab(0); OpenTab(1); }
function CloseAllTab() { $("tab0").style.display = $("tab1").style.display = "none"; }
function ManageTabWithMenu() { var s = $(this == mnuTab1 ? "tab1" : "tab0").style; s.display = s.display ? "" : "none"; }
function CheckedAllType() { types().forEach(function (c) { c.checked = true; }); }
function UnCheckedAllType() { types().forEach(function (c) { c.checked = false; }); }
function SelectItem(n) { [].forEach.call(document.querySelectorAll("tr[EventId]"), function (r) { r.style.fontWeight = r.id == "Evt" + n ? "bold" : ""; }); }
function DragColumn(n) { }
function DropColumn(n) { }
</script></head><body>
<form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" id="Action" name="Action" /><input type="hidden" name="nPage" value="<%= m_nPage %>" />
<input type="hidden" id="arrTypeRetrieve" name="arrTypeRetrieve" /><input type="hidden" name="FieldsOrder" value="<%= m_strFieldsOrder %>" />
<div id="tab0" style="display:none"><select name="cmbSurvey"><%= m_strSurveyOption %></select><select name="cmbCompany"><%= m_strCompanyOption %></select>
<select name="cmbGroup"><%= m_strGroupOption %></select><select name="cmbUser"><%= m_strUserOption %></select><select name="cmbPlugIn"><%= m_strPlugInOption %></select><br />
<label><input type="checkbox" name="chkdtAfter" value="1" <%= m_strDateAfterChecked %> />After (dd/mm/yyyy)</label> <input name="dtAfter" value="<%= m_strDateAfter %>" />
<label><input type="checkbox" name="chkdtBefore" value="1" <%= m_strDateBeforeChecked %> />Before</label> <input name="dtBefore" value="<%= m_strDateBefore %>" /><br />
<% for (int i = 0; i <= 8; i++) { %><label><input type="checkbox" name="chkVisibleFields<%= i %>" value="1" <%= m_arrVisibleFieldsChecked[i] %> /><%= m_MyTranslation["HGReport" + i] %></label> <% } %>
<table><%= m_strTypeOption %></table><input type="button" value="OK" onclick="go(1)" /></div>
<div id="tab1"><%= m_nFiltredCount %> / <%= m_nGlobalCount %> &nbsp; <%= m_nPage + 1 %> / <%= m_nMaxPage + 1 %>
<input type="button" value="&lt;" onclick="go(2)" /><input type="button" value="&gt;" onclick="go(3)" /><input type="button" value="Excel" onclick="go(4)" />
<% if (m_strExportFileName != "") { %><a href="<%= SyvonixCommon.AppContext.GetPathAsUrl(SyvonixCommon.AppContext.GetTempDirectory() + m_strExportFileName.Replace(".xls", ".zip")) %>"><%= m_strExportFileName %></a><% } %>
<table><tr><%= m_strHeaderReport %></tr><%= m_strReport %></table></div>
</form><script>MyContextMenu.write(document.body.insertBefore(document.createElement("div"), document.body.firstChild));
<%= m_strIsTab0Open %></script>
</body></html>
