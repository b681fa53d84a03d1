Imports SyvonixCommon.Application
Imports System.IO
Imports System.Xml

Public Class LicenseAgreement
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    ''' <summary>
    ''' Holds the license markup that the page renders. It stays empty when LicenseAgreement.xml is
    ''' missing or has no usable entry.
    ''' </summary>
    Protected m_strLicenseText As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strFilePath As String = SyvonixCommon.AppContext.ApplicationPath & "LicenseAgreement.xml"
        If File.Exists(strFilePath) Then
            ' Load the XmlDocument with the XML.
            Dim xmlLicense As New XmlDocument()
            ' Setting XmlResolver to Nothing stops Load from fetching any DTD or external entity
            ' that the file refers to.
            xmlLicense.XmlResolver = Nothing
            xmlLicense.Load(strFilePath)

            Dim strDefaultLicenseText As String = String.Empty
            Dim nCountI As Integer = 0
            ' Only French (1036) gets its own culture. Every other LanguageId falls back to 2057,
            ' the same value that marks the default text.
            Dim nCultureId As Integer = 2057 '---By default English    

            If m_MyTranslation.LanguageId = 1036 Then _
                nCultureId = 1036   '---French

            ' Each child of the root that has an "lg" attribute is checked twice: lg=2057 supplies
            ' the fallback text and lg=nCultureId the chosen text. With duplicate lg values the
            ' last child wins, and a non-numeric lg makes CType throw.
            For nCountI = 0 To xmlLicense.DocumentElement.ChildNodes.Count - 1
                If Not IsNothing(xmlLicense.DocumentElement.ChildNodes(nCountI).Attributes("lg")) Then
                    If CType(xmlLicense.DocumentElement.ChildNodes(nCountI).Attributes("lg").Value, Integer) = 2057 Then
                        strDefaultLicenseText = xmlLicense.DocumentElement.ChildNodes(nCountI).InnerXml
                    End If

                    If CType(xmlLicense.DocumentElement.ChildNodes(nCountI).Attributes("lg").Value, Integer) = nCultureId Then _
                            m_strLicenseText = xmlLicense.DocumentElement.ChildNodes(nCountI).InnerXml
                End If
            Next

            ' Example: LanguageId 1036 with no lg="1036" entry leaves m_strLicenseText empty, so
            ' the English text is used.
            If m_strLicenseText = String.Empty Then m_strLicenseText = strDefaultLicenseText

            ' InnerXml is written out as HTML, so line breaks become <br/>. Only CRLF pairs are
            ' replaced; a lone LF stays as it is.
            m_strLicenseText = m_strLicenseText.Replace(vbCrLf, "<br/>")
        End If
    End Sub
End Class
