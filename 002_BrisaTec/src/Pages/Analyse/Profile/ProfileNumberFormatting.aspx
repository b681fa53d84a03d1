<%@ Page Language="C#" Inherits="BrisaTec.ProfileNumberFormatting" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="NumberFormatting" Src="~/NumberFormatting.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script></head>
<body style="font:12px sans-serif" onload="if(parent.fillTab)parent.fillTab(document.forms[0])">
<form id="Form1" runat="server"><uc:NumberFormatting id="nbrCount" runat="server"/><uc:NumberFormatting id="nbrPerc" runat="server"/><uc:NumberFormatting id="nbrReal" runat="server"/></form>
</body></html>
