<%@ Page Language="C#" Inherits="BrisaTec.RankingOptions" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../Scripts/Analyse.js"></script>
<script>function frameSave(cb){var f=document.forms[0];ajax('RankingOptions.aspx',{asynch:'true',a:f.a.checked,o:f.o[1].checked?1:0,as:f.as.checked,d:f.d.value},function(){cb();});}</script></head>
<body style="font:12px sans-serif"><form><%= AppHelper.GetCsrfInput() %><label><input type="checkbox" name="a"<%= m_strIsActivate %>/>ranking</label><br/>
<label><input type="radio" name="o"<%= m_strOrientationH %>/>horizontal</label> <label><input type="radio" name="o"<%= m_strOrientationV %>/>vertical</label><br/>
<label><input type="checkbox" name="as"<%= m_strIsAscending %>/>ascending</label> digits <input name="d" value="<%= m_nDigits %>" size="3"/></form></body></html>
