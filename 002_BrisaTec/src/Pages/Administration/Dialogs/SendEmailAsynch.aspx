<%@ Page Language="C#" Inherits="BrisaTec.SendEmailAsynch" AutoEventWireup="false" %>
<r id="<%= m_nErrorId %>"><%= HttpUtility.HtmlEncode(m_strErrorDescription) %></r>
