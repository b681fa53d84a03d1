Imports System.Web
Imports SyvonixLogs
Imports SyvonixCommon
Imports SyvonixUsers
Imports SyvonixExchange

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    Private Sub Application_Start(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when the application is started

        AppContext.LoadDefaultContext("BrisaTec", True)
    End Sub


    Private Sub Global_PreRequestHandlerExecute(sender As Object, e As EventArgs) Handles Me.PreRequestHandlerExecute
        ' Better solution to check the CSRF in order to interfere with the request and no the page, because it's
        ' possible to catch the special request here and set the tokens. At this time, we're not ready with pages
        ' and cannot set the tokens.
        ' The token will be validate with all requests coming from SyvonixPost files.
        ' The first request comming from SyvonixPost files, will store the token because there's no validation (succed).
        ' If the request is a SyvonixPost request, validate if the token in the form and the literal string of the cookie
        ' are the same. If not, an HttpAntiForgeryException throw is thrown.
        ' Since this request doesn't pass through the page, prerequesthandler is better
        Dim fi As IO.FileInfo = New IO.FileInfo(Request.PhysicalPath)

        ' Every POST goes through the anti-forgery check except those to authentificate.aspx and
        ' paths with no file name.
        If (Request.HttpMethod.ToUpperInvariant = "POST" And Not fi.Name.ToLowerInvariant = "authentificate.aspx" And Not String.IsNullOrEmpty(fi.Name)) Then
            UserConnection.ValidateCSRF()
        End If

        ' Each handled request refreshes the session's activity time unless
        ' IsPageSendActivityRequest excludes its page.
        If IsPageSendActivityRequest(fi.Name) Then
            Dim SessionId As String = AppContext.GetSessionId()
            Dim cliSession As ISessionCom = SessionComFactory.GetClientSession()
            cliSession.SetActivity(SessionId)
        End If
    End Sub
    ''' <summary>
    ''' Returns False for the sign-in page, an empty name and the listed pages, so requests to them
    ''' leave the activity time unchanged. Names compare case-insensitively.
    ''' </summary>
    Private Function IsPageSendActivityRequest(FileName As String) As Boolean
        Dim strNameLow As String = FileName.ToLower()

        If (strNameLow = "Authentificate.aspx".ToLower() Or strNameLow = String.Empty) Then
            Return False
        End If

        If (strNameLow = "AsynchClientSession.aspx".ToLower()) Then
            Return False
        End If

        If (strNameLow = "ProfileIndex.aspx".ToLower()) Then
            Return False
        End If

        If (strNameLow = "PortviewerToc.aspx".ToLower()) Then
            Return False
        End If

        If (strNameLow = "SelProfileResultIndex.aspx".ToLower()) Then
            Return False
        End If

        If (strNameLow = "SessionsManagement.aspx".ToLower()) Then
            Return False
        End If

        Return True
    End Function

    Private Sub Application_Error(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when an error occurs

        Try
            ' Logging failures are swallowed so the transfer to PageError.htm still happens.
            Dim objError As Exception = Server.GetLastError()
            If Not IsNothing(objError) Then
                SyvonixLogs.LogEvent.AddEvent(objError)
            End If
        Catch
        End Try

        Dim strWhereToGo As String = "~/PageError.htm"
        Server.Transfer(strWhereToGo, False)

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when the session is started
        ' The web session lasts SessionTimeOut idle minutes (sessions management); the sign-in's own time-outs are AppContext's.
        Dim nTimeOut As Integer = Converter.ToInt(AppSettings.GetInstance()(AppSettings.eAJAXKey.SessionTimeOut))
        If nTimeOut > 0 Then Session.Timeout = nTimeOut
    End Sub

    Sub Application_BeginRequest(sender As Object, e As EventArgs) Handles Me.BeginRequest
        Dim strFile As String = Request.PhysicalPath.ToLowerInvariant().Replace("/", "\")

        ' Matched on the lowercased physical path with Windows separators. The administration
        ' folder needs a signed-in user holding the Administration right. Anything else gets 403
        ' and Response.End stops the request.
        If strFile.Contains("\administration\") Then
            Dim usr = AppContext.GetUser()

            If (IsNothing(usr)) Then
                Response.StatusCode = 403
                Response.StatusDescription = "Forbidden"
                Response.End()
            End If

            Dim usrRight As Right = AppContext.GetRight()

            If IsNothing(usrRight) OrElse Not usrRight.Administration("Administration").Visible Then
                Response.StatusCode = 403
                Response.StatusDescription = "Forbidden"
                Response.End()
            End If

        End If

        ' XML files answer 404 rather than 403 when no user is signed in. Those under
        ' serverresources or logs also need the Administration right.
        If strFile.EndsWith(".xml") Then

            Dim usr = AppContext.GetUser()

            If (IsNothing(usr)) Then
                Response.StatusCode = 404
                Response.StatusDescription = "File Not Found"
                Response.End()
            End If

            If strFile.Contains("\serverresources\") Or strFile.Contains("\logs\") Then
                Dim usrRight As Right = AppContext.GetRight()

                If IsNothing(usrRight) OrElse Not usrRight.Administration("Administration").Visible Then
                    Response.StatusCode = 404
                    Response.StatusDescription = "File Not Found"
                    Response.End()
                End If
            End If
        End If
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when the session ends
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Fires when the application ends
    End Sub

    Private components As System.ComponentModel.IContainer
End Class
