<%@ Page Language="C#" Inherits="BrisaTec.AccountActivation" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Account" Src="~/UserAccountControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>BrisaTec</title></head>
<body style="font:12px sans-serif">
<form id="form1" runat="server" onsubmit="document.getElementById('p').value=document.getElementById('pwdNew').value">
<bt:Account id="UserInfo" runat="server" /><input type="hidden" name="p" id="p">
<% if (m_isDisableEULA) { %><input type="hidden" name="chkAgreement" value="1"><% } else { %>
<div style="border:1px solid #bbb;padding:6px;max-height:200px;overflow:auto"><%= m_strLicenceAgreement %></div>
<label><input type="checkbox" name="chkAgreement" value="1" required> <%= m_MyTranslation["lblAcceptAgreement"] %></label><% } %>
<p><input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"></p>
<p style="color:red"><%= HttpUtility.HtmlEncode(m_strErrorMessage) %></p></form>
</body></html>
