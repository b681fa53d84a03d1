<%@ Page Language="C#" Inherits="BrisaTec.SelVariables" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuVariables"] %></title></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" runat="server"></form><iframe src="SelSurveys.aspx?LevelId=<%= m_nLevelId %>" style="border:0;width:100%;height:95vh"></iframe></body></html>
