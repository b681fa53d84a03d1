<%@ Page Language="C#" Inherits="BrisaTec.TasksList" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<html><body><uc:Baseline id="VBaselineTasksList" runat="server" />
<iframe src="TasksListIFrame.aspx?SurveyId=<%= m_nSurveyId %>" style="width:100%;height:80%;border:0"></iframe>
</body></html>
