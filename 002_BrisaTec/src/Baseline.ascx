<%@ Control Language="C#" Inherits="BrisaTec.VBaseline" AutoEventWireup="false" %>
<table class="baseline"><tr><td><img src="<%= m_strIconSrc %>" <%= m_strIsIconVisible %> alt="" /></td><td><b><%= m_strTitle %></b><br /><%= m_strDescription %></td></tr></table>
