<%@ Page Language="C#" Inherits="BrisaTec.TasksManagement" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="FlatTab" Src="~/FlatTab.ascx" %>
<html><head><script src="../../../../Scripts/Menu.js"></script><script><%= m_strContextualMenu %></script></head><body>
<uc:FlatTab id="FlatTabTasks" runat="server" />
<iframe src="TasksManagementIFrame.aspx" style="width:100%;height:90%;border:0"></iframe>
</body></html>
