<%@ Page Language="C#" Inherits="BrisaTec.UserAccount" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Account" Src="~/UserAccountControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuAccount"] %></title></head>
<body style="font:12px sans-serif">
<form id="Form1" method="post" action="UserAccount.aspx"><input type="hidden" name="ActionId" value="1">
<bt:Account id="MyUserInfo" runat="server" />
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"></form>
<script>var error='<%= m_strErrorDescription %>';if(error)alert(error);</script>
</body></html>
