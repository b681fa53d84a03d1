<%@ Page Language="C#" Inherits="BrisaTec.SubPopulationByScript" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="ScriptToolBar" Src="~/ScriptToolBar.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script><script>function CompileScript(){parent.act(3);}</script></head>
<body style="font:12px sans-serif"><form id="Form1" runat="server"><%= AppHelper.GetCsrfInput() %><uc:ScriptToolBar id="ScriptToolBar" runat="server"/></form></body></html>
