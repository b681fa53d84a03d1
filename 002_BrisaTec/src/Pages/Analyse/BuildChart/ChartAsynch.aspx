<%@ Page Language="C#" Inherits="BrisaTec.ChartAsynch" AutoEventWireup="false" ValidateRequest="false" %>
