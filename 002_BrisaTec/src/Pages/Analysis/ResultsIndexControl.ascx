<%@ Control Language="C#" Inherits="BrisaTec.ResultsIndexControl" AutoEventWireup="false" %>
<div id="results" data-in="<%= m_strInputKey %>" data-out="<%= m_strOutputKey %>" data-count="<%= m_nPageCount %>">
<asp:Repeater id="rptResultIndex" runat="server"><ItemTemplate><div><a href="#" onclick="return showPage(<%# ((System.Collections.Hashtable)Container.DataItem)["index"] %>)"><img src="<%= m_strRelPath %>Styles/Images/Icon16x/<%# ((System.Collections.Hashtable)Container.DataItem)["icon"] %>"> <%# HttpUtility.HtmlEncode((string)((System.Collections.Hashtable)Container.DataItem)["name"]) %></a></div></ItemTemplate></asp:Repeater></div>
<iframe id="page" style="border:0;width:100%;height:70vh"></iframe>
<script>
// Each page's outputs are made on demand (SelProfileResultIndex.aspx?asynch, <r e="0|1" i/>), then shown from <temp>/<output key>/<index>.html.
function showPage(i){var x=new XMLHttpRequest();x.open('GET','SelProfileResultIndex.aspx?asynch=1&iKey=<%= HttpUtility.UrlEncode(m_strInputKey) %>&pgIx='+i);
  x.onload=function(){if(/e="0"/.test(x.responseText))document.getElementById('page').src='../..<%= m_strTempUrl %><%= m_strOutputKey %>/'+i+'.html';};x.send();return false;}
</script>
