<%@ Page Language="C#" Inherits="BrisaTec.Open" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuOpen"] %></title><link rel="stylesheet" href="../../Styles/css/MenuXp.css"><script src="../../Scripts/Menu.js"></script><script src="../../Scripts/List.js"></script><script src="../../Scripts/Tree.js"></script></head>
<body style="font:12px sans-serif"><form id="Form1" runat="server"></form><div id="list"></div>
<script>
// Mode 0: the surveys the user may open (<s id n/>), opened in the survey panel; mode 1: every survey (<node id caption d/>), handed to the opener.
var mode=<%= (int)m_nOpenMode %>,d=new DOMParser().parseFromString('<%= m_strXmlFlow %>','text/xml');
itemRows(document.getElementById('list'),[].slice.call(d.documentElement.children),function(s){return s.getAttribute('n')||s.getAttribute('caption');},
  function(s){if(mode==0)location='SelSurveys.aspx?SurveyId='+s.getAttribute('id');else if(parent.surveyChosen)parent.surveyChosen(s.getAttribute('id'));});
</script></body></html>
