Imports SyvonixUsers
Imports Analysis
Imports Analysis.Common
Imports Analysis.UserData
Imports SyvonixCommon

Public Class SaveToPortFolio
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation()

    Protected m_nSurveyId As Integer
    Protected m_nRightToSave As Integer
    Protected m_arrOptions(4) As String

    Private MyUser As User = AppContext.GetUser()
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim MyRight As Right = AppContext.GetRight
        m_nRightToSave = MyRight.Analyse("Portfolio").Level
        If m_nRightToSave > 1 And MyUser.IsVirtual Then m_nRightToSave = 1

        m_nSurveyId = Request.Params("sry")
        LoadOptions()

    End Sub

#Region "Local Private Functions"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Load the Options for Portfolio
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub LoadOptions()
        m_arrOptions(1) = String.Empty
        m_arrOptions(2) = String.Empty
        m_arrOptions(3) = String.Empty
        m_arrOptions(4) = String.Empty

        Dim MyEnum As System.Collections.Generic.IEnumerator(Of IPortfolio) = PortfolioFactory.GetCollection(m_nSurveyId, MyUser).GetEnumerator
        While MyEnum.MoveNext
            With MyEnum.Current
                m_arrOptions(.ApplyTo) &= csFormatting.GetSelectOption(.Id, "..." & HttpUtility.HtmlEncode(.Name), False, " UserId=""" & .CreatedBy & """")
            End With
        End While
    End Sub


#End Region

End Class
