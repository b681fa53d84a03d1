<%@ Page Language="C#" Inherits="BrisaTec.SendEmail" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><title><%= m_MyTranslation["frmDoEmailing"] %></title></head>
<body>
<av:Baseline id="MyBaseline" runat="server" />
<iframe src="SendEmailIFrame.aspx?type=<%= m_nItemType %>&amp;id=<%= m_nItemId %>" style="width:100%;height:420px;border:0"></iframe>
</body></html>
