<%@ Page Language="C#" Inherits="BrisaTec.ImportWeighting" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmWeightingImportation"] %></title></head>
<body style="margin:0"><uc:Baseline id="MyBaseline" runat="server"/>
<iframe src="ImportWeightingIFrame.aspx?SurveyId=<%= m_nSurveyId %>" style="border:0;width:100%;height:320px"></iframe>
</body></html>
