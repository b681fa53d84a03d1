#Region "Imports"

Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports SyvonixCommon
Imports SyvonixUsers
Imports SyvonixStyleSheet
Imports SyvonixDAL

#End Region

#Region "Examples"
Public Class ExampleStyle
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents MyResult As System.Web.UI.WebControls.Xml

    'REMARQUE : l'instruction suivante est requise par le Concepteur Web Form.
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_nTabStyleId As Integer = 1
    Protected m_strName As String = String.Empty
    Protected m_strFilePath As String = String.Empty
    Protected m_nAction As eAction = eAction.eLoadStyle
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty

    Private AppSettings As AppSettings = AppSettings.GetInstance
    Private m_MyUser As User = AppContext.GetUser
    Private m_MyTabStyle As ITabStyle = Nothing
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

    Public Enum eAction
        eLoadStyle
        eSaveStyle
        eDeleteStyle
    End Enum

    'NOTE: the following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.Params("TabStyleId") = String.Empty Then
            m_nTabStyleId = CInt(Request.Params("nTabStyleId"))
        Else
            m_nTabStyleId = CInt(Request.Params("TabStyleId"))
        End If

        If Request.HttpMethod = "POST" And Request.Params("Action") <> String.Empty Then
            m_nAction = CInt(Request.Params("Action"))
        End If

        If m_nTabStyleId <> 0 Then
            m_MyTabStyle = TabStyleFactory.GetTabStyle(m_nTabStyleId)
        Else
            m_MyTabStyle = TabStyleFactory.GetTabStyle
        End If

        Select Case m_nAction
            Case eAction.eSaveStyle
                SaveTabStyle()
            Case eAction.eDeleteStyle
                DeleteTabStyle()
            Case Else
                'Do nothing
        End Select

        'Parameters in the source url to define the xml source based on the language id
        Dim nLanguageId As Integer = eLanguageId.eng_uk
        If m_MyUser.LanguageId = eLanguageId.fra_fr Then
            nLanguageId = eLanguageId.fra_fr
        End If
        'Assign the good source to the xml control
        MyResult.DocumentSource = "ExampleStyle_" & nLanguageId & ".xml"
        MyResult.TransformSource = "../../../Styles/Xslt/StyleEditor.xslt"
        'Populate the css text
        m_strName = m_MyTabStyle.Name
        m_strFilePath = AppContext.GetTempFile(".css")
        Dim sw As New StreamWriter(m_strFilePath)
        sw.Write(m_MyTabStyle.Definition)
        sw.Close()
        m_strFilePath = "../../../" & AppContext.GetPathAsUrl(m_strFilePath)
    End Sub

    Private Sub SaveTabStyle()
        Dim Ts As ITabStyle = m_MyTabStyle
        Ts.ApplyTo = CInt(Request.Params("ApplyTo"))
        Ts.Definition = Request.Params("cssText")
        Ts.Name = Request.Params("StyleName")

        If m_MyTabStyle.Save() Then
            m_nTabStyleId = m_MyTabStyle.Id
        Else
            m_strErrorDescription = "Unknown"
            If Not IsNothing(m_MyTabStyle.LastException) Then
                m_strErrorDescription = m_MyTabStyle.LastException.Message
            End If
        End If
    End Sub

    Private Sub DeleteTabStyle()
        If m_MyTabStyle.Delete() Then
            m_MyTabStyle = TabStyleFactory.GetTabStyle(1)
            m_nTabStyleId = 1
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown"
            If Not IsNothing(m_MyTabStyle.LastException) Then
                m_strErrorDescription = m_MyTabStyle.LastException.Message
            End If
        End If
    End Sub
End Class
#End Region
