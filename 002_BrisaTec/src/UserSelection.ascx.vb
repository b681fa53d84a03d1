Imports SyvonixCommon
Imports SyvonixCommon.AppContext
''' <summary>
''' User selection control. Users can modify only their own account
''' </summary>
''' <remarks></remarks>
Public Class UserSelection
    Inherits System.Web.UI.UserControl

#Region " Variables Declaration "

    ' Translation object
    Protected m_MyTranslation As Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strXmlPath As String = String.Empty

#End Region


#Region " Events "

    ''' <summary>
    ''' Load event function for this control
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Management of system users
        m_strXmlPath = "../../.." & SyvonixCommon.AppContext.GetPathAsUrl(mdUsefull.WriteXmlsOfCompanies("usrLst\", String.Empty, False))
    End Sub

#End Region

End Class
