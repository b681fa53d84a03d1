<%@ Page Language="C#" Inherits="BrisaTec.AsynchProfileSettings" AutoEventWireup="false" %>
<form id="form1" runat="server"></form>
