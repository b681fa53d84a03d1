<%@ Page Language="C#" Inherits="BrisaTec.ImportPortfolio" AutoEventWireup="false" %>
<%@ Register TagPrefix="av" TagName="Baseline" Src="~/Baseline.ascx" %>
<%@ Register TagPrefix="av" TagName="Users" Src="~/UserSelection.ascx" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><title><%= m_MyTranslation["frmImportPortfolio"] %></title><script src="../../Scripts/Menu.js"></script></head>
<body><form id="form1" runat="server">
<av:Baseline id="MyBaseline" runat="server" />
<av:Users id="UsrSelection" runat="server" />
<iframe id="upload" src="ImportPortfolioIFrame.aspx?surveyId=<%= m_nSurveyId %>" style="width:100%;height:200px;border:0"></iframe>
</form><script>
usrSel.open=usrSel.pick=function(n){if(n.getAttribute('type')!='2')return;var id=n.getAttribute('id').replace(/^\D+/,''),x=new XMLHttpRequest();
  x.open('GET','ImportPortfolio.aspx?asynch=1&usr='+id,false);x.send();var l=+(/<r>(\d+)<\/r>/.exec(x.responseText)||[0,0])[1],d=document.getElementById('upload').contentWindow;
  d.setUser(id,n.getAttribute('caption'),l);};
document.getElementById('usrSel').addEventListener('click',function(){if(usrSel.sel)usrSel.pick(usrSel.sel);});
</script></body></html>
