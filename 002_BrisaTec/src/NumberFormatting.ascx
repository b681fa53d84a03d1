<%@ Control Language="C#" Inherits="BrisaTec.NumberFormatting" AutoEventWireup="false" %>
<fieldset><legend><%= m_strTitle %></legend>
<%= m_MyTranslation["lblDecimals"] %> <input name="nDecimal<%= m_strSuffix %>" size="2"/>
<label><input type="checkbox" name="IsShowPercentage<%= m_strSuffix %>"/>%</label> <label><input type="checkbox" name="IsWrapTextWithParenthesis<%= m_strSuffix %>"/>( )</label><br/>
<label><input type="checkbox" name="EnableZeroReplacement<%= m_strSuffix %>"/>0 &#8594;</label> <input name="m_arrReplaceZeroWith<%= m_strSuffix %>" size="4"/>
<label><input type="checkbox" name="EnableSmallReplacement<%= m_strSuffix %>"/>&lt;</label> <input name="ReplaceSmallThreshold<%= m_strSuffix %>" size="3"/> &#8594; <input name="ReplaceSmallValue<%= m_strSuffix %>" size="4"/></fieldset>
