<%@ Page Language="C#" Inherits="BrisaTec.AdminSelUsersAsynch" AutoEventWireup="false" %>
