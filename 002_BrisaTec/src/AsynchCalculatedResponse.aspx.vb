Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixExchange
Imports SyvonixProcess
Imports SyvonixSurvey
Imports SyvonixScripting

Partial Class AsynchCalculatedResponse
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles asynchronous requests that compile a calculated-response script and, when asked,
    ''' save it into a question held in the web cache. Page_Load copies the request parameters into
    ''' fields and dispatches on the act value. Compile runs CompileScript alone. Validate runs
    ''' ValidateForm, which calls CompileScript first and only on success finds or creates the
    ''' response and stores it. The result is left in the error id, description, start and length
    ''' fields, along with the entry code and the new-response flag.
    ''' </summary>
    Enum eAction
        None = 0
        Compile = 1
        Validate = 2
    End Enum

    Enum eErrorType
        NO_ERROR = 0
        UNKNOWN_ERROR = -1
        ERROR_IN_SCRIPT = -2
    End Enum

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Protected m_MyTranslation As Translation = AppContext.GetTranslation

    Protected m_nAction As eAction = eAction.None
    Protected m_nErrorId As eErrorType = eErrorType.NO_ERROR
    Protected m_strErrorDescription As String = "" 'String translated
    ''' <summary>
    ''' Start and length of the error span, set only when the compiler's exception reports a length
    ''' above 0; otherwise both stay 0.
    ''' </summary>
    Protected m_nErrorStart As Long = 0
    Protected m_nErrorLength As Long = 0

    Private m_strLocation As String = String.Empty
    Private m_strResponseCaption As String = String.Empty
    Private m_strQuestionKey As String = String.Empty

    Protected m_strEntryCode As String = String.Empty
    ''' <summary>
    ''' Set True only when ValidateForm creates a response; it chooses Add over Update and marks
    ''' m_strEntryCode as freshly generated.
    ''' </summary>
    Protected m_isNewResponse As Boolean = False
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

    Private m_strScript As String = String.Empty

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' An absent parameter yields Nothing, which VB string comparison treats as equal to
        ' String.Empty, so missing values keep the defaults. The act value is converted as a
        ' number (act=2 selects Validate), and a non-numeric value throws.
        If Request.Params("act") <> String.Empty Then m_nAction = CType(Request.Params("act"), eAction)
        If Request.Params("loc") <> String.Empty Then m_strLocation = Request.Params("loc")
        If Request.Params("n") <> String.Empty Then m_strResponseCaption = Request.Params("n")
        If Request.Params("k") <> String.Empty Then m_strQuestionKey = Request.Params("k")
        If Request.Params("eC") <> String.Empty Then m_strEntryCode = Request.Params("eC")
        If Request.Params("s") <> String.Empty Then m_strScript = Request.Params("s")

        ' Any other act, including the default 0, does nothing and leaves NO_ERROR.
        Select Case m_nAction
            Case eAction.Compile
                'Compile the script and notify about errors
                CompileScript()
            Case eAction.Validate
                'Compile the script. If compilation sucess then save in the question/response
                ValidateForm()
        End Select

    End Sub

    ''' <summary>
    ''' Reloads the question by key only to obtain its id for the compiler, then compiles the posted
    ''' script and records the outcome; it returns True only on a clean compile.
    ''' </summary>
    Private Function CompileScript() As Boolean
        Dim q As IQuestion
        q = QuestionFactory.GetQuestion()
        q.Key = m_strQuestionKey
        q.Refresh()
        Dim mySC As IScriptCompiler = ScriptCompilerFactory.GetCalculatedResponseCompiler(q.Id)

        If mySC.Compile(m_strScript) Then
            m_strErrorDescription = m_MyTranslation("MsgNoError")                  'No errors.
            m_nErrorId = eErrorType.NO_ERROR
            Return True
        Else
            m_strErrorDescription = "Unknown error"
            m_nErrorId = eErrorType.UNKNOWN_ERROR
            ' With no exception, the generic text stays. With an exception of length 0, its
            ' message is used but the id stays UNKNOWN_ERROR, because there is no span to mark.
            If Not IsNothing(mySC.LastException) Then
                m_strErrorDescription = mySC.LastException.Message
                If mySC.LastException.Length > 0 Then
                    'Send the start & length errors
                    m_nErrorStart = mySC.LastException.Start
                    m_nErrorLength = mySC.LastException.Length
                    m_nErrorId = eErrorType.ERROR_IN_SCRIPT
                End If
            End If

            Return False
        End If
    End Function

    Private Sub ValidateForm()

        ' Nothing is looked up or saved unless the script compiles, so a failed compile leaves the
        ' cached question untouched.
        If CompileScript() Then

            Dim qc As IQuestionCollection = CType(WebCache.GetValue(m_strLocation), IQuestionCollection)
            Dim q As IQuestion = If(IsNothing(qc), Nothing, qc.GetFromUniqueIdentifier(m_strQuestionKey))
            If IsNothing(q) Then
                m_strErrorDescription = "Unknown error"
                m_nErrorId = eErrorType.UNKNOWN_ERROR
                Exit Sub
            End If

            q.Refresh()

            Dim r As IResponse = Nothing
            If m_strEntryCode <> String.Empty Then
                r = q.Responses.GetFromUniqueIdentifier(m_strEntryCode)
            End If

            ' An empty entry code and one not found in the question both lead here, and the
            ' supplied code is replaced.
            If IsNothing(r) Then
                'Create the new response
                r = QuestionFactory.GetResponse
                ' Generated codes count down from -10000 until one is unused; if -10000 and -10001
                ' exist, the new response gets -10002.
                Dim i As Integer = -10000
                Do While Not IsNothing(q.Responses.GetFromUniqueIdentifier(CStr(i)))
                    'Find a new entrycode not used
                    i -= 1
                Loop
                m_strEntryCode = CStr(i)
                r.EntryCode = m_strEntryCode
                r.Type = eResponseType.rstCalculatedResponse
                m_isNewResponse = True
            End If

            r.Caption = m_strResponseCaption
            r.Script = m_strScript

            'Update
            If m_isNewResponse = False Then
                q.Responses.Update(r)
            Else
                q.Responses.Add(r)
            End If

            ' The question is written back into the collection and the collection is stored again
            ' under the same location key, so later reads of that key see the new caption and
            ' script.
            qc.Update(q)
            WebCache.SetValue(m_strLocation, qc)

        End If
    End Sub
End Class
