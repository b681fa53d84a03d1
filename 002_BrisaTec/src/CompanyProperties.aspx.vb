' A web page that loads, saves or deletes one company record, choosing the action from the
' request. Page_Load picks the action, and one of LoadCompany, SaveCompany or DeleteCompany then
' builds a Company object from the request's id. The outcome is left in the protected fields
' m_MyCompany, m_nErrorId and m_strErrorDescription. A failed save falls back to LoadCompany, and
' a delete always leaves an id-0 Company behind.
Imports SyvonixCommon
Imports SyvonixUsers
Imports SyvonixSurvey
Imports SyvonixDAL

Public Class CompanyProperties
    Inherits System.Web.UI.Page
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Values follow declaration order, so a posted ActionId of 0, 1 or 2 becomes Load, Save or
    ''' Delete through the CInt cast in Page_Load.
    ''' </summary>
    Enum eActionId
        Load
        Save
        Delete
    End Enum

    Protected m_nActionId As eActionId = eActionId.Load
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()
    Protected m_MyCompany As Company = Nothing
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_strIsDisabled As String = String.Empty
    Protected m_MyTranslation As Translation = AppContext.GetTranslation()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' isDelete in the query string of a POST (the tree's, with the anti-forgery token) takes priority over any posted ActionId.
        If Request.QueryString("isDelete") <> "" And Request.HttpMethod = "POST" Then
            m_nActionId = eActionId.Delete
        End If

        ' ActionId is only read while the action is still Load, so the isDelete check above takes
        ' priority; a non-numeric ActionId makes CInt throw.
        If m_nActionId = eActionId.Load And Request.HttpMethod = "POST" And Request.Params("ActionId") <> "" Then
            m_nActionId = CInt(Request.Params("ActionId"))
        End If

        ' An ActionId outside 0 to 2 matches no case, so no method runs and m_MyCompany stays
        ' Nothing.
        Select Case m_nActionId
            Case eActionId.Load
                LoadCompany()
            Case eActionId.Save
                SaveCompany()
            Case eActionId.Delete
                DeleteCompany()

        End Select

    End Sub

    ''' <summary>
    ''' The nCompanyId parameter overrides the CompanyId query value. With neither present the id
    ''' stays 0, giving a new Company whose Name is set to the translated txtNew caption.
    ''' </summary>
    Private Sub LoadCompany()
        Dim nCompanyId As Integer = 0
        If Request.QueryString("CompanyId") <> "" Then
            nCompanyId = CInt(Request.QueryString("CompanyId"))
        End If
        If Request.Params("nCompanyId") <> "" Then
            nCompanyId = CInt(Request.Params("nCompanyId"))
        End If
        m_MyCompany = New Company(nCompanyId)

        If (m_MyCompany.Id = 0) Then
            m_MyCompany.Name = m_MyTranslation("txtNew")
        End If
    End Sub

    ''' <summary>
    ''' The id is resolved exactly as in LoadCompany, and Name is the only property the post
    ''' changes.
    ''' </summary>
    Private Sub SaveCompany()
        Dim nCompanyId As Integer = 0
        If Request.QueryString("CompanyId") <> "" Then
            nCompanyId = CInt(Request.QueryString("CompanyId"))
        End If
        If Request.Params("nCompanyId") <> "" Then
            nCompanyId = CInt(Request.Params("nCompanyId"))
        End If
        m_MyCompany = New Company(nCompanyId)

        With m_MyCompany
            'if company is a new one
            .Name = Request.Params("txtName")

            If .Save Then
                ' nCompanyId still holds the requested id, so 0 here means the save added a
                ' record, while .Id is the value written to the log, report and admin link below.
                If nCompanyId = 0 Then
                    csLog.Trace(csLog.eType.Infos, "Add new company '" & .Name & "'", "Add new company '" & .Name & "'", "BrisaTec.CompanyProperties.SaveCompany()")
                Else
                    csLog.Trace(csLog.eType.Infos, "Update company '" & .Name & "'", "Update company '" & .Name & "'", "BrisaTec.CompanyProperties.SaveCompany()")
                End If
                m_nErrorId = 0
                m_strErrorDescription = ""
                TraceInReport(csReportEvent.eEventType.SaveCompany, 0, .Id, 0, 0)
                ' Runs only after a successful add, not after an update.
                If nCompanyId = 0 Then
                    ' The admin link row pairs the creator (.CreatedBy) with the new company id
                    ' under item type 3.
                    Dim strSql As String = "INSERT INTO AV_Users_Admin (UserId, ItemId, ItemType) VALUES (" & CStr(.CreatedBy) & "," & CStr(.Id) & ",3)"
                    QueryFactory.GetQuery.Execute(strSql)
                End If
            Else
                ' On failure the error id is -1, and LoadCompany replaces m_MyCompany with a fresh
                ' Company for the same id, so the posted name is not kept in it.
                m_nErrorId = -1
                m_strErrorDescription = m_MyCompany.LastException.Message
                LoadCompany()
            End If
        End With
    End Sub

    Private Sub DeleteCompany()
        ' The id comes only from the CompanyId query value; an empty value makes CInt throw before
        ' Delete is attempted.
        Dim myCompany As Company = New Company(CInt(Request.QueryString("CompanyId")))

        If myCompany.Delete Then
            m_nErrorId = 0
            m_strErrorDescription = ""
            ' The name logged here is the one the object held in memory, read after Delete
            ' returned.
            csLog.Trace(csLog.eType.Infos, "Delete company '" & myCompany.Name & "'", "Delete company '" & myCompany.Name & "'", "BrisaTec.CompanyProperties.DeleteCompany()")
            TraceInReport(csReportEvent.eEventType.DeleteCompany, 0, myCompany.Id, 0, 0)
        Else
            m_nErrorId = -1
            m_strErrorDescription = myCompany.LastException.Message
        End If
        ' Reset to a Company for id 0 whether the delete succeeded or not, so the page no longer
        ' refers to the deleted record.
        m_MyCompany = New Company(0)

    End Sub

End Class
