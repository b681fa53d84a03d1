<%@ Page Language="C#" Inherits="BrisaTec.ProfileExport" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script></head>
<body style="font:12px sans-serif" onload="if(parent.fillTab)parent.fillTab(document.forms[0])">
<form>exportImageType <input name="exportImageType"/><br/><label><input type="checkbox" name="exportOneTabPerSheet"/>exportOneTabPerSheet</label><br/><label><input type="checkbox" name="exportSingleDoc"/>exportSingleDoc</label><br/><label><input type="checkbox" name="exportSummaryPage"/>exportSummaryPage</label><br/>exportNumeralResult <input name="exportNumeralResult"/><br/>exportNumeralPage <input name="exportNumeralPage"/><br/>exportHeaderLeft <input name="exportHeaderLeft"/><br/>exportHeaderCenter <input name="exportHeaderCenter"/><br/>exportHeaderRight <input name="exportHeaderRight"/><br/>exportFooterLeft <input name="exportFooterLeft"/><br/>exportFooterCenter <input name="exportFooterCenter"/><br/>exportFooterRight <input name="exportFooterRight"/><br/></form>
</body></html>
