<%@ Page Language="C#" Inherits="BrisaTec.ReAssignData" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<%@ Register TagPrefix="uc" TagName="UserSelection" Src="~/UserSelection.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmReAssignData"] %></title>
<script src="../../../Scripts/Menu.js"></script>
<script>function reassign(){var x=new XMLHttpRequest(),n=usrSel.sel;if(!n||n.getAttribute('type')!='2')return;var tgt=n.getAttribute('id').replace(/^[a-z]+/,'');
 x.open('GET','ReAssignData.aspx?t=<%= m_nFiltredType %>&i=<%= m_nFiltredId %>&asynch=1&tgt='+encodeURIComponent(tgt));
 x.onload=function(){var r=x.responseXML&&x.responseXML.documentElement;alert(r&&r.getAttribute('c')=='0'?'OK':(r?r.textContent:x.responseText));};x.send();}</script></head>
<body style="margin:0;font:12px sans-serif"><uc:Baseline id="MyBaseline" runat="server"/>
<form id="form1" onsubmit="reassign();return false"><p><%= HttpUtility.HtmlEncode(m_strMessage) %></p>
<uc:UserSelection id="UsrSelection" runat="server"/>
<input type="submit" value="OK"></form>
</body></html>
