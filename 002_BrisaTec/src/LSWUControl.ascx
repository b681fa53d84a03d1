<%@ Control Language="C#" Inherits="BrisaTec.LSWUControl" AutoEventWireup="false" %>
<table style="width:100%;font:12px sans-serif">
<asp:Repeater id="rptLSWUItem" runat="server"><ItemTemplate><tr style="<%# Eval("Display") %>">
<td class="WinFormCaption" style="white-space:nowrap"><%# Eval("Name") %></td><td style="width:70%;position:relative"><%# ((BrisaTec.LSWUControl.LSWUItem)Container.DataItem).ToHTML() %></td>
<td><%# m_AddInheritsCheckBox ? "<label><input type=\"checkbox\" id=\"inh_" + Eval("Id") + "\"" + ((BrisaTec.LSWUControl.LSWUItem)Container.DataItem).GetInheritsHTMLValue() + ">inherits</label>" : "" %>
<script>LSWUCtrl.add('<%# Eval("Id") %>',<%# Eval("IsCheckBoxList").ToString().ToLower() %>,'<%# Eval("XmlListPath") %>','<%# BrisaTec.csFormatting.JavaScriptEncode(Eval("Value") + "") %>');</script></td>
</tr></ItemTemplate></asp:Repeater></table>
