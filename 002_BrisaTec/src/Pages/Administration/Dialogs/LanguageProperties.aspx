<%@ Page Language="C#" Inherits="BrisaTec.LanguageProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><title><%= m_strFormTitle %></title>
<script>
function save() {
  var f = document.forms[0];
  opener.post(1, { LgId: f.LgId.value, LgName: f.LgName.value, DecSymbol: f.DecSymbol.value, ThousandSep: f.ThousandSep.value,
    IsRightToLeft: String(f.IsRightToLeft.checked), IsDisabled: String(f.IsDisabled.checked) });
  window.close();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<av:Baseline id="MyBaseline" runat="server" />
<% if ((int)m_nActionId >= 2) { %>
<iframe src="<%= (int)m_nActionId == 2 ? "ImportTranslation.aspx" : "ExportTranslation.aspx" %>?nLanguageId=<%= MyLanguage.Id %>" style="width:100%;height:300px;border:0"></iframe>
<% } else { %>
<table>
<tr><td><%= m_MyTranslation["lblLanguage"] %></td><td><% if ((int)m_nActionId == 0) { %><select name="LgId"><%= m_strLCID %></select><% } else { %><input type="hidden" name="LgId" value="<%= MyLanguage.Id %>" /><%= MyLanguage.Id %><% } %></td></tr>
<tr><td><%= m_MyTranslation["lblName"] %></td><td><input name="LgName" value="<%= HttpUtility.HtmlEncode(MyLanguage.Name) %>" /></td></tr>
<tr><td><%= m_MyTranslation["lblDecimalSymbol"] %></td><td><input name="DecSymbol" size="2" value="<%= HttpUtility.HtmlEncode(MyLanguage.DecimalSymbol) %>" /></td></tr>
<tr><td><%= m_MyTranslation["lblThousandSeparator"] %></td><td><input name="ThousandSep" size="2" value="<%= HttpUtility.HtmlEncode(MyLanguage.ThousandSeparator) %>" /></td></tr>
<tr><td colspan="2"><label><input type="checkbox" name="IsRightToLeft"<%= m_strIsRightToLeft %> /><%= m_MyTranslation["lblRightToLeft"] %></label></td></tr>
<tr><td colspan="2"><label><input type="checkbox" name="IsDisabled"<%= m_strIsDisabled %> /><%= m_MyTranslation["lblDisabled"] %></label></td></tr>
</table>
<input type="button" value="<%= m_MyTranslation["cmdOk"] %>" onclick="save()" /> <input type="button" value="<%= m_MyTranslation["cmdCancel"] %>" onclick="window.close()" />
<% } %>
</form>
</body></html>
