<%@ Page Language="C#" Inherits="BrisaTec.PlugInPropertiesAccessMode" AutoEventWireup="false" %>
<html><head><script>
function ids(name) { return [].slice.call(document.querySelectorAll("input[data-list=" + name + "]:checked")).map(function (c) { return c.value; }).join(";"); }
function save() { document.getElementById("GroupIds").value = ids("g"); document.getElementById("SurveyIds").value = ids("s"); }
</script></head><body><form id="Form1" runat="server" onsubmit="save()"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="PlugInId" value="<%= m_nPlugInId %>" /><input type="hidden" id="GroupIds" name="GroupIds" /><input type="hidden" id="SurveyIds" name="SurveyIds" />
<select name="cmbAccessType"><% for (int i = 1; i <= 4; i++) { %><option value="<%= i %>" <%= (int)m_MyPlugIn.AccessType == i ? "selected" : "" %>><%= (BrisaTec.csPlugIn.eAccessType)i %></option><% } %></select><br />
<asp:Repeater id="rptGroups" runat="server"><ItemTemplate><label><input type="checkbox" data-list="g" value="<%# Eval("[Id]") %>" <%# Eval("[Checked]") %> /><%# Server.HtmlEncode(Eval("[Caption]") + "") %></label><br /></ItemTemplate></asp:Repeater><hr />
<asp:Repeater id="rptSurveys" runat="server"><ItemTemplate><label><input type="checkbox" data-list="s" value="<%# Eval("[Id]") %>" <%# Eval("[Checked]") %> /><%# Server.HtmlEncode(Eval("[Caption]") + "") %></label><br /></ItemTemplate></asp:Repeater>
<input type="submit" value="OK" /></form></body></html>
