Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports SyvonixScripting

Partial Public Class CalculationScriptAsynch
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nAction As eAction = eAction.None
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_nErrorStart As Long = 0
    Protected m_nErrorLength As Long = 0

    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Private m_strScript As String = String.Empty

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    ''' <summary>
    ''' Error returned when launching calculation script
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum eErrorType
        ''' <summary>
        ''' No error
        ''' </summary>
        ''' <remarks></remarks>
        NO_ERROR = 0
        ''' <summary>
        ''' Unknown error occured
        ''' </summary>
        ''' <remarks></remarks>
        UNKNOWN_ERROR = -1
        ''' <summary>
        ''' Error in the script code
        ''' </summary>
        ''' <remarks></remarks>
        ERROR_IN_SCRIPT = -2
    End Enum

    ''' <summary>
    ''' Action to take
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum eAction
        ''' <summary>
        ''' No action
        ''' </summary>
        ''' <remarks></remarks>
        None = 0
        ''' <summary>
        ''' Save script
        ''' </summary>
        ''' <remarks></remarks>
        Save = 1
        ''' <summary>
        ''' Compile script
        ''' </summary>
        ''' <remarks></remarks>
        Compile = 2
    End Enum

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load
        m_nAction = CType(Request.Params("Action"), eAction)


        Select Case m_nAction
            Case eAction.Save, eAction.Compile
                CompileScript()
        End Select
    End Sub

    Private Sub CompileScript()
        Dim myCompiler As IScriptCompiler

        myCompiler = SyvonixScripting.ScriptCompilerFactory.GetDefaultSyvonixScriptCompiler(CInt(Request.Params("SurveyId")))

        If (myCompiler.Compile(Request.Params("Script")) = True) Then
            'Compilation sucessfull
            m_strErrorDescription = m_MyTranslation("MsgInterviewsInSubPopulation").Replace("[q1]", CStr(myCompiler.Result))
            m_nErrorId = eErrorType.NO_ERROR
        Else
            m_strErrorDescription = "Unknown error"
            m_nErrorId = eErrorType.UNKNOWN_ERROR
            If (Not IsNothing(myCompiler.LastException)) Then
                m_strErrorDescription = myCompiler.LastException.Message
                If (myCompiler.LastException.Length > 0) Then
                    m_nErrorStart = myCompiler.LastException.Start
                    m_nErrorLength = myCompiler.LastException.Length
                    m_nErrorId = eErrorType.ERROR_IN_SCRIPT
                End If
            End If
        End If
    End Sub


End Class
