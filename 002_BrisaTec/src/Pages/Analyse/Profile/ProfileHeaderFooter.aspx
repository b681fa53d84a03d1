<%@ Page Language="C#" Inherits="BrisaTec.ProfileHeaderFooter" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script></head>
<body style="font:12px sans-serif" onload="if(parent.fillTab)parent.fillTab(document.forms[0])">
<form id="Form1" runat="server">strHeaderLeft <input name="strHeaderLeft"/><br/>strHeaderCenter <input name="strHeaderCenter"/><br/>strHeaderRight <input name="strHeaderRight"/><br/>nHeaderHeight <input name="nHeaderHeight"/><br/>strFooterLeft <input name="strFooterLeft"/><br/>strFooterCenter <input name="strFooterCenter"/><br/>strFooterRight <input name="strFooterRight"/><br/>nFooterHeight <input name="nFooterHeight"/><br/>strTopLeftCell <input name="strTopLeftCell"/><br/></form>
</body></html>
