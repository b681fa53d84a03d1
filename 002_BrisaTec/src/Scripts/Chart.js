// Chart builder dialogs: fields named after the attributes of the template XML that ChartAsynch.aspx reads.
// Elements with data-tag become XML elements; data-v preselects a select/check box.
function chartInit(){document.querySelectorAll('[data-v]').forEach(function(e){if(e.type=='checkbox')e.checked=/^(1|true)$/i.test(e.dataset.v);else e.value=e.dataset.v;});}
function esc(v){return String(v).replace(/&/g,'&amp;').replace(/"/g,'&quot;').replace(/</g,'&lt;');}
function xmlOf(el){
  var s='<'+el.dataset.tag;
  el.querySelectorAll('[name]').forEach(function(i){if(i.closest('[data-tag]')!=el||i.type=='radio'&&!i.checked)return;
    s+=' '+i.name+'="'+esc(i.type=='checkbox'?(i.checked?1:0):i.type=='color'?i.value.substr(1).toUpperCase():i.value)+'"';});
  s+='>';
  el.querySelectorAll('[data-tag]').forEach(function(c){if(c.parentNode.closest('[data-tag]')==el)s+=xmlOf(c);});
  return s+'</'+el.dataset.tag+'>';
}
// Posts action a with the fields p to ChartAsynch.aspx; the builder page (showChart) and f get the <r> answer.
function chartPost(a,p,f){
  var x=new XMLHttpRequest(),t=document.querySelector('[name=__AntiCsrfToken]'),q='Action='+a+(t?'&__AntiCsrfToken='+encodeURIComponent(t.value):'');
  for(var k in p)q+='&'+k+'='+encodeURIComponent(p[k]);
  x.open('POST','ChartAsynch.aspx');x.setRequestHeader('Content-Type','application/x-www-form-urlencoded');
  x.onload=function(){var r=new DOMParser().parseFromString(x.responseText,'text/xml').documentElement;if(parent.showChart)parent.showChart(r);if(f)f(r);};
  x.send(q);
}
// Picker dialogs: copy the named fields of el into the dialog, and back on OK.
function dialog(url,el){window.dlgTarget=el;window.open(url,'dlg','width=420,height=360');}
function dlgCopy(from,to,load){from.querySelectorAll('[name]').forEach(function(i){var o=to.querySelector('[name="'+i.name+'"]');if(!o||load&&o.type=='hidden'||i.type=='radio'&&!i.checked)return;
  var v=i.type=='color'&&o.type!='color'?i.value.substr(1).toUpperCase():o.type=='color'&&i.value[0]!='#'?'#'+i.value:i.value;
  if(o.type=='radio')to.querySelectorAll('[name="'+i.name+'"]').forEach(function(r){r.checked=r.value==v;});else o.value=v;});}
function dlgLoad(){if(opener&&opener.dlgTarget)dlgCopy(opener.dlgTarget,document,1);}
function dlgOk(){var t=opener.dlgTarget;dlgCopy(document,t);t.dispatchEvent(new opener.Event('change',{bubbles:true}));close();}
// data-font="name|size|style|colour|align" and data-line="type|colour|size" become the fields of a font or a line.
function chartFields(){
  document.querySelectorAll('[data-font]').forEach(function(e){var v=e.dataset.font.split('|');
    ['n','sz','st','cr','al'].forEach(function(n,i){var h=e.appendChild(document.createElement('input'));h.type='hidden';h.name=n;h.value=v[i];});
    var b=e.appendChild(document.createElement('button'));b.type='button';b.textContent=v[0]+' '+v[1];b.onclick=function(){dialog('FontSelection.aspx',e);};
    e.onchange=function(){b.textContent=e.querySelector('[name=n]').value+' '+e.querySelector('[name=sz]').value;};});
  document.querySelectorAll('[data-line]').forEach(function(e){var v=e.dataset.line.split('|');
    e.insertAdjacentHTML('beforeend','<select name="st"><option value="0">-</option><option value="1">&#9472;</option><option value="2">- -</option><option value="3">&middot;&middot;</option></select><input type="color" name="cr" value="#'+v[1]+'"><input type="number" name="sz" min="1" max="9" style="width:3em" value="'+v[2]+'">');
    e.querySelector('select').value=v[0];});
  chartInit();
}
