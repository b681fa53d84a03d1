<%@ Page Language="C#" Inherits="BrisaTec.AMainSelection" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuAdministration"] %></title></head>
<body style="margin:0;font:12px sans-serif"><div id="entries" style="padding:4px;background:#eee"></div>
<iframe name="p_wndList" style="border:0;width:100%;height:calc(100vh - 30px)"></iframe>
<script>
// p_wndMain: the main window, reloaded when the administrator connects as another user.
var p_wndMain=top;
function add(caption,url){var a=document.createElement('a');a.textContent=caption;a.href=url;a.target='p_wndList';a.style.marginRight='12px';document.getElementById('entries').appendChild(a);}
<%= m_isShowUsers %>add('<%= m_MyTranslation["lblUsers"] %>','Lists/AdminSelUsers.aspx');
<%= m_isShowSurveys %>add('<%= m_MyTranslation["lblSurveys"] %>','Lists/AdminSelSurveys.aspx');
<%= m_isShowRights %>add('<%= m_MyTranslation["lblRights"] %>','Lists/AdminSelRights.aspx');
<%= m_isShowConfig %>add('<%= m_MyTranslation["lblConfiguration"] %>','Lists/AdminSelConfiguration.aspx');
</script></body></html>
