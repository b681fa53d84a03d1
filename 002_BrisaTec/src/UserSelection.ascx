<%@ Control Language="C#" Inherits="BrisaTec.UserSelection" AutoEventWireup="false" %>
<div id="usrSelection" style="height:200px;overflow:auto;border:1px solid #bbb"></div>
<script>
// The tree of companies, groups and users; usrSelection.o.sel is the chosen node (type 0 company, 1 group, 2 user).
(function(){var folder='<%= m_strXmlPath %>',el=document.getElementById('usrSelection');
el.o={child:function(n){var t=n.getAttribute('type'),i=n.getAttribute('id').replace(/^[a-z]+/,'');return t=='0'?folder+'Company_'+i+'.xml':t=='1'?folder+'Group_'+i+'.xml':null;}};
XmlList(el,folder+'root.xml',el.o);})();
</script>
