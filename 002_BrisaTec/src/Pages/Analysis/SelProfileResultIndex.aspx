<%@ Page Language="C#" Inherits="BrisaTec.SelProfileResultIndex" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="ResultsIndex" Src="ResultsIndexControl.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuResults"] %></title></head>
<body style="font:12px sans-serif"><form id="form1" runat="server"><uc:ResultsIndex id="ResultsIndexCtrl" runat="server" RelativePath="../../"/></form>
<div style="<%= m_strShowExportOptions %>"><a href="#" onclick="return false"><%= m_MyTranslation["mnuExport"] %></a></div>
<div style="<%= m_strShowSaveInPortfolio %>"><a href="#" onclick="return false"><%= m_MyTranslation["mnuSaveToPortfolio"] %></a></div></body></html>
