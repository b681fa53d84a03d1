<%@ Page Language="C#" Inherits="BrisaTec.SelProfileResultIndex" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="ResultsIndex" Src="ResultsIndexControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuResults"] %></title></head>
<body style="font:12px sans-serif"><form id="form1" runat="server"><uc:ResultsIndex id="ResultsIndexCtrl" runat="server" RelativePath="../../"/></form>
<div style="<%= m_strShowExportOptions %>"><a href="ExportResult.aspx?pgIx=-1&iKey=<%= HttpUtility.UrlEncode(Request["iKey"]) %>"><%= m_MyTranslation["mnuExport"] %></a></div>
<div style="<%= m_strShowSaveInPortfolio %>"><a href="#" onclick="window.open('SaveToPortFolio.aspx?sry=<%= SyvonixCommon.AppContext.GetSurvey() == null ? 0 : SyvonixCommon.AppContext.GetSurvey().Id %>','_blank','width=520,height=420');return false"><%= m_MyTranslation["mnuSaveToPortfolio"] %></a></div></body></html>
