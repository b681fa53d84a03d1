<%@ Page Language="C#" Inherits="BrisaTec.SavePortfolioLoadingOptions" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"></head><body><form id="Form1" runat="server"><input type="hidden" id="pId" value="<%= m_nPortfolioItemId %>" />
<asp:Repeater id="rptLoadingOptions" runat="server"><ItemTemplate><div><%# ((BrisaTec.SavePortfolioLoadingOptions.DataItem)Container.DataItem).Caption %>
<select data-key="<%# ((BrisaTec.SavePortfolioLoadingOptions.DataItem)Container.DataItem).Key %>"><%# ((BrisaTec.SavePortfolioLoadingOptions.DataItem)Container.DataItem).ValueToHTML() %></select></div></ItemTemplate></asp:Repeater>
</form><script>
function loadOpt(){return [].map.call(document.querySelectorAll('select[data-key]'),function(s){return s.dataset.key+':'+s.value;}).join(';');}
</script></body></html>
