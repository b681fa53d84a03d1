// Analysis dialogs: posts fields to an endpoint of the site and hands its answer (text, XML) to cb.
function ajax(url,fields,cb){
  var x=new XMLHttpRequest(),b=[],t=document.querySelector('input[name=__AntiCsrfToken]');if(t)fields.__AntiCsrfToken=t.value;
  for(var k in fields)b.push(encodeURIComponent(k)+'='+encodeURIComponent(fields[k]));
  x.open('POST',url,true);x.setRequestHeader('Content-Type','application/x-www-form-urlencoded');
  x.onload=function(){if(cb)cb(x.responseText,x.responseXML);};x.send(b.join('&'));
}
// The named fields of a form (checkboxes as true/false).
function fieldsOf(f,o){o=o||{};[].forEach.call(f.elements,function(e){if(!e.name)return;if(e.type=='checkbox')o[e.name]=e.checked;else if(e.type!='radio'||e.checked)o[e.name]=e.value;});return o;}
function fill(f,v){[].forEach.call(f.elements,function(e){if(!(e.name in v))return;if(e.type=='checkbox')e.checked=(v[e.name]+'')=='true';else e.value=v[e.name];});}
// Shows a script error: selects its characters in the textarea.
function showError(ta,start,len){if(len>0&&ta){ta.focus();ta.setSelectionRange(start,start+len);}}
