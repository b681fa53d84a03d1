<%@ Control Language="C#" Inherits="BrisaTec.FlatTab" AutoEventWireup="false" %>
<span class="flatTab<%= isFirst ? " selected" : "" %>" style="<%= IsVisible ? "" : "display:none" %>"><%= tabTitle %></span>
