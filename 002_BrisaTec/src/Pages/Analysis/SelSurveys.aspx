<%@ Page Language="C#" Inherits="BrisaTec.SelSurveys" AutoEventWireup="false" %>
<script runat="server">
// Opens the survey named in the address (with an empty clipboard tree and the user's default table settings), then writes its questions for the tree (Survey/Q.xml).
string folder = ""; int sid;
protected override void OnLoad(EventArgs e) {
  int id; if (int.TryParse(Request["SurveyId"], out id) && id != 0) { SyvonixCommon.AppContext.OpenSurvey(id); SyvonixCommon.WebCache.SetValue("TvwClipBoard", SyvonixSurvey.QuestionFactory.GetCollection());
    var d = Analysis.XTab.XTabSettingsFactory.GetDefaultSettings(id, SyvonixCommon.AppContext.GetUser()); SyvonixCommon.WebCache.SetValue("MergeOptions", d.MergeOptions); SyvonixCommon.WebCache.SetValue("Calculations", d.Calculations); }
  base.OnLoad(e);
  var s = SyvonixCommon.AppContext.GetSurvey(); if (s == null) return; sid = s.Id;
  string f = SyvonixCommon.AppContext.GetTempDirectory() + "Survey\\";
  SyvonixSurvey.SurveyStructure.GenerateXml(s.Questions, f);
  folder = "../.." + SyvonixCommon.AppContext.GetPathAsUrl(f);
}
</script>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuOpen"] %></title><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="margin:0;font:12px sans-serif">
<div style="padding:4px;background:#eee"><a href="SaveOpen.aspx?Type=0" target="side"><%= m_MyTranslation["frmSave"] %></a> |
<a href="SelProfiles.aspx?SurveyId=<%= Request["SurveyId"] %>" target="side"><%= m_MyTranslation["mnuProfiles"] %></a> |
<a href="SelSearchs.aspx?SurveyId=<%= Request["SurveyId"] %>" target="side"><%= m_MyTranslation["mnuSearch"] %></a> |
<a href="SelMyView.aspx" target="side"><%= m_MyTranslation["mnuMyView"] %></a> |
<a href="SelVariables.aspx" target="side"><%= m_MyTranslation["mnuVariables"] %></a> |
<a href="../Analyse/Profile/MainProfile.aspx" target="side"><%= m_MyTranslation["frmProfile"] %></a></div>
<div id="tree" style="float:left;width:40%;height:90vh;overflow:auto"></div>
<iframe name="side" style="border:0;width:58%;height:90vh"></iframe>
<script><%= m_strContextualMenu %>
top.surveyId=<%= sid %>;var packageId=<%= m_nPackageId %>;<% if (Request["SurveyId"] != null) { %>tree({action:'loadDefaultQ'});<% } %><% if (folder != "") { %>qTree(document.getElementById('tree'),'<%= folder %>','TvwMain');<% } %></script>
</body></html>
