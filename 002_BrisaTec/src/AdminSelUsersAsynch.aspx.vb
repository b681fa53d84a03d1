Option Strict On
Option Explicit On
Option Compare Binary

Imports System.Web
Imports SyvonixCommon
Imports SyvonixUsers

''' <summary>
''' Handles drag and drop moves in the user tree without returning any content; the numeric "Action"
''' field chooses between moving a user and moving a group.
''' </summary>
Public Class AdminSelUsersAsynch
    Inherits System.Web.UI.Page

    Public Enum eAction
        eNone = 0
        eMoveUser = 1
        eMoveGroup = 2
    End Enum

    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()


    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim nAction As eAction = eAction.eNone

        If Me.Request.Params("Action") <> "" Then

            nAction = CType(Me.Request.Params("Action"), eAction)

            Select Case nAction

                Case eAction.eNone
                    Exit Sub

                Case eAction.eMoveUser
                    Me.MoveUser()
                    Exit Sub

                Case eAction.eMoveGroup
                    Me.MoveGroup()
                    Exit Sub


            End Select

        End If

    End Sub

    ''' <summary>
    ''' The user takes both the destination group's id and that group's company, so the two stay
    ''' consistent.
    ''' </summary>
    Private Sub MoveUser()

        Dim nUserId As Integer = CType(Me.Request.Params("ElementId"), Integer)
        Dim nDestId As Integer = CType(Me.Request.Params("DestId"), Integer)

        Dim oUser As New User(nUserId)

        Dim oGroup As New SyvonixUsers.Group(nDestId)
        oUser.GroupId = oGroup.Id
        oUser.CompanyId = oGroup.CompanyId
        oUser.Save()

    End Sub

    ''' <summary>
    ''' DestId here is a company id; each user in the group is moved to that company and saved
    ''' before the group itself is saved.
    ''' </summary>
    Private Sub MoveGroup()
        Dim nGroupId As Integer = CType(Me.Request.Params("ElementId"), Integer)
        Dim oGroup As New SyvonixUsers.Group(nGroupId)
        Dim nDestId As Integer = CType(Me.Request.Params("DestId"), Integer)

        ' Users must be loaded first, or the loop below would have nothing to update.
        oGroup.LoadUsers()

        Dim nIdx As Integer
        For nIdx = 0 To oGroup.Users.Count - 1

            oGroup.Users(nIdx).CompanyId = nDestId
            oGroup.Users(nIdx).Save()

        Next nIdx

        oGroup.CompanyId = nDestId
        oGroup.Save()

    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#End Region

End Class
