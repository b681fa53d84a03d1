<%@ Page Language="C#" Inherits="BrisaTec.PlugInPropertiesParameters" AutoEventWireup="false" %>
<html><body><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %><input type="hidden" name="PlugInId" value="<%= m_nPlugInId %>" />
<asp:Repeater id="rptUserParams" runat="server"><ItemTemplate><label><input type="checkbox" name="chk<%# Eval("[Id]") %>" <%# Eval("[Checked]") %> /><%# Server.HtmlEncode(Eval("[Caption]") + "") %></label><br /></ItemTemplate></asp:Repeater><hr />
<asp:Repeater id="rptSurveyParams" runat="server"><ItemTemplate><label><input type="checkbox" name="chk<%# Eval("[Id]") %>" <%# Eval("[Checked]") %> /><%# Server.HtmlEncode(Eval("[Caption]") + "") %></label><br /></ItemTemplate></asp:Repeater><hr />
<asp:Repeater id="rptOtherParams" runat="server"><ItemTemplate><label><input type="checkbox" name="chk<%# Eval("[Id]") %>" <%# Eval("[Checked]") %> /><%# Server.HtmlEncode(Eval("[Caption]") + "") %></label><br /></ItemTemplate></asp:Repeater>
<input type="submit" value="OK" /></form></body></html>
