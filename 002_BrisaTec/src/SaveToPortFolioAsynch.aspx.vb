Imports Analysis.Common
Imports Analysis.UserData
Imports SyvonixUsers
Imports Analysis.XTab
Imports Analysis
Imports SyvonixSurvey
Imports SyvonixCommon
Imports SyvonixAnalysis.LoadSaveStream

Imports SyvonixAnalysis
Imports SyvonixAnalysis.Common
Imports SyvonixAnalysis.ClientServer.Spreadsheet

Public Class SaveToPortFolioAsynch
    Inherits System.Web.UI.Page

#Region "Accessible Members"

#Region "Enumerations"

    ''' <summary>
    ''' Types of action
    ''' </summary>
    Enum eAction
        none
        ''' <summary>Save settings/Section for a portfolio</summary>
        save
        ''' <summary>Remove portfolio</summary>
        remove
    End Enum

#End Region

#End Region

#Region "Private members"
#End Region

#Region "Page Components"
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance


#Region "Sub classes"
#End Region

    Protected m_MyTranslation As Translation = AppContext.GetTranslation()

    ''' <summary>
    ''' Type of action needed.
    ''' </summary>
    Protected m_nAction As eAction = eAction.none
    Protected m_nSurveyId As Integer = 0
    Protected m_nFolderId As Integer = 0
    Protected m_nNewFolderId As Integer = 0
    Protected m_strFolderName As String = String.Empty
    Protected m_nApplyTo As Integer = 1

    ''' <summary>Error id after validation</summary>
    Protected m_nErrorId As Integer = 0
    ''' <summary>Error description after validation</summary>
    Protected m_strErrorDescription As String = String.Empty

#End Region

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

#Region "Event Handlers"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_nSurveyId = Request.Params("SurveyId")
        m_nFolderId = Request.Params("FolderId")
        m_strFolderName = Request.Params("FolderCaption")

        If Request.HttpMethod = "POST" And Request.Params("Action") <> String.Empty Then
            m_nAction = Request.Params("Action")
        End If

        'Not cancel so folder is change according to the contextual menu
        If Request.Params("ApplyTo") <> String.Empty Then
            m_nApplyTo = Request.Params("ApplyTo")
        End If

        ' Switch performing action 
        Select Case m_nAction
            Case eAction.save
                If m_nFolderId = 0 Then
                    Me.AddPortfolio()
                Else
                    Me.RenamePortfolio()
                End If
            Case eAction.remove
                Me.DeletePortfolio()
        End Select

    End Sub
#End Region

#Region "Local Private Functions"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Add a new portfolio for the current survey
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub AddPortfolio()
        Dim MyPort As IPortfolio = PortfolioFactory.GetPortfolio
        MyPort.Name = m_strFolderName
        MyPort.SurveyId = m_nSurveyId
        MyPort.ApplyTo = m_nApplyTo
        If IsAllowed(m_nApplyTo, AppContext.GetUserId()) AndAlso MyPort.Save() Then
            m_nNewFolderId = MyPort.Id
            m_nFolderId = m_nNewFolderId
            TraceInReport(csReportEvent.eEventType.SavePortFolio, m_nSurveyId, MyPort.Id, 0, 0)
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(MyPort.LastException) Then m_strErrorDescription = MyPort.LastException.Message
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Rename a portfolio
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub RenamePortfolio()
        Dim Port As IPortfolio = PortfolioFactory.GetPortfolio(m_nFolderId)
        Port.Name = m_strFolderName
        If IsAllowed(Port.ApplyTo, Port.CreatedBy) AndAlso Port.Save() Then
            m_nErrorId = 0
            m_strErrorDescription = String.Empty
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(Port.LastException) Then m_strErrorDescription = Port.LastException.Message
        End If
    End Sub
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Delete a portfolio
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub DeletePortfolio()
        Dim Port As IPortfolio = PortfolioFactory.GetPortfolio(m_nFolderId)
        If IsAllowed(Port.ApplyTo, Port.CreatedBy) AndAlso Port.Delete() Then
            TraceInReport(csReportEvent.eEventType.DeletePortFolio, m_nSurveyId, m_nFolderId, 0, 0)
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(Port.LastException) Then m_strErrorDescription = Port.LastException.Message
        End If

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Whether the user may save a portfolio of that owner at that level: his own, up to the level SaveToPortFolio offers him
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Shared Function IsAllowed(ByVal nApplyTo As Integer, ByVal nOwnerId As Integer) As Boolean
        Dim nRightToSave As Integer = AppContext.GetRight.Analyse("Portfolio").Level
        If nRightToSave > 1 And AppContext.GetUser.IsVirtual Then nRightToSave = 1
        Return nApplyTo <= nRightToSave And nOwnerId = AppContext.GetUserId()
    End Function
#End Region

End Class
