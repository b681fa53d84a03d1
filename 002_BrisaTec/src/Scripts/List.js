// Lists drawn from the XML list files the pages write (<ROOT><node id caption type .../></ROOT>): a row an item,
// click selects, double click opens, right click pops up a menu; check:true draws a check box a row.
document.head.insertAdjacentHTML('beforeend','<style>.ListRow{padding:2px 4px;cursor:default;font:12px sans-serif}.ListSelected{background:#cde}</style>');
function List(url,el,o){
  var self=this;this.el=el;this.o=o||{};this.rows=[];this.selected=null;
  var x=new XMLHttpRequest();x.open('GET',url,false);x.send();
  var d=x.responseXML||new DOMParser().parseFromString(x.responseText.replace(/^\ufeff/,''),'text/xml');
  [].forEach.call(d.documentElement.getElementsByTagName('node'),function(n){self.add(n);});
  el.oncontextmenu=function(e){if(self.o.menu){self.o.menu.popup(e.pageX,e.pageY);}return false;};
}
List.prototype.add=function(n){
  var self=this,r=this.el.appendChild(document.createElement('div'));r.className='ListRow';r.node=n;
  r.innerHTML=(this.o.check?'<input type="checkbox" checked> ':'')+this.text(n);
  r.onmousedown=function(){self.select(r);};
  r.ondblclick=function(){if(self.o.open)self.o.open(n);};
  this.rows.push(r);return r;
};
List.prototype.text=function(n){var s=document.createElement('span');s.textContent=n.getAttribute('caption')+(this.o.extra?this.o.extra(n):'');return s.outerHTML;};
List.prototype.select=function(r){if(this.selected)this.selected.className='ListRow';this.selected=r;if(r)r.className='ListRow ListSelected';};
// The selected item's id, '' when none.
List.prototype.id=function(){return this.selected?this.selected.node.getAttribute('id'):'';};
List.prototype.checked=function(){return this.rows.filter(function(r){return r.firstChild.checked;});};
// Posts the fields to url (the anti-forgery field of the page's form goes along).
function post(url,fields){
  var f=document.createElement('form'),t=document.querySelector('input[name=__AntiCsrfToken]');f.method='post';f.action=url;
  if(t)fields.__AntiCsrfToken=t.value;
  for(var k in fields){var i=f.appendChild(document.createElement('input'));i.type='hidden';i.name=k;i.value=fields[k];}
  document.body.appendChild(f).submit();
}
