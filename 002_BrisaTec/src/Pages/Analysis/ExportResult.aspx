<%@ Page Language="C#" Inherits="BrisaTec.ExportResult" AutoEventWireup="false" %>
