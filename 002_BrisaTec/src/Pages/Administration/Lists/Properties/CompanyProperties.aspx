<%@ Page Language="C#" Inherits="BrisaTec.CompanyProperties" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= HttpUtility.HtmlEncode(m_MyCompany.Name) %></title></head>
<body style="font:12px sans-serif">
<form id="Form1" method="post" action="CompanyProperties.aspx"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="ActionId" value="1"><input type="hidden" name="nCompanyId" value="<%= m_MyCompany.Id %>">
<label><%= m_MyTranslation["lblName"] %> <input name="txtName" value="<%= HttpUtility.HtmlAttributeEncode(m_MyCompany.Name) %>"<%= m_strIsDisabled %>></label>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"<%= m_strIsDisabled %>>
</form>
<p id="error" style="color:red"><%= HttpUtility.HtmlEncode(m_strErrorDescription) %></p>
<script>if(<%= (int)m_nActionId %>>0&&<%= m_nErrorId %>==0&&parent.reloadTree)parent.reloadTree();</script>
</body></html>
