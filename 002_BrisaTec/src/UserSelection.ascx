<%@ Control Language="C#" Inherits="BrisaTec.UserSelection" AutoEventWireup="false" %>
<div id="usrSel" style="height:300px;overflow:auto;font:12px sans-serif"></div>
<script>var usrSel={child:function(n){var t=n.getAttribute('type'),i=n.getAttribute('id').replace(/^[a-z]+/,'');return t=='0'?'<%= m_strXmlPath %>Company_'+i+'.xml':t=='1'?'<%= m_strXmlPath %>Group_'+i+'.xml':null;}};
XmlList(document.getElementById('usrSel'),'<%= m_strXmlPath %>root.xml',usrSel);</script>
