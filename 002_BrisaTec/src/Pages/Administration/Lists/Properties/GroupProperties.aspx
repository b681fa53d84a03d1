<%@ Page Language="C#" Inherits="BrisaTec.GroupProperties" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= HttpUtility.HtmlEncode(m_MyGroup.Name) %></title>
<link rel="stylesheet" href="../../../../Styles/css/MenuXp.css"><script src="../../../../Scripts/Menu.js"></script></head>
<body style="font:12px sans-serif"><div id="bar"></div>
<form id="MyForm" method="post" action="GroupProperties.aspx" onsubmit="expiration();<%= m_strJSIsDisabled %>"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="ActionId" value="1"><input type="hidden" name="nGroupId" value="<%= m_MyGroup.Id %>"><input type="hidden" name="nCompanyId" value="<%= m_MyGroup.CompanyId %>">
<fieldset id="tab0"><legend><%= m_MyTranslation["tabGeneral"] %></legend>
<p><label><%= m_MyTranslation["lblName"] %> <input name="txtName" value="<%= HttpUtility.HtmlAttributeEncode(m_MyGroup.Name) %>"<%= m_strIsDisabled %>></label></p>
<p><label><%= m_MyTranslation["lblTabStyle"] %> <select name="cmbTabStyle"<%= m_strIsDisabled %>><%= m_strTabStyleOption %></select></label></p>
<p><label><%= m_MyTranslation["lblDisableConcurrentUsers"] %> <select name="cmbDisableConcurrentUsers"<%= m_strIsDisabled %>>
<option value="-1"<%= m_DisableConcurrentUsers == -1 ? " selected" : "" %>><%= m_MyTranslation["optDefault"] %></option>
<option value="0"<%= m_DisableConcurrentUsers == 0 ? " selected" : "" %>><%= m_MyTranslation["optNo"] %></option>
<option value="1"<%= m_DisableConcurrentUsers == 1 ? " selected" : "" %>><%= m_MyTranslation["optYes"] %></option></select></label></p>
<p><label><input type="checkbox" id="chkExpiration"<%= m_isLienceExpiration %><%= m_strIsDisabled %> onclick="expiration()"> <%= m_MyTranslation["lblLicenceExpiration"] %></label>
<input name="DateOfExpiration" id="DateOfExpiration" value="<%= m_strDateOfExpiration %>" placeholder="dd/MM/yyyy"<%= m_strIsDisabled %>>
<select name="cmbAlertEmail"<%= m_strIsDisabled %>><option value=""></option><%= m_strEmailsOfLicenceOption %></select>
<input name="SendAlertTo" value="<%= HttpUtility.HtmlAttributeEncode(m_MyGroup.LicenceSendAlertTo) %>"<%= m_strIsDisabled %>></p>
<p><label><%= m_MyTranslation["lblDefaultPlugIn"] %> <select name="cmbDefaultPlugIn"<%= m_strIsDisabled %>><%= m_strPlugInOption %></select></label>
<input type="hidden" name="cmbDefaultSurvey" value="<%= m_MyGroup.DefaultSurvey %>"></p>
</fieldset>
<fieldset id="tab1" style="display:<%= m_strIsSurveysOfGroup == "true" ? "block" : "none" %>"><legend><%= m_MyTranslation["tabSurveysOfGroup"] %></legend>
<iframe style="border:0;width:100%" src="<%= m_MyGroup.Id == 0 ? "about:blank" : "IFrameSurveySettings.aspx?t=0&iId=" + m_MyGroup.Id %>"></iframe></fieldset>
<input type="submit" value="<%= m_MyTranslation["cmdSave"] %>"<%= m_strIsDisabled %>>
</form>
<p style="color:red"><%= HttpUtility.HtmlEncode(m_strErrorDescription) %></p>
<script>
<%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));
var alertTo='<%= m_strSendAlertToXmlFileName %>';
function expiration(){if(!document.getElementById('chkExpiration').checked)document.getElementById('DateOfExpiration').value='';}
function tabs(show){for(var i=0;i<2;i++)document.getElementById('tab'+i).style.display=show?'block':'none';}
function OpenAllTab(){tabs(true);}
function CloseAllTab(){tabs(false);}
function ManageTabWithMenu(){var f=document.getElementById(this===mnuTab0?'tab0':'tab1');f.style.display=this.checked?'block':'none';}
if(<%= (int)m_nActionId %>>0&&<%= m_nErrorId %>==0&&parent.reloadTree)parent.reloadTree();
</script>
</body></html>
