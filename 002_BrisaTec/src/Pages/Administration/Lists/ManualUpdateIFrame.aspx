<%@ Page Language="C#" Inherits="BrisaTec.ManualUpdateIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_strActionTitle %></title></head>
<body style="font:12px sans-serif"><h4><%= m_strActionTitle %></h4>
<form id="Form1" runat="server" enctype="multipart/form-data" onsubmit="components()"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="Action" id="Action" value="<%= (int)m_nAction == 0 ? 1 : (int)m_nAction == 2 ? 3 : 1 %>">
<input type="hidden" id="arrComponent" value="<%= m_strSelComponent %>"><input type="hidden" name="nFileIndex" value="<%= m_nIndex %>">
<div style="display:<%= m_arrVisible[0] %>">
<% string[] labels = {"chkBrisaTecWebSite","chkDatabases","chkControls","chkUpdaterControl"}; for (int i = 0; i < 4; i++) { %>
<p><label><input type="checkbox" class="component" value="<%= i %>"> <%= m_MyTranslation[labels[i]] %></label></p><% } %></div>
<div style="display:<%= m_arrVisible[1] %>"><p><%= m_strCurrentComponentName %> <input type="file" id="MyHttpFile" runat="server" accept=".zip"></p></div>
<div style="display:<%= m_arrVisible[2] %>">
<p><label><input type="checkbox" name="isUpdateDb" value="1"> isUpdateDb</label> <label><input type="checkbox" name="isUpdateAVM" value="1"> isUpdateAVM</label>
<label><input type="checkbox" name="isRegistry" value="1"> isRegistry</label> <label><input type="checkbox" name="isRestartWebSite" value="1"> isRestartWebSite</label></p></div>
<% if ((int)m_nAction != 3) { %><input type="submit" value="OK"><% } else { %><a href="LiveUpdateState.aspx?isManualUpdate=1">LiveUpdateState</a><% } %>
</form>
<p style="color:red"><%= m_strErrorDescription %></p>
<script>
// The components go in the address: the multipart reader of this host cuts form values at ";".
function components(){var c=document.querySelectorAll('.component:checked'),a=document.getElementById('arrComponent');
  if(document.getElementById('Action').value=='1'&&c.length)a.value=[].map.call(c,function(k){return k.value+';';}).join('');
  document.forms[0].action='ManualUpdateIFrame.aspx?arrComponent='+encodeURIComponent(a.value);}</script>
</body></html>
