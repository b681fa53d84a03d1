// The rows of LSWUControl: LSWUCtrl[key] keeps each row's value; check-box rows draw their XML list
// (List.js) into <key>Container; the host page sets LSWUCtrl.weightingDefault. LSWUCtrl.toXml() gives <root><x k="key" v="value"/>...</root>.
var LSWUCtrl={};
LSWUCtrl.add=function(k,isList,xml,value){
  var o=LSWUCtrl[k]={key:k,isList:isList,value:value,_setValue:function(el){o.value=el.value;},_drop:function(){},_mouseover:function(){},_mouseout:function(){}};
  if(isList&&xml)addEventListener('load',function(){var ids=(value+'').split(';');
    o.list=new List(xml,document.getElementById(k+'Container'),{check:true,menu:window['mnu'+k.charAt(0).toUpperCase()+k.slice(1)]});
    if(value!=='')o.list.rows.forEach(function(r){r.firstChild.checked=ids.indexOf(r.node.getAttribute('id'))>=0;});});
};
// The checked ids of a check-box row, ";"-separated.
LSWUCtrl.checked=function(k){return LSWUCtrl[k].list?LSWUCtrl[k].list.checked().map(function(r){return r.node.getAttribute('id');}).join(';'):'';};
LSWUCtrl.toXml=function(){
  var d=document.implementation.createDocument('','root',null);
  for(var k in LSWUCtrl){var o=LSWUCtrl[k];if(typeof o!='object')continue;
    var v=o.value,inh=document.getElementById('inh_'+k);
    if(k=='weighting')v=LSWUCtrl.weightingDefault+'|'+LSWUCtrl.checked(k);else if(k=='waves')v=LSWUCtrl.checked(k)+'|'+LSWUCtrl.checked(k);else if(o.isList)v=LSWUCtrl.checked(k);
    if(inh&&inh.checked)v='-9999';
    var x=d.createElement('x');x.setAttribute('k',k);x.setAttribute('v',v);d.documentElement.appendChild(x);}
  return d;
};
