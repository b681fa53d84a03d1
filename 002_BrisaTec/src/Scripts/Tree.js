// Question trees of the analysis panels: drawn with XmlList from the files SurveyStructure writes (Q.xml, a node's f = file of its
// children, sel = response selected, open = question without responses: menu mnuOpenQuestion), edited through Tree.aspx (<r id="0|1">message</r>). qTree(el, folder, tvw) draws the cached tree tvw.
var T={};
function qTree(el,folder,tvw,name){
  el.innerHTML='';T.el=el;T.tvw=tvw;var q=[];folder=T.folder=folder.replace(/\/$/,'');
  T.o={child:function(n){q.push(n);var f=n.getAttribute('f');return f?folder+'/'+f:null;},get menu(){var n=T.o.sel;return n&&n.getAttribute('open')&&window.mnuOpenQuestion||window.mnuItem||window.mnuMain;},checked:[],
    done:function(){[].forEach.call(el.querySelectorAll('input'),function(k){if(k.node)return;var n=k.node=q.shift();
      if(n.getAttribute('type')=='q'){k.style.display='none';return;}
      k.checked=n.getAttribute('sel')=='1';k.onclick=function(){tree({action:'chk',q:qId(n),r:enc(n.getAttribute('id')),chkV:k.checked});};});}};
  XmlList(el,folder+'/'+(name||'Q')+'.xml',T.o);
}
function enc(id){return (id||'').replace(/;/g,'~#SEMI~COLON#~');}
function qNode(n){while(n&&n.getAttribute('type')!='q')n=n.p;return n;}
function qId(n){return enc(qNode(n).getAttribute('id'));}
function sel(){if(!T.o||!T.o.sel){alert('?');throw 0;}return T.o.sel;}
function qs(p){var q=[];for(var k in p)q.push(k+'='+encodeURIComponent(p[k]));return q.join('&');}
// Runs a tree action (on p.url, else Tree.aspx); p.tvw defaults to the panel's tree.
function tree(p,done){
  var u=p.url||T.url||'Tree.aspx',x=new XMLHttpRequest();delete p.url;p.tvw=p.tvw||T.tvw;
  x.open('GET',u+'?'+qs(p));
  x.onload=function(){var r=/<r id="(\d)"(?:\/>|>([\s\S]*)<\/r>)/.exec(x.responseText)||[0,1,x.statusText];if(r[1]=='1'){var d=document.createElement('div');d.innerHTML=r[2];alert(d.textContent);}else if(done)done();};
  x.send();
}
function resp(n){return n.getAttribute('type')=='q'?'':enc(n.getAttribute('id'));}
// The selected question, or every question after selectAll (until the next click in the tree).
function qIds(){return T.all?T.all.map(function(n){return enc(n.getAttribute('id'));}).join(';'):qId(sel());}
function selectAll(){T.all=[].map.call(T.el.children,function(d){d.querySelector('span').className='sel';return d.querySelector('input').node;});
  T.el.addEventListener('click',function(){T.all=null;[].forEach.call(T.el.querySelectorAll('.sel'),function(r){r.className='';});},{once:true,capture:true});}
function openClose(){var a=T.o.selEl&&T.o.selEl.parentNode.firstChild;if(a&&a.tagName=='A')a.onclick();}
function sendTo(t){tree({action:'add',tvw:t,tvwSrc:T.tvw,q:qIds()});}
function sendToRows(){sendTo('TvwRow');}function sendToCols(){sendTo('TvwCol');}function sendToEdges(){sendTo('TvwEdge');}
function sendToMyView(){sendTo('TvwMyView');}function sendToProfile(){sendTo('TvwMyProfile');}
// The copied question's id is kept for the panels of the tab (sessionStorage).
function copyItem(done){sessionStorage.copied=qIds();tree({action:'cpy',tvwSrc:T.tvw,q:sessionStorage.copied},done);}
function cutItem(){copyItem(remove);}
function pasteItem(){tree({action:'pst',q:sessionStorage.copied,iQ:sessionStorage.copied},function(){location.reload();});}
function pastePresentation(){tree({action:'pstPr',tvwSrc:'TvwClipBoard',prSrc:sessionStorage.copied,q:qId(sel())});}
function rename(){var n=sel(),c=prompt('',n.getAttribute('caption'));if(c)tree({action:'rn',q:qId(n),r:resp(n),n:c},function(){T.o.selEl.textContent=c;});}
function remove(){var all=T.all,n=all?null:sel();tree({action:'rmv',q:qIds(),r:all?'':resp(n)},function(){if(all)T.el.innerHTML='';else T.o.selEl.parentNode.remove();});}
function removeAll(){tree({action:'rmv',q:'ALL'},function(){T.el.innerHTML='';});}
// Groups the checked responses of the selected question.
function group(d){var n=qNode(sel()),r=[].filter.call(T.o.selEl.parentNode.querySelectorAll('input:checked'),function(k){return k.node&&k.node.getAttribute('type')!='q';}).map(function(k){return enc(k.node.getAttribute('id'));});
  tree({action:'grp',q:qId(n),r:r.join(';'),grpEc:'G'+Date.now(),grpDt:d},function(){location.reload();});}
