// Client menus built by the script that csJSMenu emits: a MenuBar of MenuButtons, each opening a Menu of items.
function Menu(){this.items=[];}
Menu.prototype.cssFile='';
Menu.prototype.mouseHoverDisabled=false;
Menu.prototype.add=function(i){this.items.push(i);return i;};
Menu.open=[];Menu.groups={};
Menu.close=function(n){while(Menu.open.length>n)document.body.removeChild(Menu.open.pop());};
Menu.css=function(){var f=Menu.prototype.cssFile,l;if(f&&Menu.css.f!=f){Menu.css.f=f;l=document.createElement('link');l.rel='stylesheet';l.href=f;document.head.appendChild(l);}};
// Shows the menu at page position x,y; n is the level of a submenu (0 for a menu).
Menu.prototype.popup=function(x,y,n){
  n=n||0;Menu.close(n);Menu.css();
  var d=document.createElement('div');d.className='Menu';d.style.left=x+'px';d.style.top=y+'px';
  this.items.forEach(function(it){
    var r=d.appendChild(document.createElement('div'));
    if(it instanceof MenuSeparator){r.className='MenuSeparator';return;}
    r.className='MenuItem'+(it.disabled?' disabled':'');r.title=it.toolTip||'';
    r.innerHTML='<span class="MenuIcon">'+(it.icon?'<img src="'+it.icon+'">':it.checked?'&#10003;':'')+'</span>'+it.caption+
      (it.shortcut?'<span class="MenuShortcut">'+it.shortcut+'</span>':'')+(it.subMenu?'<span class="MenuArrow">&#9656;</span>':'');
    r.onmouseover=function(){Menu.close(n+1);if(it.subMenu&&!it.disabled){var b=r.getBoundingClientRect();it.subMenu.popup(b.right+scrollX,b.top+scrollY,n+1);}};
    r.onclick=function(){if(!it.disabled&&!it.subMenu){Menu.close(0);it.click();}};
  });
  Menu.open.push(document.body.appendChild(d));
};
function MenuBar(){this.items=[];}
MenuBar.prototype=new Menu();
// Draws the bar into el (default: the end of the page).
MenuBar.prototype.write=function(el){
  var bar=document.createElement('div'),self=this;bar.className='MenuBar';Menu.css();
  this.items.forEach(function(b){
    var s=bar.appendChild(document.createElement('span'));
    s.className='MenuButton'+(b.disabled?' disabled':'');s.innerHTML=b.caption;s.title=b.toolTip||'';
    function show(){var r=s.getBoundingClientRect();b.subMenu.popup(r.left+scrollX,r.bottom+scrollY);Menu.bar=s;}
    s.onclick=function(){if(b.disabled)return;if(!b.subMenu)b.click();else if(Menu.open.length&&Menu.bar==s)Menu.close(0);else show();};
    s.onmouseover=function(){if(b.subMenu&&!b.disabled&&Menu.open.length&&Menu.bar!=s&&!self.mouseHoverDisabled)show();};
  });
  (el||document.body).appendChild(bar);
};
// action: a function (or null) run with this = the item; subMenu: a Menu shown beside the item.
function MenuItem(caption,action,icon,subMenu){this.caption=caption;this.action=action;this.icon=icon;this.subMenu=subMenu;}
MenuItem.prototype.add=function(i){return(this.subMenu=this.subMenu||new Menu()).add(i);};
MenuItem.prototype.click=function(){if(typeof this.action=='function')this.action.call(this);};
function MenuButton(caption,menu){this.caption=caption;this.subMenu=menu;}
MenuButton.prototype=new MenuItem();
function MenuSeparator(){}
function CheckBoxMenuItem(caption,checked,action){this.caption=caption;this.checked=checked;this.action=action;}
CheckBoxMenuItem.prototype=new MenuItem();
CheckBoxMenuItem.prototype.click=function(){this.checked=!this.checked;MenuItem.prototype.click.call(this);};
function RadioButtonMenuItem(caption,checked,group,action){this.caption=caption;this.checked=checked;this.action=action;(Menu.groups[group]=Menu.groups[group]||[]).push(this);this.group=group;}
RadioButtonMenuItem.prototype=new MenuItem();
RadioButtonMenuItem.prototype.click=function(){Menu.groups[this.group].forEach(function(r){r.checked=false;});this.checked=true;MenuItem.prototype.click.call(this);};
// Toolbar arrow cell: opens the menu under the clicked cell.
function PopupSubMenuOf(m){var r=event.target.getBoundingClientRect();m.popup(r.left+scrollX,r.bottom+scrollY);}
document.addEventListener('mousedown',function(e){if(!e.target.closest('.Menu,.MenuBar'))Menu.close(0);});
window.addEventListener('blur',function(){Menu.close(0);});
// Lists and trees drawn from the XML list files the pages write (<ROOT><node id caption type [d]/>...</ROOT>), in el.
// o.child(node): URL of the node's children (a tree), or nothing; o.checked: ids shown with checked boxes (check boxes
// when given); o.open(node): double click; o.menu: Menu shown on right click; o.drop(node,target): drag and drop.
// o.sel is the selected node (n.p its parent node), o.selEl its row.
function XmlList(el,url,o,p){
  var x=new XMLHttpRequest();x.open('GET',url+'?'+Date.now());
  x.onload=function(){if(!x.responseXML)return;[].forEach.call(x.responseXML.getElementsByTagName('node'),function(n){
    n.p=p;var d=document.createElement('div'),r=document.createElement('span'),sub=document.createElement('div'),c=o.child&&o.child(n),t,k;
    if(c){t=document.createElement('a');t.textContent='+ ';t.href='#';d.appendChild(t);
      t.onclick=function(){if(!sub.loaded){sub.loaded=1;XmlList(sub,c,o,n);}else sub.hidden=!sub.hidden;t.textContent=sub.hidden?'+ ':'- ';return false;};}
    if(o.checked){k=document.createElement('input');k.type='checkbox';k.value=n.getAttribute('id');k.checked=o.checked.indexOf(k.value)>=0;d.appendChild(k);}
    r.textContent=n.getAttribute('caption');r.title=n.getAttribute('d')||'';r.draggable=!!o.drop;d.appendChild(r);sub.style.marginLeft='16px';d.appendChild(sub);
    function sel(){if(o.selEl)o.selEl.className='';o.sel=n;o.selEl=r;r.className='sel';}
    r.onclick=sel;r.ondblclick=function(){sel();if(o.open)o.open(n);};
    r.oncontextmenu=function(e){sel();if(o.menu)o.menu.popup(e.pageX,e.pageY);return false;};
    r.ondragstart=function(){o.drag=n;};r.ondragover=function(e){e.preventDefault();};r.ondrop=function(e){e.preventDefault();if(o.drop)o.drop(o.drag,n);};
    el.appendChild(d);});if(o.done)o.done();};
  x.send();
}
// The values of the checked boxes under el whose ids start with prefix, as "1;2;3".
function checkedIds(el,prefix){return [].filter.call(el.querySelectorAll('input[type=checkbox]:checked'),function(k){return k.value.indexOf(prefix)==0;}).map(function(k){return k.value.substr(prefix.length);}).join(';');}
// Plug-ins of the main screen (csMenu.AddMenuOfPlugIn). The main screen keeps PlugIn and PlugInHandler and assigns them into
// its frame p_wndMain (attach), again after each load of the frame. viewMode: 1 popup, 2 right frame, 3 main frame (the main
// screen has no right frame: both open in p_wndMain); popupType 0 standard, 1 modal, 2 modeless: all open with window.open.
function PlugIn(id,viewMode,alwaysReload,loadOnBackground,popupType,width,height,left,top,properties){
  this.id=id;this.viewMode=viewMode;this.alwaysReload=alwaysReload;this.loadOnBackground=loadOnBackground;this.popupType=popupType;
  this.width=width;this.height=height;this.left=left;this.top=top;this.properties=properties;}
var PlugInHandler={items:{},
  attach:function(w){w.PlugIn=PlugIn;w.PlugInHandler=PlugInHandler;},
  url:function(id){return new URL('PlugIns/PluginRedirection.aspx?PlugId='+id,location.href).href;},
  // LoadOnBackground: loads it at once in a hidden frame of the main screen.
  add:function(p){this.items[p.id]=p;if(p.loadOnBackground){var f=document.body.appendChild(document.createElement('iframe'));f.style.display='none';f.src=this.url(p.id);}},
  // Shows it; an open one is reused unless AlwaysReload.
  display:function(id){var p=this.items[id],u=this.url(id);
    if(p.viewMode!=1){if(p.alwaysReload||p_wndMain.location.href!=u)p_wndMain.location=u;return;}
    if(p.win&&!p.win.closed&&!p.alwaysReload){p.win.focus();return;}
    p.win=window.open(u,'PlugIn'+id,'width='+p.width+',height='+p.height+',left='+p.left+',top='+p.top+(p.properties?','+p.properties:''));}};
