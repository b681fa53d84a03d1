Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SyvonixSurvey
Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixDAL.SyvonixDAL
Imports SyvonixUsers

Public Class NumVariable
    Inherits System.Web.UI.Page


    Protected m_nSurveyId As Integer
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nVariableId As Integer = 0
    Protected m_nType As Integer = 0
    Protected m_strCaption As String = String.Empty
    Protected m_nApplyTo As Integer = 0
    Protected m_nLoopLevel As Integer = 0
    Protected m_strIsDisabled As String = "false"
    Protected m_strErrorMessage As String = String.Empty
    Dim m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_nVariableId = CInt(Request.Params("VarId"))
        m_nSurveyId = CInt(Request.Params("SurveyId"))
        ScriptToolBar.IsCalculatedQuestion = True
        LoadVariableScript()
    End Sub

    ''' <summary>
    ''' VarId 0 means a new numeric variable, which gets a translated default caption and nothing
    ''' else.
    ''' </summary>
    Private Sub LoadVariableScript()
        If m_nVariableId = 0 Then
            m_nType = eCalculatedQuestionType.Numeric
            m_strCaption = m_MyTranslation.GetMyString("txtNew")
            Exit Sub
        End If
        Dim MyVariable As ICalculatedQuestion = CalculatedQuestionFactory.GetCalculatedQuestion(m_nVariableId, False)

        ' m_nType takes the stored type before the check, so a variable that is not Numeric still
        ' reports its own type while its caption, loop level, rights and script keep their
        ' defaults.
        m_nType = MyVariable.Type
        If m_nType = eCalculatedQuestionType.Numeric Then
            m_nLoopLevel = MyVariable.LevelId
            ' Editing stays enabled only for the user who created the variable; for everyone else
            ' the markup receives "true".
            If MyVariable.CreatedBy = m_MyUser.Id Or m_nVariableId = 0 Then
                m_strIsDisabled = "false"
            Else
                m_strIsDisabled = "true"
            End If
            m_nApplyTo = MyVariable.ApplyTo
            ' Quotes are escaped to &quot; so the name fits inside a double-quoted attribute or
            ' string in the markup.
            m_strCaption = MyVariable.Name.Replace("""", "&quot;")
            ' A numeric variable is a single global script, unlike the per-response scripts of the
            ' ModVariable page.
            ScriptToolBar.GlobalScript = MyVariable.Script
        End If

    End Sub

End Class
