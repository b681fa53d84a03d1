<%@ Page Language="C#" Inherits="BrisaTec.Authentificate" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>BrisaTec</title>
<script>window.onload=function(){<%= m_strLoad %>};</script></head>
<body dir="<%= m_strLanguageRightToLeft == "true" ? "rtl" : "ltr" %>">
<form id="Authentificate" runat="server" action="Authentificate.aspx">
<input type="hidden" name="action" value="0">
<p style="color:red"><%= m_strErrorMessage %></p>
<table>
<tr><td><%= m_MyTranslation["lblLogin"] %></td><td><input name="Login" value="<%= m_strLogin %>"<%= m_strIsEnable %>></td></tr>
<tr><td><%= m_MyTranslation["lblPassword"] %></td><td><input type="password" name="Password"></td></tr>
<tr><td></td><td><label><input type="checkbox" name="isRemember" value="1"<%= m_strIsRemember %>> <%= m_MyTranslation["lblRememberMe"] %></label></td></tr>
<tr><td></td><td><label><input type="checkbox" name="force" value="1"> <%= m_MyTranslation["lblForceConnection"] %></label></td></tr>
<tr><td><%= m_MyTranslation["lblLanguage"] %></td><td><select name="nLang" onchange="location='Authentificate.aspx?action=1&nLang='+this.value"><%= m_strLanguageList %></select></td></tr>
<tr><td></td><td><input type="submit" value="<%= m_MyTranslation["cmdConnect"] %>"></td></tr>
</table>
<p><a href="<%= m_strUrlOfCompany %>"><%= m_strCop %></a></p>
</form></body></html>
