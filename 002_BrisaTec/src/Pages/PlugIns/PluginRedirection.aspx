<%@ Page Language="C#" Inherits="BrisaTec.PlugInRedirection" AutoEventWireup="false" %>
<html><head><title><%= Server.HtmlEncode(m_strPopupTitle) %></title></head><body style="margin:0"><iframe src="<%= m_strRedirection %>" style="width:100%;height:100%;border:0"></iframe></body></html>
