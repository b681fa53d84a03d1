Imports SyvonixUsers
Imports SyvonixCommon
Imports System

Public Class AMainSelection
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    ''' <summary>
    ''' "//" marks a section as hidden. Page_Load replaces it with an empty string when the current
    ''' right allows that section, and nothing else in this code writes these fields.
    ''' </summary>
    Protected m_isShowUsers As String = "//"
    Protected m_isShowSurveys As String = "//"
    Protected m_isShowRights As String = "//"
    Protected m_isShowConfig As String = "//"
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance
    ''' <summary>
    ''' The current user's right is fetched once, when the page object is built. Every visibility
    ''' check below reads its Administration items by key.
    ''' </summary>
    Private m_MyRight As Right = AppContext.GetRight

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

        ' The Users entry follows only its own Administration item.
        If m_MyRight.Administration.Item("Users").Visible Then
            m_isShowUsers = String.Empty
        End If

        ' Rights management is visible for any user.
        m_isShowRights = String.Empty

        ' Configuration is one entry that stands for many admin screens, so it is shown when any
        ' one of them is visible.
        If IsConfigurationVisible() Then
            m_isShowConfig = String.Empty
        End If

        If m_MyRight.Administration.Item("Surveys").Visible Then
            m_isShowSurveys = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Returns True at the first visible Administration item in the list and False only when all
    ''' thirteen are hidden. For example, a right where only "Emails" is visible passes the first
    ''' eight checks and returns True at "Emails".
    ''' </summary>
    Private Function IsConfigurationVisible() As Boolean

        If m_MyRight.Administration.Item("Report").Visible Then Return True
        If m_MyRight.Administration.Item("Stats").Visible Then Return True
        If m_MyRight.Administration.Item("EventViewer").Visible Then Return True
        If m_MyRight.Administration.Item("Services").Visible Then Return True
        If m_MyRight.Administration.Item("Sessions").Visible Then Return True
        If m_MyRight.Administration.Item("Databases").Visible Then Return True
        If m_MyRight.Administration.Item("StorageLnk").Visible Then Return True
        If m_MyRight.Administration.Item("Languages").Visible Then Return True
        If m_MyRight.Administration.Item("Emails").Visible Then Return True
        If m_MyRight.Administration.Item("AdminScheduledTasks").Visible Then Return True
        If m_MyRight.Administration.Item("PlugIns").Visible Then Return True
        If m_MyRight.Administration.Item("Licence").Visible Then Return True
        If m_MyRight.Administration.Item("RecycleBin").Visible Then Return True

        Return False

    End Function

End Class
