<%@ Control Language="C#" Inherits="BrisaTec.VBaseline" AutoEventWireup="false" %>
<div style="display:flex;align-items:center;gap:8px;border-bottom:1px solid #bbb;padding:4px"><img src="<%= m_strIconSrc %>" alt="" width="32" height="32" <%= m_strIsIconVisible %>><div><b><%= m_strTitle %></b><br><small><%= m_strDescription %></small></div></div>
