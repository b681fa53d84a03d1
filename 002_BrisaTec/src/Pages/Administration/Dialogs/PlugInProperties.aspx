<%@ Page Language="C#" Inherits="BrisaTec.PlugInProperties" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Baseline" Src="~/Baseline.ascx" %>
<html><head><script>
var plugInId = <%= m_nPlugInId %>;
function tab(name) { document.getElementById("ifrTab").src = "PlugInProperties" + name + ".aspx?PlugId=" + plugInId; }
function plugInSaved(id) { plugInId = id; if (window.opener) opener.location.reload(); }
</script></head><body onload="tab('General')"><uc:Baseline id="MyBaseline" runat="server" />
<a href="javascript:tab('General')">General</a> | <a href="javascript:tab('AccessMode')">Access</a> | <a href="javascript:tab('Parameters')">Parameters</a> | <a href="javascript:tab('Translation')">Translation</a>
<iframe id="ifrTab" style="width:100%;height:80%;border:0"></iframe>
</body></html>
