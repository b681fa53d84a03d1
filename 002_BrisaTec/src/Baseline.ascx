<%@ Control Language="C#" Inherits="BrisaTec.VBaseline" AutoEventWireup="false" %>
<div class="baseline"><img src="<%= m_strIconSrc %>" alt="" <%= m_strIsIconVisible %> /><b><%= m_strTitle %></b><div><%= m_strDescription %></div></div>
