<%@ Page Language="C#" Inherits="BrisaTec.ImportUsersIFrame" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation.GetValue("frmUsersListImportation") %></title></head>
<body style="font:12px sans-serif"><form id="Form1" runat="server" enctype="multipart/form-data"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="action" value="1"><input type="file" id="UserFile" runat="server" accept=".xls">
<label><input type="checkbox" name="chkEnable" value="1"> <%= m_MyTranslation["lblEnable"] %></label> <input type="submit" value="OK"></form>
<p style="color:red"><%= m_strErrorDescription %></p>
<script>if(<%= (int)m_nAction %>==1&&<%= m_nErrorId %>==0&&parent.parent.reloadTree)parent.parent.reloadTree();</script></body></html>
