<%@ Page Language="C#" Inherits="BrisaTec.OpenResponses" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmOpenResponses"] %></title></head>
<body style="font:12px sans-serif"><uc:Baseline id="VBaselineProperties" runat="server"/><p><%= m_strQuestionCaption %></p>
<% if (m_strErrorMessage != "") { %><p style="color:#a00"><%= HttpUtility.HtmlEncode(m_strErrorMessage) %></p><% } else { %>
<p><a href="<%= m_strExcelPath %>"><%= m_MyTranslation["mnuExport"] %></a></p><iframe src="<%= m_strOuputPath %>" style="border:0;width:100%;height:75vh"></iframe><% } %>
</body></html>
