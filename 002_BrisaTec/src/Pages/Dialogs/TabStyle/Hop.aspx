<%@ Page Language="C#" Inherits="BrisaTec.TabStyle" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation.GetMyString("frmTabStyle") %></title>
<link rel="stylesheet" href="../../../Styles/css/MenuXp.css"><script src="../../../Scripts/Menu.js"></script></head>
<body style="font:12px sans-serif"><form id="Form1" runat="server"><bt:Baseline id="VBaselineFormatStyle" runat="server" />
<div id="bar"></div><p><select id="nTabStyleId" name="nTabStyleId" size="8" style="min-width:200px"><%= m_strTabStyleOption %></select></p>
<p id="level"></p></form>
<script>
<%= m_strContextualMenu %>
MyContextMenu.write(document.getElementById('bar'));
// The save level the user chose for the selected style (1 user, 2 group, 3 company, 4 all), up to his right (<%= m_nRightForSave %>).
var saveLevel=0, userId=<%= m_nUserId %>;
function setLevel(n,caption){saveLevel=n;document.getElementById('level').textContent=caption;}
function SetLevelUser(){setLevel(1,this.caption);}
function SetLevelGroup(){setLevel(2,this.caption);}
function SetLevelCompany(){setLevel(3,this.caption);}
function SetLevelAll(){setLevel(4,this.caption);}
</script></body></html>
