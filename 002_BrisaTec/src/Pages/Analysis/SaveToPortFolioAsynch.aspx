<%@ Page Language="C#" Inherits="BrisaTec.SaveToPortFolioAsynch" AutoEventWireup="false" %>
<!DOCTYPE html>
<html><body><form id="Form1" runat="server"><div id="r" data-action="<%= (int)m_nAction %>" data-survey="<%= m_nSurveyId %>" data-folder="<%= m_nFolderId %>" data-new="<%= m_nNewFolderId %>"
 data-apply="<%= m_nApplyTo %>" data-err="<%= m_nErrorId %>"><%= HttpUtility.HtmlEncode(m_strErrorDescription) %></div><%= HttpUtility.HtmlEncode(m_strFolderName) %></form></body></html>
