<%@ Control Language="C#" Inherits="BrisaTec.VBaseline" AutoEventWireup="false" %>
<div style="background:#eee;border-bottom:1px solid #bbb;padding:6px;font:12px sans-serif"><img src="<%= m_strIconSrc %>" <%= m_strIsIconVisible %> style="float:left;margin-right:8px">
<b><%= m_strTitle %></b><div><%= m_strDescription %></div></div>
