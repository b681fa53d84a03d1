// Draws the server tree (srvList/Servers.xml written by WriteXmlsOfServers) into el; a click opens page?srv=<id> in target.
function drawServers(dir,el,page,target){fetch(dir+'Servers.xml').then(function(r){return r.text();}).then(function(t){
  var doc=new DOMParser().parseFromString(t,'text/xml');
  (function add(node,ul){for(var s=node.firstElementChild;s;s=s.nextElementSibling){var li=ul.appendChild(document.createElement('li')),a=li.appendChild(document.createElement('a'));
    a.textContent=s.getAttribute('Name');a.href=page+'?srv='+s.getAttribute('Id');if(target)a.target=target;if(s.firstElementChild)add(s,li.appendChild(document.createElement('ul')));}})(doc.documentElement,el);});}
