<%@ Page Language="C#" Inherits="BrisaTec.ResetPassword" AutoEventWireup="false" %>
<%@ Register TagPrefix="bt" TagName="Baseline" Src="~/Baseline.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["lblForgotPassword"] %></title></head>
<body style="font:12px sans-serif"><form id="form1" runat="server" onsubmit="send();return false"><bt:Baseline id="VBaselinePasswordReset" runat="server" />
<p><label><%= m_MyTranslation["lblLogin"] %> <input id="l"></label></p>
<p><label><%= m_MyTranslation["lblEmail"] %> <input id="e"></label></p>
<p><input type="submit" value="<%= m_MyTranslation["cmdSend"] %>"> <span id="result"></span></p></form>
<script>
function send(){var x=new XMLHttpRequest();
  x.open('GET','ResetPassword.aspx?action=1&l='+encodeURIComponent(document.getElementById('l').value)+'&e='+encodeURIComponent(document.getElementById('e').value));
  x.onload=function(){var m=/<r>([^<]*)<\/r>/.exec(x.responseText);document.getElementById('result').textContent=m&&m[1]?m[1]:'<%= m_MyTranslation["MsgEmailSuccessSent"] %>';};x.send();}
</script></body></html>
