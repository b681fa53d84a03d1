<%@ Page Language="C#" Inherits="BrisaTec.IFrameSurveyPackages" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8"><script src="../../../../Scripts/Menu.js"></script><script src="../../../../Scripts/List.js"></script>
<script>
var list,questions=[<%= string.Join(",", System.Linq.Enumerable.Select(SyvonixSurvey.SurveyFactory.GetSurvey(m_nSurveyId).Questions, q => "['" + q.Id + "','" + BrisaTec.csFormatting.JavaScriptEncode(q.Shortcut + " - " + q.Caption) + "']")) %>];
var removed={<%= string.Join(",", System.Linq.Enumerable.Select(SyvonixSurvey.SurveyPackageFactory.GetCollection(m_nSurveyId), p => "'" + p.Id + "':'" + string.Join("$", p.RemoveItems) + "'")) %>};
function edit(id,name,removed){
 document.getElementById('PackageId').value=id;document.getElementById('pName').value=name;
 document.getElementById('qs').innerHTML=questions.map(function(q){return '<label><input type="checkbox" value="'+q[0]+'"'+(removed.indexOf(q[0])<0?' checked':'')+'> '+q[1].replace(/</g,'&lt;')+'</label><br>';}).join('');
 document.getElementById('edit').style.display='block';}
function AddPackage(){edit(0,'',[]);}
function EditPackage(){var r=list.selected;if(r)edit(list.id(),r.node.getAttribute('caption'),(removed[list.id()]||'').split('$'));}
function DeletePackage(){if(list.id())post('IFrameSurveyPackages.aspx',{SurveyId:<%= m_nSurveyId %>,Action:2,PackageId:list.id()});}
function ReloadPackage(){location='IFrameSurveyPackages.aspx?SurveyId=<%= m_nSurveyId %>';}
function save(){var id=document.getElementById('PackageId').value,un=[].filter.call(document.querySelectorAll('#qs input'),function(c){return !c.checked;}).map(function(c){return c.value;});
 post('IFrameSurveyPackages.aspx',{SurveyId:<%= m_nSurveyId %>,Action:id==0?1:3,PackageId:id,strUnchecked:document.getElementById('pName').value+'/'+un.join('$')});}
</script><script><%= m_strContextualMenu %></script></head>
<body style="margin:0;font:12px sans-serif"><form id="Form1" method="post"><%= AppHelper.GetCsrfInput() %></form>
<div id="list" style="min-height:60px"></div>
<div id="edit" style="display:none;background:#f4f4f4;padding:4px"><input type="hidden" id="PackageId">
<input id="pName" size="30"> <input type="button" value="OK" onclick="save()"><div id="qs"></div></div>
<script>list=new List('<%= m_strXmlFileName %>',document.getElementById('list'),{menu:mnuRoot,open:EditPackage});
if(<%= m_nErrorId %>!=0)alert('<%= BrisaTec.csFormatting.JavaScriptEncode(m_strErrorDescription) %>');</script>
</body></html>
