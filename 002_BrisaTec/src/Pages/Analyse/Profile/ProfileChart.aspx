<%@ Page Language="C#" Inherits="BrisaTec.ProfileChart" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script></head>
<body style="font:12px sans-serif" onload="if(parent.fillTab)parent.fillTab(document.forms[0])">
<form><label><input type="checkbox" name="isOneChartPerQuestionInRow"/>isOneChartPerQuestionInRow</label><br/><label><input type="checkbox" name="isOneChartPerQuestionInCol"/>isOneChartPerQuestionInCol</label><br/><label><input type="checkbox" name="isBreakChartRowFirst"/>isBreakChartRowFirst</label><br/><label><input type="checkbox" name="isTransposeChart"/>isTransposeChart</label><br/></form>
</body></html>
