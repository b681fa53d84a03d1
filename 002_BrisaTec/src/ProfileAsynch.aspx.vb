Imports Analysis.XTab
Imports SyvonixCommon

''' <summary>
''' Runs a cross-tab built from the definition held in the web cache. It keeps the outcome in
''' protected fields that record any error and the result's input key.
''' </summary>
Public Class ProfileAsynch
    Inherits System.Web.UI.Page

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

#Region "Properties / Attributes"

    ''' <summary>
    ''' The action arrives as the numeric value of eAction, so "1" selects DoCrossTab.
    ''' </summary>
    Const PARAM_ACTION As String = "act"

    Protected m_MyTranslation As Translation = AppContext.GetTranslation()

    Protected m_nAction As eAction = eAction.None
    ''' <summary>
    ''' Stays 0 unless DoCrossTab fails, which sets it to -1 and fills m_strErrorDescription.
    ''' </summary>
    Protected m_nErrorId As Int32 = 0
    Protected m_strErrorDescription As String = String.Empty
    ''' <summary>
    ''' Set only after a successful run, to the input key of the results.
    ''' </summary>
    Protected m_strInputKey As String = String.Empty

    Private AppSettings As AppSettings = AppSettings.GetInstance()
    Private m_MyUser As SyvonixUsers.User = AppContext.GetUser()
    Private Const EXCEPTION_UNKNOWN As String = "Unknown error"

    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

#End Region

#Region "Methods"

    '-----------------------------------------------------------------------
    '
    '   Page Load
    '
    '-----------------------------------------------------------------------
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Page.EnableViewState = False

        If Request.Params(PARAM_ACTION) <> String.Empty Then
            ' CType turns the string into eAction through its integer value, so a non-numeric act
            ' parameter throws instead of leaving None.
            m_nAction = CType(Request.Params(PARAM_ACTION), eAction)
        End If

        Select Case m_nAction
            Case eAction.DoCrossTab
                DoCrossTab()
        End Select
    End Sub

    Private Sub DoCrossTab()
        Dim definition As IXTabDefinition = XTabFactory.GetDefinitionFromWebCache()

        If IsNothing(definition) Then
            m_strErrorDescription = "Cannot obtain the definition from web cache"
            m_nErrorId = -1

        Else
            ' The cross-tab is created from the cached definition and only run by Execute below.
            Dim crossTab As IXTab = XTabFactory.GetXTab(definition)

            If Not crossTab.Execute() Then
                m_nErrorId = -1
                ' Starts from the generic text and is replaced by the exception message when one
                ' exists.
                m_strErrorDescription = EXCEPTION_UNKNOWN

                If Not IsNothing(crossTab.LastException) Then
                    m_strErrorDescription = crossTab.LastException.Message
                End If

            Else
                Dim strDef As String

                ' The file name embeds the input key, so key "abc" gives "xDef~abc.bin" in the
                ' temp directory. That ties the saved definition to its results.
                strDef = AppContext.GetTempDirectory() & String.Format("xDef~{0}.bin", crossTab.Results.InputKey)

                XTabFactory.SaveDefinition(definition, strDef)

                m_strInputKey = crossTab.Results.InputKey
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' None is 0 and DoCrossTab is 1, matching the numbers expected in the act parameter.
    ''' </summary>
    Public Enum eAction
        None
        DoCrossTab
    End Enum

End Class
