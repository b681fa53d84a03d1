Imports System
Imports System.Collections
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports SyvonixUsers

''' <summary>
''' Shows a user's account form around a nested UserPasswordControl. The User,
''' IsActualPasswordRequired and RelUrlPathToRoot setters pass their values on to that child, so the
''' child must exist before they are assigned.
''' </summary>
Public Class UserAccountControl
    Inherits System.Web.UI.UserControl

#Region " Declarations "
    ''' <summary>
    ''' Setters in this class call into this child, which is where the password logic runs.
    ''' </summary>
    Protected WithEvents PasswordCtrl As UserPasswordControl

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_MyUser As SyvonixUsers.User = Nothing
    ''' <summary>
    ''' The default path climbs four folder levels, and RelUrlPathToRoot passes any new value on to
    ''' the child control.
    ''' </summary>
    Protected m_strPathToRoot As String = "../../../../"
    Protected m_strLanguageOption As String = String.Empty

    ''' <summary>
    ''' The two modes are stored as 0 and 1 and read back through PasswordMode.
    ''' </summary>
    Public Enum ePasswordMode
        InPopup = 0
        InForm
    End Enum
    Protected m_nPasswordMode As ePasswordMode = ePasswordMode.InPopup

    Protected m_isActualPassRequired As Boolean = False

    ''' <summary>Web app helper instance</summary>
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance
#End Region

#Region " Events "

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Rebuilds the language dropdown options, one per language in the factory collection, marking
    ''' as selected the one whose Id equals the user's LanguageId; m_MyUser must already be set.
    ''' </summary>
    Private Sub LoadLanguageOfUser()
        Dim myEnum As IEnumerator(Of SyvonixCommon.ILanguage) = SyvonixCommon.LanguageFactory.GetLanguageCollection.GetEnumerator
        ' The text is reset first, so calling this again replaces the options instead of adding
        ' duplicates.
        m_strLanguageOption = String.Empty
        Dim MyLanguage As SyvonixCommon.ILanguage
        While myEnum.MoveNext
            MyLanguage = myEnum.Current
            m_strLanguageOption &= csFormatting.GetSelectOption(CStr(MyLanguage.Id), MyLanguage.Name, MyLanguage.Id = m_MyUser.LanguageId, "")
            MyLanguage = Nothing
        End While
    End Sub
#End Region

#Region " Properties "

    Public Property User() As SyvonixUsers.User
        Get
            Return m_MyUser
        End Get
        Set(ByVal Value As SyvonixUsers.User)
            ' The order matters: the field is stored, the child derives its right and minimum
            ' strength from the same user, then the language options are built from that user.
            m_MyUser = Value
            PasswordCtrl.InitUser(m_MyUser)
            Me.LoadLanguageOfUser()
        End Set
    End Property

    Public Property PasswordMode() As ePasswordMode
        Get
            Return m_nPasswordMode
        End Get
        Set(ByVal Value As ePasswordMode)
            m_nPasswordMode = Value
        End Set
    End Property

    Public Property IsActualPasswordRequired() As Boolean
        Get
            Return m_isActualPassRequired
        End Get
        Set(ByVal Value As Boolean)
            m_isActualPassRequired = Value
            PasswordCtrl.IsActualPasswordRequired = Value
        End Set
    End Property
    ''' <summary>
    ''' Get or Set the relative url path to the root of the application
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property RelUrlPathToRoot() As String
        Get
            Return m_strPathToRoot
        End Get
        Set(ByVal Value As String)
            m_strPathToRoot = Value
            PasswordCtrl.RelUrlPathToRoot = Value
        End Set
    End Property

#End Region

End Class
