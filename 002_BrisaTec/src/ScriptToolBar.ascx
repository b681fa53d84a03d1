<%@ Control Language="C#" Inherits="BrisaTec.ScriptToolBar" AutoEventWireup="false" %>
<script src="../../../Scripts/Menu.js"></script><script src="../../../Scripts/ScriptToolBar.js"></script>
<script><%= m_strContextualMenu %>
<%= m_strFunctions %><%= m_strResponsesScript %>var m_nNextResponsesId=<%= m_nNextResponsesId %>;</script>
<table><tr><td style="<%= m_strIsMod %>;vertical-align:top" oncontextmenu="mnuModMgt.popup(event.pageX,event.pageY);return false;"><table id="ModList"><%= m_strResponsesList %></table></td>
<td style="<%= m_strStyle %>"><%= m_strTextArea %><br/>
<button type="button" onclick="KW1()"><%= m_strAndCaption %></button><button type="button" onclick="KW2()"><%= m_strOrCaption %></button><button type="button" onclick="KW10()"><%= m_strNotCaption %></button>
<select name="DefaultScriptSeparator"><option value="<%= m_strOrKWInsert %>"><%= m_strOrCaption %></option><option value="<%= m_strAndKWInsert %>" <%= m_strDefaultKeyWordSeparator.Trim() == m_strAndCaption ? "selected" : "" %>><%= m_strAndCaption %></option></select>
<label><input type="checkbox" name="isUseBreakLine" <%= m_strIsUseBreakLine %>/>&#8629;</label></td></tr></table>
