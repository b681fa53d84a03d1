Imports SyvonixScripting
Imports SyvonixSurvey
Imports SyvonixCommon

Public Class AsynchSubPopulation
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_nSubPopulationId As Integer = 0
    Protected m_strSubPopulationName As String = String.Empty

    Protected m_nAction As eAction
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    ''' <summary>
    ''' Start offset and length of the failing part of the script. They are set only when
    ''' CompileScript reports ERROR_IN_SCRIPT; otherwise they stay 0.
    ''' </summary>
    Protected m_nErrorStart As Long = 0
    Protected m_nErrorLength As Long = 0

    Private m_MyUser As SyvonixUsers.User = AppContext.GetUser
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

    Public Enum eAction
        None = 0
        Save = 1
        Delete = 2
        Compile = 3
        CreatesTemporary = 4
    End Enum

    Public Enum eErrorType
        NO_ERROR = 0
        UNKNOWN_ERROR = -1
        ERROR_IN_SCRIPT = -2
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
        'Put user code to initialize the page here
        m_nAction = CType(Request.Params("Action"), eAction)
        ' Save and Delete change stored data, so they run only on a POST; any other method turns
        ' them into None and the page does nothing. Compile and CreatesTemporary run whatever the
        ' method. Both sides of each And/Or are evaluated, which is harmless here because they are
        ' plain comparisons.
        If Request.HttpMethod <> "POST" And (m_nAction = eAction.Save Or m_nAction = eAction.Delete) Then m_nAction = eAction.None

        ' Each action handler writes its outcome into the m_nErrorId, m_strErrorDescription and
        ' position fields, and the page markup reads them after Page_Load.
        Select Case m_nAction

            Case eAction.Save
                SaveSubPopulation()
            Case eAction.Compile
                CompileScript()
            Case eAction.Delete
                DeleteSubPopulation()
            Case eAction.CreatesTemporary
                CreatesTemporarySubPop()
        End Select

    End Sub

    ''' <summary>
    ''' Compiles the posted Script against the compiler for the posted SurveyId. On success it
    ''' returns the compiler's Result and puts it into the MsgInterviewsInSubPopulation text in
    ''' place of [q1]; for example, a Result of 42 gives a return of 42.0. On failure it returns -1,
    ''' which SaveSubPopulation uses as its stop signal.
    ''' </summary>
    Private Function CompileScript() As Double

        Dim eCompiler As IScriptCompiler = ScriptCompilerFactory.GetDefaultSyvonixScriptCompiler(Request.Params("SurveyId"))

        If eCompiler.Compile(Request.Params("Script")) Then
            m_strErrorDescription = m_MyTranslation.Item("MsgInterviewsInSubPopulation").Replace("[q1]", CStr(eCompiler.Result))
            m_nErrorId = eErrorType.NO_ERROR
            Return CDbl(eCompiler.Result)
        Else
            m_strErrorDescription = "Unknown error"
            m_nErrorId = eErrorType.UNKNOWN_ERROR
            ' The error stays UNKNOWN_ERROR unless the exception gives a positive Length. Only
            ' then is it a script error with a position, so a zero-length exception keeps just its
            ' message.
            If Not IsNothing(eCompiler.LastException) Then
                m_strErrorDescription = eCompiler.LastException.Message
                If eCompiler.LastException.Length > 0 Then
                    m_nErrorStart = eCompiler.LastException.Start
                    m_nErrorLength = eCompiler.LastException.Length
                    m_nErrorId = eErrorType.ERROR_IN_SCRIPT
                End If
            End If
        End If

        Return -1
    End Function


    ''' <summary>
    ''' Fills the sub-population held in WebCache under "SubPopulation" from the request fields and
    ''' saves it. That object must already be in the cache, because it is used without a null check.
    ''' If the save succeeds, it also stores the user's last editing choices.
    ''' </summary>
    Private Sub SaveSubPopulation()

        Dim eSubPopulation As ISubPopulation = CType(WebCache.GetValue("SubPopulation"), ISubPopulation)
        Dim nNoneInterview As Long = 0
        Dim eSubpopType As eSubPopulationType = CType(Request.Params("Type"), eSubPopulationType)
        Dim eSaveMethod As eSubPopulationSaveMethod = eSubPopulationSaveMethod.Save

        eSubPopulation.Type = eSubpopType
        eSubPopulation.Name = Request.Params("Caption")
        eSubPopulation.Description = Request.Params("Description")
        eSubPopulation.ApplyTo = CType(Request.Params("SaveLevel"), eApplyTo)
        eSubPopulation.SurveyId = Request.Params("SurveyId")

        If eSubpopType = eSubPopulationType.Script Then
            eSubPopulation.Script = Request.Params("Script")
            nNoneInterview = CompileScript()
            ' CompileScript has already filled in the error fields, so returning here leaves them
            ' for the page. The user preferences are not saved in this case.
            If nNoneInterview < 0 Then Exit Sub 'Error on Script not available to save
        Else
            ' Non-script sub-populations are defined by the three GUI logic operators. Script is
            ' cleared so that no earlier script text is saved with them.
            eSubPopulation.GUIDefinition.Logic12 = CType(Request.Params("nLogic12"), eSubPopulationLogic)
            eSubPopulation.GUIDefinition.Logic14 = CType(Request.Params("nLogic14"), eSubPopulationLogic)
            eSubPopulation.GUIDefinition.Logic34 = CType(Request.Params("nLogic34"), eSubPopulationLogic)
            eSubPopulation.Script = String.Empty
        End If

        ' A negative Id marks an object that has never been stored, such as a new one or a
        ' duplicate, so ForceInsert makes Save add a row instead of updating one.
        If eSubPopulation.Id < 0 Then
            eSaveMethod = eSubPopulationSaveMethod.ForceInsert 'Always INSERT when is a duplicate or new
        End If

        If (eSubPopulation.Save(eSaveMethod) = False) Then
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(eSubPopulation.LastException) Then
                m_strErrorDescription = eSubPopulation.LastException.Message
            End If
            m_nErrorId = eErrorType.UNKNOWN_ERROR
            Exit Sub
        End If

        m_nSubPopulationId = eSubPopulation.Id
        m_strSubPopulationName = eSubPopulation.Name
        m_strErrorDescription = String.Empty
        m_nErrorId = eErrorType.NO_ERROR
        ' A count of 0 keeps the message empty, even though CompileScript had already set one.
        ' Only a positive count gives the user the interview message.
        If nNoneInterview > 0 Then
            m_strErrorDescription = m_MyTranslation.Item("MsgInterviewsInSubPopulation").Replace("[q1]", nNoneInterview)
        End If

        ' The separator and line-break preferences change only for script mode.
        ' LastSubPopulationMode is saved for every type.
        Dim eUser As SyvonixUsers.User = AppContext.GetUser()
        eUser.LastSubPopulationMode = eSubpopType
        If eSubpopType = eSubPopulationType.Script Then
            eUser.LastKeywordSeparator = Request.Params("DefaultScriptSeparator")
            eUser.IsBreakLine = Request.Params("isUseBreakLine")
        End If
        eUser.Save()

    End Sub

    ''' <summary>
    ''' Deletes the same cached sub-population that SaveSubPopulation uses, and reports the outcome
    ''' through the same error fields.
    ''' </summary>
    Private Sub DeleteSubPopulation()
        Dim eSubPopulation As ISubPopulation = CType(WebCache.GetValue("SubPopulation"), ISubPopulation)

        If eSubPopulation.Delete = True Then
            m_nErrorId = eErrorType.NO_ERROR
            m_strErrorDescription = String.Empty
        Else
            m_nErrorId = eErrorType.UNKNOWN_ERROR
            m_strErrorDescription = "Unknown error"

            If Not IsNothing(eSubPopulation.LastException) Then
                m_strErrorDescription = eSubPopulation.LastException.Message
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replies with a bare XML fragment instead of the page markup. Response.Clear discards
    ''' anything already buffered, and Response.End stops the normal rendering. On failure the reply
    ''' is &lt;r c="0"&gt;message&lt;/r&gt;; on success it is &lt;r c="id"/&gt;.
    ''' </summary>
    Private Sub CreatesTemporarySubPop()

        Response.Clear()

        Dim nSurveyId As Integer = Request.Params("sry")
        Dim sName As String = Request.Params("n")
        Dim sScript As String = Request.Params("s")
        ' Loads the sub-population whose id is given in "sp". If the factory returns Nothing, a
        ' fresh one is created, so the same request handles both new and existing items.
        Dim eSubPop As ISubPopulation = SubPopulationFactory.GetSubPopulation(Request.Params("sp"), False)

        If IsNothing(eSubPop) Then
            eSubPop = SubPopulationFactory.GetSubPopulation()
        End If

        eSubPop.Name = sName
        eSubPop.Script = sScript
        eSubPop.SurveyId = nSurveyId
        ' Temporary sub-populations are always script-based and always apply to the selected
        ' survey, whatever the caller sends.
        eSubPop.Type = eSubPopulationType.Script
        eSubPop.ApplyTo = eApplyTo.The_Selected_Survey

        If eSubPop.Save(eSubPopulationSaveMethod.SaveTemporary) = False Then
            If Not IsNothing(eSubPop.LastException) Then
                Response.Write("<r c=""0"">" & Converter.HTMLEncode(eSubPop.LastException.Message) & "</r>")
            Else
                Response.Write("<r c=""0"">" & Converter.HTMLEncode("Unknwon error") & "</r>")
            End If
        Else
            Response.Write("<r c=""" & eSubPop.Id & """/>")
        End If

        Response.End()

    End Sub

End Class
