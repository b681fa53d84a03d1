<%@ Page Language="C#" Inherits="BrisaTec.ImportUsers" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation.GetValue("frmUsersListImportation") %></title></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" runat="server"><bt:Baseline id="MyBaseline" runat="server" /></form>
<iframe src="ImportUser.aspx" style="border:0;width:100%;height:calc(100vh - 50px)"></iframe></body></html>
