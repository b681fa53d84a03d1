<%@ Page Language="C#" Inherits="BrisaTec.ImportPortfolioIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"></head>
<body><form id="Form1" runat="server" enctype="multipart/form-data"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="userId" value="<%= Request.Params["userId"] %>" />
<b id="user"></b> <select name="levelId"><option value="1"><%= m_MyTranslation["mnuSaveLevelUser"] %></option><option value="2"><%= m_MyTranslation["mnuSaveLevelGroup"] %></option><option value="3"><%= m_MyTranslation["mnuSaveLevelCompany"] %></option><option value="4"><%= m_MyTranslation["mnuSaveLevelAll"] %></option></select><br />
<%= m_MyTranslation["lblName"] %> <input name="txtName" /> <input type="file" id="MyPortfolio" runat="server" accept=".xml" /> <button type="submit" id="go" disabled><%= m_MyTranslation["mnuImport"] %></button>
<% if (m_nAction == 1) { %><p class="error"><%= m_strErrorMessage %></p><% if (m_strReport != "") { %><a href="<%= m_strReport %>" target="_blank">report</a><% } %><% } %>
</form><script>
function setUser(id,name,level){var f=document.forms[0];f.userId.value=id;document.getElementById('user').textContent=name;
  [].forEach.call(f.levelId.options,function(o){o.disabled=+o.value>level;});f.levelId.value=1;document.getElementById('go').disabled=level<1;}
</script></body></html>
