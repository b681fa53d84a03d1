<%@ Page Language="C#" Inherits="BrisaTec.LanguageExportation" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><title><%= m_MyTranslation["mnuExportTranslation"] %></title>
<script>
function ids(name) { var s = "", c = document.getElementsByName(name); for (var i = 0; i < c.length; i++) if (c[i].checked) s += c[i].value + ";"; return s; }
function collect() { var f = document.forms[0]; f.GroupIds.value = ids("grp"); f.PlugInIds.value = ids("plg"); }
</script>
</head>
<body>
<form id="Form1" runat="server" onsubmit="collect()">
<%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="GroupIds" /><input type="hidden" name="PlugInIds" />
<asp:Repeater id="rptGroups" runat="server"><ItemTemplate><div><label><input type="checkbox" name="grp" value="<%# DataBinder.Eval(Container.DataItem, "TranslationGroupId") %>" checked /><%# HttpUtility.HtmlEncode(DataBinder.Eval(Container.DataItem, "TranslationCaption") + "") %></label></div></ItemTemplate></asp:Repeater>
<asp:Repeater id="rptPlugIns" runat="server"><ItemTemplate><div><label><input type="checkbox" name="plg" value="<%# DataBinder.Eval(Container.DataItem, "PlugInId") %>" /><%# HttpUtility.HtmlEncode(DataBinder.Eval(Container.DataItem, "Name") + "") %></label></div></ItemTemplate></asp:Repeater>
<input type="submit" value="<%= m_MyTranslation["mnuExportTranslation"] %>" />
<% if (m_nErrorId != 0) { %><div class="error"><%= m_strErrorDescription %></div><% } else if (m_strTranslationFilePath != "") { %><a id="lnkFile" href="<%= m_strTranslationFilePath %>" download="Translation.xls"><%= m_MyTranslation["mnuExportTranslation"] %></a><script>document.getElementById("lnkFile").click();</script><% } %>
</form>
</body></html>
