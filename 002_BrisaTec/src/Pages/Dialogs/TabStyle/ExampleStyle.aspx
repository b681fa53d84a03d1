<%@ Page Language="C#" Inherits="BrisaTec.ExampleStyle" AutoEventWireup="false" ValidateRequest="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["lblStyleEditor"] %></title><link id="css" rel="stylesheet" href="<%= m_strFilePath %>" /><style id="live"></style></head>
<body onload="load()"><form id="Form1" runat="server" action="ExampleStyle.aspx"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="Action" value="1" /><input type="hidden" name="TabStyleId" value="<%= m_nTabStyleId %>" />
<p class="error"><%= m_nErrorId != 0 || m_strErrorDescription != "" ? HttpUtility.HtmlEncode(m_strErrorDescription) : "" %></p>
<%= m_MyTranslation["lblName"] %> <input name="StyleName" value="<%= HttpUtility.HtmlAttributeEncode(m_strName) %>" />
<%= m_MyTranslation["lblApplyTo"] %> <select name="ApplyTo"><% int level = m_nTabStyleId == 0 ? 1 : SyvonixStyleSheet.TabStyleFactory.GetTabStyle(m_nTabStyleId).ApplyTo; string[] levels = {"mnuSaveLevelUser", "mnuSaveLevelGroup", "mnuSaveLevelCompany", "mnuSaveLevelAll"};
for (int i = 1; i <= 4; i++) { %><option value="<%= i %>"<%= i == level ? " selected" : "" %>><%= m_MyTranslation[levels[i - 1]] %></option><% } %></select>
<button type="submit"><%= m_MyTranslation["btnSave"] %></button> <button type="submit" onclick="this.form.Action.value=2"><%= m_MyTranslation["btnDelete"] %></button><br />
<textarea name="cssText" id="cssText" rows="8" cols="70" oninput="document.getElementById('live').textContent=this.value"></textarea>
<asp:Xml id="MyResult" runat="server" />
</form><script>
function load(){var x=new XMLHttpRequest();x.open('GET',document.getElementById('css').href);x.onload=function(){if(x.status==200)document.getElementById('cssText').value=x.responseText;};x.send();}
</script></body></html>
