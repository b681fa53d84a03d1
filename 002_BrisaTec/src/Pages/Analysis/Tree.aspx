<%@ Page Language="C#" Inherits="BrisaTec.AsynchTreeView" AutoEventWireup="false" %><form id="form1" runat="server"></form>
