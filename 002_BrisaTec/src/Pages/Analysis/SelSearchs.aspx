<%@ Page Language="C#" Inherits="BrisaTec.SelSearchs" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuSearch"] %></title></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" method="post" action="SelSearchsIFrame.aspx" target="results"><%= AppHelper.GetCsrfInput() %>
<input type="hidden" name="ActionId" value="1"><input type="hidden" name="SurveyId" value="<%= Request["SurveyId"] %>"><input type="hidden" name="PackageId" value="0"><input type="hidden" name="LocationLevel" value="0">
<input name="Pattern"> <button><%= m_MyTranslation["mnuSearch"] %></button><br>
<label><input type="checkbox" name="isCaseSensitive" value="1">Aa</label> <label><input type="checkbox" name="isMatchExact" value="1">=</label>
<label><input type="checkbox" name="isSelectMatchingResponses" value="true">&#10003;</label>
<select name="QuestionClass"><%= m_strQuestionClassOptions == "" ? "<option value=\"-1\"></option>" : m_strQuestionClassOptions %></select> <input name="MaxQuestionCount" value="20" size="3"></form>
<iframe name="results" style="border:0;width:100%;height:80vh"></iframe></body></html>
