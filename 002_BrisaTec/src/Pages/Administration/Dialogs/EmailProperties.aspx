<%@ Page Language="C#" Inherits="BrisaTec.EmailProperties" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><title><%= HttpUtility.HtmlEncode(m_MyTemplate.Name) %></title>
<% if (m_nActionId == 1 && m_nErrorId == 0) { %><script>if (opener) opener.location.href = opener.location.pathname;</script><% } %>
</head>
<body>
<form method="post" action="EmailProperties.aspx">
<%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="Action" value="1" /><input type="hidden" name="EmailId" value="<%= m_MyTemplate.Id %>" />
<table>
<tr><td><%= m_MyTranslation["lblName"] %></td><td><input name="txtName" value="<%= HttpUtility.HtmlEncode(m_MyTemplate.Name) %>" /></td></tr>
<tr><td><%= m_MyTranslation["lblDescription"] %></td><td><textarea name="txtDescription" rows="2" cols="50"><%= HttpUtility.HtmlEncode(m_MyTemplate.Description) %></textarea></td></tr>
<tr><td><%= m_MyTranslation["lblLanguage"] %></td><td><select name="LanguageId" onchange="location.href = 'EmailProperties.aspx?EmailId=<%= m_MyTemplate.Id %>&LanguageId=' + this.value"><%= m_strLanguageOption %></select></td></tr>
<tr><td><%= m_MyTranslation["lblSubject"] %></td><td><input name="txtSubject" size="50" value="<%= HttpUtility.HtmlEncode(m_MyText.Subject) %>" /></td></tr>
<tr><td><%= m_MyTranslation["lblBody"] %></td><td><textarea name="txtBody" rows="10" cols="50"><%= HttpUtility.HtmlEncode(m_MyText.Body) %></textarea></td></tr>
</table>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>" />
<% if (m_nErrorId != 0) { %><div class="error"><%= m_MyTranslation["MsgCannotSave"] %></div><% } %>
</form>
</body></html>
