'***************************************************************************************
' Namespace     :   BrisaTec 
' Class 	:	VBaseline
' Purpose   	:	Class for working with baseline
'***************************************************************************************
Public Class VBaseline
    Inherits System.Web.UI.UserControl

#Region "Variables"
    ''' <summary>
    ''' Read once in Page_Load, so values set after Load are not copied.
    ''' </summary>
    Public Title As String = ""
    Public Description As String = ""
    Public IconSrc As String = ""
    Protected m_strTitle As String = ""
    Protected m_strDescription As String = ""
    Protected m_strIconSrc As String = ""
    ''' <summary>
    ''' Holds a whole style attribute rather than a flag. Left empty, the icon area stays visible.
    ''' </summary>
    Protected m_strIsIconVisible As String = ""
#End Region

#Region " Web Form Designer Generated Code "
    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
#End Region

#Region "Inizializations of the Page and components"
'***************************************************************************
' Inizialization of components of current object
'***************************************************************************
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Required by the Web Form Designer
        InitializeComponent()
    End Sub


    '**************************************************************************
    'Inizialization of the Page and components
    '**************************************************************************
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Visibility of the icons on the page
        m_strTitle = Title
        m_strDescription = Description
        m_strIconSrc = IconSrc
        ' In VB, Nothing compares equal to "", so an unset IconSrc also hides the icon area.
        ' visibility:hidden keeps the area's space in the layout.
        If IconSrc = "" Then m_strIsIconVisible = "style=""visibility:hidden"""
    End Sub

#End Region

End Class
