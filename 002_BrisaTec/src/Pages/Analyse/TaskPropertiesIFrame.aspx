<%@ Page Language="C#" Inherits="BrisaTec.TaskPropertiesIFrame" AutoEventWireup="false" %>
<html><body><script>if (<%= (int)m_nAction %> == 1) parent.taskSaved(<%= m_nErrorId %>, "<%= HttpUtility.JavaScriptStringEncode(m_strErrorDescription) %>", <%= m_nTaskId %>);</script></body></html>
