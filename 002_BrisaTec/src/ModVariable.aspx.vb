Imports SyvonixCommon
Imports SyvonixUsers
Imports SyvonixSurvey
Imports SyvonixDAL
Imports System.Web.UI.WebControls
Public Class ModVariable
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_nVariableId As Integer = 0
    Protected m_strCaption As String = String.Empty

    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance
    ''' <summary>
    ''' This holds the type the caller asked for in the Type parameter, while m_nVarType holds the
    ''' type actually stored for the variable.
    ''' </summary>
    Protected m_nType As eCalculatedQuestionType = eCalculatedQuestionType.Multiple
    Protected m_nVarType As eCalculatedQuestionType = eCalculatedQuestionType.Multiple
    Protected m_nApplyTo As Integer = 0
    Protected m_nLoopLevel As Integer = 0
    ''' <summary>
    ''' This is kept as the literal text "false" or "true" so the markup can write it straight into
    ''' client script.
    ''' </summary>
    Protected m_strIsDisabled As String = "false"
    Dim m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Protected m_strErrorMessage As String = String.Empty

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
        ScriptToolBar.IsCalculatedQuestion = True
        ScriptToolBar.IsClosed = True
        m_nType = CInt(Request.Params("Type"))
        ' A VarId of 0 opens a new variable with a translated default caption and type Multiple,
        ' and skips loading.
        If m_nVariableId = 0 Then
            m_nVarType = eCalculatedQuestionType.Multiple
            m_strCaption = m_MyTranslation.GetMyString("txtNew")
            Exit Sub
        End If
        LoadResponses()
    End Sub

    ''' <summary>
    ''' If the stored variable's type differs from the requested Type, only m_nVarType is set and
    ''' the caption, loop level and toolbar responses stay at their defaults, so the markup can
    ''' detect the mismatch by comparing m_nType with m_nVarType.
    ''' </summary>
    Private Sub LoadResponses()
        Dim MySurvey As SyvonixSurvey.ISurvey = SyvonixCommon.AppContext.GetSurvey
        Dim MyVariable As ICalculatedQuestion = CalculatedQuestionFactory.GetCalculatedQuestion(m_nVariableId, False)
        m_nVarType = MyVariable.Type
        If Not m_nType = m_nVarType Then
            Exit Sub
        End If
        m_nLoopLevel = MyVariable.LevelId
        ' Double quotes become &quot; so the name can sit inside a double-quoted attribute or
        ' string, for example My "A" becomes My &quot;A&quot;.
        m_strCaption = MyVariable.Name.Replace("""", "&quot;")
        m_nApplyTo = MyVariable.ApplyTo
        ' Editing is disabled for any user other than the variable's creator.
        If MyVariable.CreatedBy = m_MyUser.Id Or m_nVariableId = 0 Then
            m_strIsDisabled = "false"
        Else
            m_strIsDisabled = "true"
        End If

        ScriptToolBar.Responses = MyVariable.Responses
    End Sub

End Class
