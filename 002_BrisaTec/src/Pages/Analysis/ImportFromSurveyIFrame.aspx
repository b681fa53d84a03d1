<%@ Page Language="C#" Inherits="BrisaTec.ImportFromSurveyIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script>var results=[<%= m_strResults %>];</script></head>
<body style="font:12px sans-serif"><form id="form1" method="post" action="ImportFromSurveyIFrame.aspx"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="action" value="1"><input type="hidden" name="surveyid" value="<%= m_nSourceSurveyId %>"><input type="hidden" name="datatype" value="<%= (int)m_nDataType %>">
<table><%= m_strDataList %></table><input type="submit" value="<%= m_MyTranslation["mnuImport"] %>" <%= m_nSourceSurveyId > 0 ? "" : "disabled" %>></form>
<div id="res"></div>
<script>if(results.length)document.getElementById('res').textContent=results.map(function(r){return r.name;}).join(', ');</script>
<%= m_strReportLink != "" ? "<a href=\"" + m_strReportLink + "\" target=\"_blank\">Report</a>" : "" %>
</body></html>
