// Tabs of the configuration pages: the element id="tab<n>" shows while the menu item mnuTab<n> is checked.
function ManageTabWithMenu(){for(var i=0,d;(d=document.getElementById('tab'+i));i++)d.style.display=!window['mnuTab'+i]||window['mnuTab'+i].checked?'':'none';}
function SetAllTab(b){for(var i=0;window['mnuTab'+i];i++)window['mnuTab'+i].checked=b;ManageTabWithMenu();}
function OpenAllTab(){SetAllTab(true);}
function CloseAllTab(){SetAllTab(false);}
