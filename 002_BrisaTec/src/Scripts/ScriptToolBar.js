// The script editor of ScriptToolBar.ascx: keywords, clipboard commands, compile, responses of a calculated question.
var m_arrScriptMod=[],m_nCurrentMod=-1,p_wndParent=window.parent||window;
function ed(){return document.getElementById('EditScript');}
function Drop(){}
function GetFocus(){}
function PopupMenu(){var e=window.event;if(typeof mnuRoot!='undefined')mnuRoot.popup(e.pageX,e.pageY);}
function InsertKeyWord(s){var t=ed(),a=t.selectionStart;t.value=t.value.substr(0,a)+s+t.value.substr(t.selectionEnd);t.selectionStart=t.selectionEnd=a+s.length;t.focus();SaveScriptInArray();}
function Cut(){Copy();Delete();}
function Copy(){var t=ed();window.clip=t.value.substring(t.selectionStart,t.selectionEnd);}
function Paste(){InsertKeyWord(window.clip||'');}
function Delete(){InsertKeyWord('');}
function SelectAll(){ed().select();}
function Compile(){if(typeof CompileScript=='function')CompileScript();}
function SaveScriptInArray(){if(m_nCurrentMod>=0)m_arrScriptMod[m_nCurrentMod]=ed().value;}
function GetModalityScript(td){SaveScriptInArray();[].forEach.call(document.querySelectorAll('[ModId]'),function(c){c.style.fontWeight='';});td.style.fontWeight='bold';m_nCurrentMod=+td.getAttribute('ModId');var t=ed();t.disabled=false;t.value=m_arrScriptMod[m_nCurrentMod]||'';if(window.event&&window.event.button==2&&typeof mnuModMgt!='undefined')mnuModMgt.popup(window.event.pageX,window.event.pageY);}
function AddNewMod(){var c=prompt('Caption','');if(!c)return;var i=m_nNextResponsesId++,tb=document.getElementById('ModList');m_arrScriptMod[i]='';tb.insertAdjacentHTML('beforeend','<tr><td id="TdMod_'+i+'" ModId="'+i+'" class="Item" onmousedown="GetModalityScript(this);">'+c.replace(/</g,'&lt;')+'</td></tr>');}
function RenameMod(){var td=document.getElementById('TdMod_'+m_nCurrentMod),c=td&&prompt('Caption',td.textContent);if(c)td.textContent=c;}
function DeleteMod(){var td=document.getElementById('TdMod_'+m_nCurrentMod);if(td){td.parentNode.parentNode.removeChild(td.parentNode);delete m_arrScriptMod[m_nCurrentMod];m_nCurrentMod=-1;ed().value='';}}
// The responses as the XML that Script.aspx reads: <r><m c="caption" s="script"/>...</r>.
function ResponsesXml(){SaveScriptInArray();var d=document.implementation.createDocument('','r',null);[].forEach.call(document.querySelectorAll('[ModId]'),function(td){var m=d.createElement('m');m.setAttribute('c',td.textContent);m.setAttribute('s',m_arrScriptMod[+td.getAttribute('ModId')]||'');d.documentElement.appendChild(m);});return new XMLSerializer().serializeToString(d);}
