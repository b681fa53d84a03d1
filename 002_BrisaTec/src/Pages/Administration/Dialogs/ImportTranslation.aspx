<%@ Page Language="C#" Inherits="BrisaTec.LanguageImportation" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><title><%= m_MyTranslation["mnuImportTranslation"] %></title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<%= AppHelper.GetCsrfInput() %>
<input type="file" id="MyTranslatedFile" runat="server" />
<input type="submit" value="<%= m_MyTranslation["mnuImportTranslation"] %>" />
<% if (m_nActionId == 1) { %><div class="<%= m_nErrorId == 0 ? "message" : "error" %>"><%= m_strErrorDescription %></div><% } %>
</form>
</body></html>
