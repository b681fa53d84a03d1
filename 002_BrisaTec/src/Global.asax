<%@ Application Inherits="BrisaTec.Global" Language="C#" %>
