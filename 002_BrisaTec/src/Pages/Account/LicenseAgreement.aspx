<%@ Page Language="C#" Inherits="BrisaTec.LicenseAgreement" AutoEventWireup="false" %>
<div class="licenseAgreement"><%= m_strLicenseText %></div>
