<%@ Page Language="C#" AutoEventWireup="false" %>
<script runat="server">
// Main screen: the menu bar and toolbar from AV_Menus (csMenu); the chosen pages open in the frame p_wndMain.
// sb: the menus again as sb-prefixed variables, which the toolbar's sub-menu buttons open; plugIns: csMenu's plug-in lines.
string js = "", vars = "", sb = "", tb = "", plugIns = "";
protected override void OnLoad(EventArgs e) {
  if (SyvonixCommon.AppContext.GetUser() == null) { Response.Redirect("../Authentificate.aspx"); return; }
  var m = new BrisaTec.csMenu(0);
  for (int i = 0; i < m.MenuCount; i++) { js += m[i].GetJSMenu(); sb += m[i].GetJSMenu(true); tb += m[i].GetJSToolBar(); Declare(m[i]); }
  plugIns = m.GetPlugInCreationString;
}
// Declares every action name, so that an action this page does not define yet does nothing.
void Declare(BrisaTec.csJSMenu m) {
  if (System.Text.RegularExpressions.Regex.IsMatch(m.Action, @"^(?!null$)\w+$")) vars += "var " + m.Action + ";";
  for (int i = 0; i <= m.ItemCount; i++) Declare(m[i]);
}
// The frame opens the user's default survey (or the one he opened last) as File > Open does; nothing when there is none.
string FrameSource() { int id = BrisaTec.mdUsefull.GetSurveyToOpen(SyvonixCommon.AppContext.GetUser()); return id == 0 ? "" : " src=\"Analysis/SelSurveys.aspx?SurveyId=" + id + "\""; }
</script>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title>BrisaTec</title>
<link rel="stylesheet" href="../Styles/css/MenuXp.css"><script src="../Scripts/Menu.js"></script>
<script>
function go(u){p_wndMain.location=u;}
function showAbout(){go('About.aspx');}
function showOpen(){go('Analysis/Open.aspx');}
function showBin(){go('Analysis/Bin.aspx');}
function showAdministration(){go('Administration/AMainSelection.aspx');}
function showAccount(){go('Account/UserAccountMain.aspx');}
function showTasksList(){go('Analyse/Tasks/TasksList.aspx');}
function showCreateVariable(){go('Analyse/Variable/ProfileScripting.aspx?VarId=0&SurveyId='+(window.surveyId||0)+'&lg=0');}
function showCreateSubPop(){go('Analyse/SubPopulation/BuildSubPopulation.aspx?SurveyId='+(window.surveyId||0));}
function disconnect(){location='../Authentificate.aspx?quit=1';}
</script></head>
<body style="margin:0;display:flex;flex-direction:column;height:100vh"><div id="bar"></div>
<table class="ToolBar" cellspacing="0"><tr><%= tb %><td></td></tr></table>
<iframe name="p_wndMain"<%= FrameSource() %> onload="PlugInHandler.attach(this.contentWindow)" style="border:0;width:100%;flex:1"></iframe>
<script><%= vars %>
var MyMenuBar=new MenuBar(),sbMyMenuBar=new MenuBar();
<%= js %>MyMenuBar.write(document.getElementById('bar'));
<%= sb %>PlugInHandler.attach(p_wndMain);
<%= plugIns %></script>
</body></html>
