<%@ Page Language="C#" Inherits="BrisaTec.PlugInPropertiesGeneral" AutoEventWireup="false" %>
<html><head><script>
if (<%= m_nErrorId %> != 0) alert("<%= m_strErrorDescription %>"); else parent.plugInSaved(<%= m_nPlugInId %>);
</script></head><body><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="PlugInId" value="<%= m_nPlugInId %>" /><input type="hidden" name="AccessType" value="<%= (int)m_MyPlugIn.AccessType %>" />
<table>
<tr><td>Name</td><td><input name="txtName" value="<%= Server.HtmlEncode(m_MyPlugIn.Name) %>" /></td></tr>
<tr><td>Description</td><td><input name="txtDescription" value="<%= Server.HtmlEncode(m_MyPlugIn.Description) %>" /></td></tr>
<tr><td>Url</td><td><input name="txtUrl" value="<%= Server.HtmlEncode(m_MyPlugIn.Url) %>" /></td></tr>
<tr><td>Icon</td><td><input name="txtIconSrc" value="<%= Server.HtmlEncode(m_MyPlugIn.IconSrc) %>" /></td></tr>
<tr><td>Menu</td><td><select name="cmbDisplayOnMenu"><%= m_strMenuItem %></select></td></tr>
<tr><td></td><td><label><input type="checkbox" name="chkIsInToolBar" <%= m_MyPlugIn.isInToolBar ? "checked" : "" %> />Tool bar</label>
<label><input type="checkbox" name="chkIsAlwaysReload" <%= m_MyPlugIn.AlwaysReload ? "checked" : "" %> />Always reload</label>
<label><input type="checkbox" name="chkIsLoadOnBackground" <%= m_MyPlugIn.LoadOnBackground ? "checked" : "" %> />Load on background</label>
<label><input type="checkbox" name="chkIsDisabled" <%= m_MyPlugIn.isDisabled ? "checked" : "" %> />Disabled</label></td></tr>
<tr><td>View</td><td><select name="cmbViewMode"><% for (int i = 1; i <= 3; i++) { %><option value="<%= i %>" <%= (int)m_MyPlugIn.ViewMode == i ? "selected" : "" %>><%= (BrisaTec.csPlugIn.eViewMode)i %></option><% } %></select>
<select name="cmbPopupType"><% for (int i = 0; i <= 2; i++) { %><option value="<%= i %>" <%= (int)m_MyPlugIn.PopupType == i ? "selected" : "" %>><%= (BrisaTec.csPlugIn.ePopupType)i %></option><% } %></select></td></tr>
<tr><td>Width, height, left, top</td><td><input name="txtWidth" size="4" value="<%= m_MyPlugIn.Width %>" /><input name="txtHeight" size="4" value="<%= m_MyPlugIn.Height %>" /><input name="txtLeft" size="4" value="<%= m_MyPlugIn.Left %>" /><input name="txtTop" size="4" value="<%= m_MyPlugIn.Top %>" /></td></tr>
<tr><td>Popup properties</td><td><input name="txtPopupProperties" value="<%= Server.HtmlEncode(m_MyPlugIn.PopupProperties) %>" /></td></tr>
</table><input type="submit" value="OK" /></form></body></html>
