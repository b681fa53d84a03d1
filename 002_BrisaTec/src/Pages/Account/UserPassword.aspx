<%@ Page Language="C#" Inherits="BrisaTec.UserPassword" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Password" Src="~/UserPasswordControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["lblPassword"] %></title></head>
<body style="font:12px sans-serif"><form id="form1" runat="server"><bt:Password id="PasswordCtrl" runat="server" /></form></body></html>
