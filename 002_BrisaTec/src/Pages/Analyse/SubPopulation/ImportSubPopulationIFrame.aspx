<%@ Page Language="C#" Inherits="BrisaTec.ImportSubPopulationIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"></head><body style="font:12px sans-serif"><form id="Form1" runat="server"></form>
<div id="r" action="<%= m_nActionId %>" error="<%= m_nErrorId %>"><%= m_strErrorDescription %></div></body></html>
