Imports SyvonixUsers
Imports SyvonixDAL

Public Class ReAssignData
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Translated strings for the title, description and prompt.
    ''' </summary>
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    ''' <summary>
    ''' Scope kind from "t": 0 a company, 1 a group, 2 a single user.
    ''' </summary>
    Protected m_nFiltredType As Integer = 0
    Protected m_nFiltredId As Integer = 0
    Protected m_strMessage As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    ''' <summary>
    ''' Reply to an asynch call: {0} is the code, {1} the message, e.g. &lt;r
    ''' c="1"&gt;text&lt;/r&gt;.
    ''' </summary>
    Private Const RESPONSE_FORMAT As String = "<r c=""{0}"">{1}</r>"

    ' a param with a response code
    ' 0 = OK
    ' 1 = Error

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents MyBaseline As VBaseline
    Protected WithEvents UsrSelection As UserSelection

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing "t" or "i" becomes 0 through CInt(Nothing).
        m_nFiltredType = CInt(Request.Params("t"))
        m_nFiltredId = CInt(Request.Params("i"))

        Dim bAsynch As Boolean = False
        ' Without a non-empty "asynch" the request is treated as a normal page view.
        If Request.Params("asynch") <> String.Empty Then
            bAsynch = SyvonixCommon.Converter.ToBoolean(Request.Params("asynch"))
        End If

        ' An asynch request only performs the reassignment and writes the short reply; otherwise
        ' the page is prepared for display.
        If bAsynch Then
            ProcessAsynch()
        Else
            MyBaseline.Title = m_MyTranslation("frmReAssignData")
            MyBaseline.Description = "<b>" & m_MyTranslation("lblIrreversibleOperation") & "</b>"

            Dim strTargetName As String = String.Empty

            ' A type outside 0–2 leaves the name empty in the prompt.
            If m_nFiltredType = 0 Then
                Dim oTarget As New Company(m_nFiltredId)
                strTargetName = oTarget.Name
            ElseIf m_nFiltredType = 1 Then
                Dim oTarget As New Group(m_nFiltredId)
                strTargetName = oTarget.Name
            ElseIf m_nFiltredType = 2 Then
                Dim oTarget As New User(m_nFiltredId)
                strTargetName = oTarget.Name
            End If

            ' The target's name fills the {0} placeholder of the translated prompt.
            m_strMessage = String.Format(m_MyTranslation("lblSelectUserToReAffectData"), strTargetName)
        End If
    End Sub

    Private Sub ProcessAsynch()
        ' Clears buffered output so the reply holds only the <r> element.
        Response.Clear()

        ' "tgt" is the id passed to ReAssignData for every user handled.
        Dim lTargetId As Integer = CInt(Request.Params("tgt"))

        Dim oUsers As UserCollection = Nothing

        ' A company or group loads its users and falls through to the loop. A single user is
        ' handled here, replies and returns.
        If m_nFiltredType = 0 Then
            Dim oCompany As New Company(m_nFiltredId)
            oCompany.LoadUsers()
            oUsers = oCompany.Users
        ElseIf m_nFiltredType = 1 Then
            Dim oGroup As New Group(m_nFiltredId)
            oGroup.LoadUsers()
            oUsers = oGroup.Users
        ElseIf m_nFiltredType = 2 Then
            Dim oUser As New User(m_nFiltredId)
            If oUser.ReAssignData(lTargetId) Then
                WriteSuccess()
            Else
                Dim strMessage As String = "Unknown error"
                If Not IsNothing(oUser.LastException) Then
                    strMessage = oUser.LastException.Message
                End If
                WriteError(strMessage)
            End If

            Return
        End If

        ' A type outside 0–2 leaves oUsers Nothing, so nothing is reassigned and code 0 is
        ' written.
        If Not IsNothing(oUsers) Then
            For i As Integer = 0 To oUsers.Count - 1
                ' Stops at the first failure. Users earlier in the list keep their reassignment,
                ' since nothing here reverses it.
                If Not oUsers(i).ReAssignData(lTargetId) Then
                    Dim strMessage As String = "Unknown error"
                    If Not IsNothing(oUsers(i).LastException) Then
                        strMessage = oUsers(i).LastException.Message
                    End If
                    WriteError(strMessage)
                    Return
                End If
            Next
        End If

        WriteSuccess()
    End Sub

    Private Sub WriteSuccess()
        Response.Write(String.Format(RESPONSE_FORMAT, 0, String.Empty))
        ' Response.End stops the request, so no page markup follows the reply.
        Response.End()
    End Sub

    Private Sub WriteError(ByVal Message As String)
        ' Encoding keeps characters such as < in the message from breaking the reply element.
        Response.Write(String.Format(RESPONSE_FORMAT, 1, SyvonixCommon.Converter.HTMLEncode(Message)))
        Response.End()
    End Sub
End Class
