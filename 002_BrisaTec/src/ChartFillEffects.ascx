<%@ Control Language="C#" Inherits="BrisaTec.ChartFillEffects" AutoEventWireup="false" %>
<span class="fx"><%= m_MyTranslation["lblChartFill"] %> <select name="tp" data-v="<%= FxType %>"><option value="0"><%= m_MyTranslation["lblChartSolid"] %></option><option value="1"><%= m_MyTranslation["lblChartGradient"] %></option><option value="2"><%= m_MyTranslation["lblChartPredefined"] %></option></select>
<input type="color" name="cr" value="#<%= ColorInHexa %>" />
<input type="color" name="bCr" value="#<%= BeginColorInHexa %>" /><input type="color" name="eCr" value="#<%= EndColorInHexa %>" />
<input type="hidden" name="grT" value="<%= GradientStyle %>" /><input type="hidden" name="grV" value="<%= GradientVariant %>" /><input type="hidden" name="pGr" value="<%= PredefineGradient %>" />
<button type="button" onclick="dialog('GradientSelection.aspx',this.parentNode)">&#9698;</button><button type="button" onclick="dialog('PredefinedGradient.aspx',this.parentNode)">&#9776;</button>
<%= m_MyTranslation["lblChartBorder"] %> <select name="brdst" data-v="<%= Border.LineType %>"><option value="0">-</option><option value="1">&#9472;</option><option value="2">- -</option><option value="3">&middot;&middot;</option></select>
<input type="color" name="brdcr" value="#<%= Border.HexaColor %>" /><input type="number" name="brdsz" min="1" max="9" value="<%= Border.Size %>" style="width:3em" />
<%= m_MyTranslation["lblChartTransparency"] %> <input type="number" name="tranp" min="0" max="100" value="<%= Transparency %>" style="width:4em" /></span>
