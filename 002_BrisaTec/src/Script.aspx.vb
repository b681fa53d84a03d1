Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixDAL
Imports SyvonixUsers
Imports SyvonixScripting
Imports System.Xml


''' <summary>
''' The page handles Save and Compile requests for a calculated question and reports the outcome
''' only through its protected fields, which the response markup renders.
''' </summary>
Public Class AsynchVariable
    Inherits Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation


    ''' <summary>
    ''' This stays -1 unless a save succeeds, after which it holds the saved variable's Id.
    ''' </summary>
    Protected m_nVariableId As Integer = -1
    Protected m_nAction As eAction = eAction.None
    Protected m_nType As Integer = 0
    ''' <summary>
    ''' This counts the responses whose scripts compiled, before the first failure.
    ''' </summary>
    Protected m_nNumberOfMod As Integer = 0
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    ''' <summary>
    ''' The error start and length are set only when the compiler's exception reports a length above
    ''' zero, which allows the error span to be located within the script.
    ''' </summary>
    Protected m_nErrorStart As Long = 0
    Protected m_nErrorLength As Long = 0
    ''' <summary>
    ''' This is the zero-based index of the response whose script failed to compile.
    ''' </summary>
    Protected m_nErrorInMod As Integer = 0
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance
    ''' <summary>
    ''' These codes are written into m_nErrorId; ERROR_IN_SCRIPT means a position and length are
    ''' available.
    ''' </summary>
    Public Enum eErrorType
        NO_ERROR = 0
        UNKNOWN_ERROR = -1
        ERROR_IN_SCRIPT = -2

    End Enum
    Public Enum eAction
        None = 0
        Save = 1
        Delete = 2
        Compile = 3
    End Enum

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

        If Request.Params("Action") <> String.Empty Then
            m_nAction = CInt(Request.Params("Action"))
            ' A Save is downgraded to None unless the request is a POST, while Compile runs on any
            ' method.
            If Request.HttpMethod <> "POST" And m_nAction = eAction.Save Then m_nAction = eAction.None
        End If
        ' Any action other than Save or Compile falls through, leaving every result field at its
        ' default.
        Select Case m_nAction
            Case eAction.Save
                SaveVariable()
            Case eAction.Compile
                CompileScript()
        End Select
    End Sub

    ''' <summary>
    ''' When no question is passed in, one is built from the request; the compiler is created for
    ''' the survey named in the SurveyId parameter.
    ''' </summary>
    Private Function CompileScript(Optional ByVal MyCalculatedQuestion As ICalculatedQuestion = Nothing) As Boolean
        If IsNothing(MyCalculatedQuestion) Then
            MyCalculatedQuestion = GetCalculatedQuestion()
        End If
        Dim MyScriptCompiler As IScriptCompiler = ScriptCompilerFactory.GetDefaultSyvonixScriptCompiler(CInt(Request.Params("SurveyId")))

        If MyCalculatedQuestion.Type = eCalculatedQuestionType.Numeric Then
            If MyScriptCompiler.Compile(MyCalculatedQuestion.Script) Then
                ' The compiler's Result replaces the [q1] placeholder in the translated success
                ' message.
                m_strErrorDescription = m_MyTranslation.GetMyString("MsgInterviewsInNumVar").Replace("[q1]", CType(MyScriptCompiler.Result, String))
                m_nErrorId = eErrorType.NO_ERROR
                m_nNumberOfMod = 3 'Just to avoid the warning message
                Return True
            Else
                ' The generic error applies only if no exception is available; an exception with a
                ' positive length upgrades the code to ERROR_IN_SCRIPT and records where the error
                ' is.
                m_strErrorDescription = "Unknown error"
                m_nErrorId = eErrorType.UNKNOWN_ERROR
                If Not IsNothing(MyScriptCompiler.LastException) Then
                    m_strErrorDescription = MyScriptCompiler.LastException.Message
                    If MyScriptCompiler.LastException.Length > 0 Then
                        m_nErrorStart = MyScriptCompiler.LastException.Start
                        m_nErrorLength = MyScriptCompiler.LastException.Length
                        m_nErrorId = eErrorType.ERROR_IN_SCRIPT
                    End If
                End If
                Return False
            End If
        End If

        ' A question that is not Numeric and has no responses fails here without calling the
        ' compiler.
        If MyCalculatedQuestion.Responses.Count = 0 Then
            m_nErrorId = eErrorType.UNKNOWN_ERROR
            m_strErrorDescription = m_MyTranslation.GetMyString("errScript0")
            Return False
        End If

        Dim i As Integer = 0
        ' Responses compile in order, and each success appends one line joined by <br>; the first
        ' failure replaces the accumulated text with the error and stops, for example with
        ' responses A, B and C where B fails, m_nNumberOfMod is 1 and m_nErrorInMod is 1.
        For Each MyResponse As IResponseOfCalculatedQuestion In MyCalculatedQuestion.Responses
            If MyScriptCompiler.Compile(MyResponse.Script) Then
                Dim strError As String = m_MyTranslation.GetMyString("MsgInterviewsInModVar")
                strError = strError.Replace("[q1]", CType(MyScriptCompiler.Result, String))
                strError = strError.Replace("[q2]", MyResponse.Caption)
                m_strErrorDescription &= strError & "<br>"
                m_nNumberOfMod += 1
            Else
                m_strErrorDescription = "Unknown error"
                m_nErrorId = eErrorType.UNKNOWN_ERROR
                If Not IsNothing(MyScriptCompiler.LastException) Then
                    m_strErrorDescription = MyScriptCompiler.LastException.Message
                    If MyScriptCompiler.LastException.Length > 0 Then
                        m_nErrorStart = MyScriptCompiler.LastException.Start
                        m_nErrorLength = MyScriptCompiler.LastException.Length
                        m_nErrorId = eErrorType.ERROR_IN_SCRIPT
                    End If
                End If
                m_nErrorInMod = i
                Return False
            End If
            i += 1
        Next
        Return True
    End Function

    Private Sub SaveVariable()
        ' The question is rebuilt from the posted fields, so the save uses the submitted script
        ' and not the stored one.
        Dim MyVariable As ICalculatedQuestion = GetCalculatedQuestion()

        If CompileScript(MyVariable) Then
            ' Only its owner saves a calculated question, as NumVariable and ModVariable enable it
            If Not (MyVariable.CreatedBy = AppContext.GetUserId() Or MyVariable.Id = 0) OrElse MyVariable.Save = False Then
                m_strErrorDescription = "Unknown error"
                m_nErrorId = eErrorType.UNKNOWN_ERROR
                If Not IsNothing(MyVariable.LastException) Then
                    m_strErrorDescription = MyVariable.LastException.Message
                End If
            Else
                ' After a successful save this holds the Id the variable now has, including a
                ' newly assigned Id for a new variable.
                m_nVariableId = MyVariable.Id
                m_strErrorDescription = String.Empty
                m_nErrorId = eErrorType.NO_ERROR
            End If

            ' The user's separator and line-break preferences are saved whenever compilation
            ' succeeds, whether or not the variable itself was saved.
            Dim MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
            MyUser.LastKeywordSeparator = Request.Params("DefaultScriptSeparator")
            ' CBool throws if isUseBreakLine is not text that converts to a Boolean.
            MyUser.IsBreakLine = CBool(Request.Params("isUseBreakLine"))
            MyUser.Save()

        End If
    End Sub

    <CLSCompliant(False)> _
    Public Function GetCalculatedQuestion() As ICalculatedQuestion
        ' A VariableId of 0 creates a new empty question; any other value loads the stored one,
        ' whose fields are then overwritten from the request.
        Dim nVariableId As Integer = CInt(Request.Params("VariableId"))
        Dim MyVariable As ICalculatedQuestion = Nothing
        If nVariableId = 0 Then
            MyVariable = CalculatedQuestionFactory.GetCalculatedQuestion()
        Else
            MyVariable = CalculatedQuestionFactory.GetCalculatedQuestion(nVariableId, False)
        End If
        ' The Type is recorded here so the Compile path also reports the posted type.
        m_nType = CInt(Request.Params("Type"))
        With MyVariable
            .ApplyTo = CInt(Request.Params("SaveLevel"))
            .Name = Request.Params("Caption")
            ' The posted Type replaces the stored one and decides below whether Script is read as
            ' plain text or as XML.
            .Type = m_nType
            .LevelId = CInt(Request.Params("LoopLevel"))
            .SurveyId = CInt(Request.Params("SurveyId"))

            If .Type = eCalculatedQuestionType.Numeric Then
                .Script = Request.Params("Script")
            Else
                ' Clearing first means the posted responses replace any loaded responses instead
                ' of being added to them.
                .Responses.Clear()
                Dim strResponses As String = Request.Params("Script")
                Dim MyXmlDoc As New XmlDocument()
                ' With no resolver, LoadXml does not fetch external DTDs or entities that the
                ' posted XML refers to.
                MyXmlDoc.XmlResolver = Nothing
                MyXmlDoc.LoadXml(strResponses)
                Dim i As Integer = 0
                Dim myNode As XmlNode
                ' Each child of the root element becomes one response, with its c and s attribute
                ' values passed to GetResponse in that order; a child that lacks either attribute
                ' makes .Value fail on Nothing.
                For i = 0 To MyXmlDoc.DocumentElement.ChildNodes.Count - 1
                    myNode = MyXmlDoc.DocumentElement.ChildNodes.Item(i)
                    .Responses.Add(CalculatedQuestionFactory.GetResponse(myNode.Attributes("c").Value, myNode.Attributes("s").Value))
                Next
            End If
        End With
        Return MyVariable
    End Function

End Class
