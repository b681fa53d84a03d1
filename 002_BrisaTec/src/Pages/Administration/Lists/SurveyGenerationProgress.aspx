<%@ Page Language="C#" Inherits="BrisaTec.SurveyGenerationProgress" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["mnuGenerateSurveyStructure"] %></title></head>
<body style="font:12px sans-serif"><b><%= HttpUtility.HtmlEncode(m_strSurveyName) %></b>: <span id="s">...</span>
<script>
(function poll(){var x=new XMLHttpRequest();x.open('GET','<%= m_strXmlPath %>?'+Date.now());
 x.onload=function(){var v=x.status==200&&x.responseXML?x.responseXML.documentElement.getAttribute('v'):'';document.getElementById('s').textContent=v||'...';if(v!='done'&&v!='error')setTimeout(poll,1000);};
 x.onerror=function(){setTimeout(poll,1000);};x.send();})();
</script></body></html>
