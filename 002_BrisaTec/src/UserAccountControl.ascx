<%@ Control Language="C#" Inherits="BrisaTec.UserAccountControl" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Password" Src="~/UserPasswordControl.ascx" %>
<p><label><%= m_MyTranslation["lblName"] %> <input name="txtName" value="<%= HttpUtility.HtmlAttributeEncode(m_MyUser.Name) %>"></label></p>
<p><label><%= m_MyTranslation["lblEmail"] %> <input name="txtEmail" value="<%= HttpUtility.HtmlAttributeEncode(m_MyUser.Email) %>"></label></p>
<p><label><%= m_MyTranslation["lblLogin"] %> <input name="txtLogin" value="<%= HttpUtility.HtmlAttributeEncode(m_MyUser.Login) %>"></label></p>
<p><label><%= m_MyTranslation["lblLanguage"] %> <select name="cmbLanguage"><%= m_strLanguageOption %></select></label></p>
<div style="display:<%= m_MyUser.Id == 0 ? "none" : "block" %>"><bt:Password id="PasswordCtrl" runat="server" /></div>
