<%@ Page Language="C#" Inherits="BrisaTec.UserAccountMain" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuAccount"] %></title></head>
<body style="margin:0;font:12px sans-serif"><bt:Baseline id="VBaselineUserAccount" runat="server" />
<iframe src="UserAccount.aspx" style="border:0;width:100%;height:calc(100vh - 50px)"></iframe></body></html>
