<%@ Page Language="C#" Inherits="BrisaTec.CalculatedResponseScript" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="ScriptToolBar" Src="~/ScriptToolBar.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script>var xml='<%= m_strXmlFlow %>';function CompileScript(){parent.act(1);}</script></head>
<body style="font:12px sans-serif"><form><uc:ScriptToolBar id="ScriptToolBar" runat="server"/></form></body></html>
