Imports SyvonixCommon.AppContext
Imports SyvonixCommon
Public Class NumberFormatting
    Inherits System.Web.UI.UserControl

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation

    ''' <summary>
    ''' Both fields start empty, so reading Title or NameSuffix before any assignment gives an empty
    ''' string, never Nothing.
    ''' </summary>
    Protected m_strTitle As String = String.Empty
    Protected m_strSuffix As String = String.Empty

    ''' <summary>
    ''' Load does nothing, so the control's state comes only from what callers assign through the
    ''' Title and NameSuffix setters.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Public Property Title() As String
        Get
            Return Me.m_strTitle
        End Get
        Set(ByVal value As String)
            Me.m_strTitle = value
        End Set
    End Property

    Public Property NameSuffix() As String
        Get
            Return Me.m_strSuffix
        End Get
        Set(ByVal value As String)
            Me.m_strSuffix = value
        End Set
    End Property
End Class
