<%@ Page Language="C#" Inherits="BrisaTec.RightProperties" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= HttpUtility.HtmlEncode(m_strRightName) %></title></head>
<body style="font:12px sans-serif">
<form id="Form1" runat="server" onsubmit="save()"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="RightId" value="<%= m_nRightId %>"><input type="hidden" name="RightDefinition" id="RightDefinition"><input type="hidden" name="lastTabSelected" value="<%= m_strLastTabId %>">
<p><label><%= m_MyTranslation["lblName"] %> <input name="txtName" value="<%= HttpUtility.HtmlAttributeEncode(m_strRightName) %>"></label></p>
<div id="definition"></div>
<p><label><span id="authCaption"></span> <input name="Authorization" value="<%= HttpUtility.HtmlAttributeEncode(m_strAuthorization) %>"></label></p>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"></form>
<p style="color:red"><%= HttpUtility.HtmlEncode(m_strErrorDescription) %></p>
<script>
// The definition XML as a tree of items: a box for Visible and a list for Level (0 to 4), written back on save.
var tr={<%= m_strTranslations %>}, doc=new DOMParser().parseFromString(<%= "\"" + HttpUtility.JavaScriptStringEncode(m_strDefinition) + "\"" %>,'text/xml'), hideAdmin=<%= m_hideAdminSection ? "true" : "false" %>;
function draw(node,el){[].forEach.call(node.children,function(n){
  if(n.nodeName!='Item'){if(hideAdmin&&n.nodeName=='Administration')return;var f=document.createElement('fieldset');f.innerHTML='<legend>'+n.nodeName+'</legend>';el.appendChild(f);draw(n,f);return;}
  var d=document.createElement('div'),k=document.createElement('input'),s=document.createElement('select'),name=n.getAttribute('Name');
  k.type='checkbox';k.checked=n.getAttribute('Visible')=='1';k.onchange=function(){n.setAttribute('Visible',k.checked?'1':'0');};
  for(var i=0;i<5;i++)s.add(new Option(i,i));s.value=n.getAttribute('Level')||'0';s.onchange=function(){n.setAttribute('Level',s.value);};
  d.appendChild(k);d.appendChild(document.createTextNode(' '+(tr[name.toLowerCase()]||name)+' '));d.appendChild(s);d.style.marginLeft='12px';el.appendChild(d);draw(n,d);});}
function checkAll(){[].forEach.call(document.querySelectorAll('#definition input'),function(k){k.checked=true;k.onchange();});}
function uncheckAll(){[].forEach.call(document.querySelectorAll('#definition input'),function(k){k.checked=false;k.onchange();});}
function save(){document.getElementById('RightDefinition').value=new XMLSerializer().serializeToString(doc);}
draw(doc.documentElement,document.getElementById('definition'));document.getElementById('authCaption').textContent=tr.authorization;
if(<%= (int)m_nActionId %>>0&&<%= m_nErrorId %>==0&&parent.reloadTree)parent.reloadTree();
</script></body></html>
