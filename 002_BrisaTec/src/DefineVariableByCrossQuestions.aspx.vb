Imports SyvonixCommon
Imports SyvonixSurvey

Public Class DefineVariableByCrossQuestions
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Both fields are set when the page object is constructed, and the empty Page_Load leaves all
    ''' rendering to the markup that reads them.
    ''' </summary>
    Protected m_MyTranslation As Translation = AppContext.GetTranslation

    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance
#Region " Web Form Designer Generated Code "

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

#End Region

End Class