function groupWithoutDetails(){group(false);}function groupWithDetails(){group(true);}
function splitResponses(){var n=sel();tree({action:'spl',q:qId(n),r:resp(n)},function(){location.reload();});}
function checkAll(v){tree({action:'chk',q:qId(sel()),r:'ALL',chkV:v},function(){location.reload();});}
function checkedAll(){checkAll(true);}function uncheckedAll(){checkAll(false);}
function dkna(a,v){tree({action:a,q:qId(sel()),chkV:v});}
function removeDKNA(){dkna('chkDKNA',false);}function removeDK(){dkna('chkDK',false);}function removeNA(){dkna('chkNA',false);}
function addDKNA(){dkna('chkDKNA',true);}function addDK(){dkna('chkDK',true);}function addNA(){dkna('chkNA',true);}
// The ids of a question's responses (its file of children), ";"-separated.
function respIds(n){var x=new XMLHttpRequest();x.open('GET',T.folder+'/'+n.getAttribute('f')+'?'+Date.now(),false);x.send();
  return [].map.call(x.responseXML.getElementsByTagName('node'),function(m){return m.getAttribute('id');}).join(';');}
// Properties/ModalityProperties.aspx edits the selected response, or every response of the question (all: always every one).
function modality(all){var n=sel(),q=qNode(n);return {loc:T.tvw,q:q.getAttribute('id'),r:all||n==q?respIds(q):n.getAttribute('id')};}
function displayProperties(){window.open('Properties/ModalityProperties.aspx?'+qs(modality()),'_blank','width=520,height=480');}
function sort(v){var p=modality(true);p.url='Properties/ModalityProperties.aspx';p.action=1;p.sort=v;tree(p);}
function sortAll(){sort(true);}function unsortAll(){sort(false);}
// Adds a calculated response to the selected question, or edits the selected one (Variable/BuildCalculatedResponse.aspx).
function calcResponse(r){window.open('../Analyse/Variable/BuildCalculatedResponse.aspx?'+qs({sry:top.surveyId||0,loc:T.tvw,q:qNode(sel()).getAttribute('id'),r:r}),'_blank','width=640,height=520');}
function addCalcResponse(){calcResponse('');}
function editCalcResponse(){var n=sel();if(n.getAttribute('type')!='q')calcResponse(n.getAttribute('id'));}
function showOpenResponses(){window.open('../Analyse/OpenResponses/OpenResponses.aspx?sp=0&q='+encodeURIComponent(qNode(sel()).getAttribute('id')),'_blank','width=640,height=520');}
// The <item> elements of a list file that a page wrote (<root><item id c .../></root>).
function items(u){var x=new XMLHttpRequest();x.open('GET',u,false);x.send();return [].slice.call(new DOMParser().parseFromString(x.responseText.replace(/^\ufeff/,''),'text/xml').getElementsByTagName('item'));}
// Draws the items as rows of el (text: f(item)); click selects (el.sel), double click runs open(item).
function itemRows(el,list,f,open){el.innerHTML='';list.forEach(function(i){var r=el.appendChild(document.createElement('div'));r.className='ListRow';r.textContent=f(i);
  r.onclick=function(){[].forEach.call(el.children,function(c){c.className='ListRow';});r.className='ListRow ListSelected';el.sel=i;};r.ondblclick=function(){r.onclick();open(i);};});}
