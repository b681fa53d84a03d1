<%@ Page Language="C#" Inherits="BrisaTec.TaskProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<html><head><title><%= m_MyTranslation["frmTaskProperties"] %></title>
<script>
function v(id) { return document.getElementById(id).value; }
function save() {
  var f = document.forms.frmSave, every = v("EveryType"), hourly = every == "4";
  f.EveryValue.value = every == "1" ? v("selMonth") : every == "2" ? v("selWeek") : 0;
  f.StartHour.value = hourly ? v("selHour4") + ":" + v("selMin4") : v("selHour") + ":" + v("selMin");
  var bins = [];
  ["Company", "Survey", "Right"].forEach(function (b) { if (document.getElementById("chk" + b).checked) bins.push(b); });
  f.hdParameters.value = f.Type.value == "7" ? bins.join(";") : v("txtParameters");
  f.isDisabled.value = document.getElementById("chkDisabled").checked ? "1" : "0";
  f.submit();
}
function taskSaved(errorId, message, taskId) {
  if (errorId != 0) { alert(message); return; }
  if (window.opener) opener.location.reload();
  location.href = "TaskProperties.aspx?TaskId=" + taskId;
}
</script></head><body>
<uc:Baseline id="VBaselineTask" runat="server" />
<form name="frmSave" method="post" action="TaskPropertiesIFrame.aspx" target="ifrSave"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="Action" value="1" /><input type="hidden" name="TaskId" value="<%= m_nTaskId %>" />
<input type="hidden" name="EveryValue" /><input type="hidden" name="StartHour" /><input type="hidden" name="hdParameters" /><input type="hidden" name="isDisabled" />
<table>
<tr><td>Name</td><td><input name="Caption" value="<%= HttpUtility.HtmlAttributeEncode(m_strTaskName) %>" /></td></tr>
<tr><td>Description</td><td><textarea name="Description"><%= HttpUtility.HtmlEncode(m_strTaskDescription) %></textarea></td></tr>
<tr><td>Type</td><td><select name="Type"><%= m_strTypeOption %></select></td></tr>
<tr><td></td><td><select id="EveryType" name="EveryType"><%= m_strEveryOptions %></select>
 <select id="selMonth"><%= m_strEveryMonthOptions %></select> <select id="selWeek"><%= m_strEveryWeekOptions %></select>
 <select id="selHour"><%= m_strHourOption %></select>:<select id="selMin"><%= m_strMinOption %></select>
 (<%= m_MyTranslation["optEveryHour"] %>: <select id="selHour4"><%= m_strHourOptionForTask4 %></select>:<select id="selMin4"><%= m_strMinOptionForTask4 %></select>)</td></tr>
<tr><td></td><td><label><input type="checkbox" id="chkDisabled" <%= m_strIsDisabled %> />Disabled</label></td></tr>
<tr><td>E-mail</td><td><select name="EmailId"><%= m_strEmailOption %></select></td></tr>
<tr><td>Survey</td><td><select name="SurveyId"><%= m_strSurvey %></select></td></tr>
<tr><td>Parameters</td><td><input id="txtParameters" value="<%= HttpUtility.HtmlAttributeEncode(m_strParameters) %>" />
 <select name="inversionType"><option value="0">QES</option><option value="4" <%= m_nInversionType == 4 ? "selected" : "" %>>SQL</option></select></td></tr>
<tr><td></td><td><label><input type="checkbox" id="chkCompany" <%= m_strEmptyCompanies %> />Companies</label>
 <label><input type="checkbox" id="chkSurvey" <%= m_strEmptySurveys %> />Surveys</label>
 <label><input type="checkbox" id="chkRight" <%= m_strEmptyRights %> />Rights</label></td></tr>
<tr style="display:<%= m_strStartOtherTasks %>"><td>Success / failure</td><td><select name="SuccessTaskId"><option value="0"><%= m_MyTranslation["optNoneF"] %></option><%= m_strTaskSuccess %></select>
 <select name="AbortedTaskId"><option value="0"><%= m_MyTranslation["optNoneF"] %></option><%= m_strTaskFailure %></select></td></tr>
</table><input type="button" value="OK" onclick="save()" /></form>
<iframe name="ifrSave" style="display:none"></iframe>
</body></html>
