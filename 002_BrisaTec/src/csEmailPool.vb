' Queues pairs of user and email template as "user_email" string keys, then sends them one at a
' time through the MailFactory mail sender, logging each result to a daily trace file and raising
' events. Add appends keys to an array and uses a hashtable to skip pairs that are already
' pending. StartEmailing rebuilds the pool and enters the SendEmail loop, which sends the key at
' the current index, blanks it and moves on. RefreshPool compacts the array by dropping blanked
' keys, reloads the users and resets the index, then either resumes sending or goes to Sleep.
Option Explicit On 
Option Strict On

Public Class csEmailPool

    Const LOG_DIR As String = "Logs\"
    ''' <summary>
    ''' WriteInLog replaces the [DATE] token with the current date, so a new trace file starts each
    ''' day.
    ''' </summary>
    Const LOG_FILE_NAME As String = "[DATE]_TraceEmail.xml" 'yyyyMMdd

#Region "Interface"

#Region "Event"

    Public Event OnSendSuccessfully()
    Public Event OnSendFailed(ByVal ErrorMessage As String)
    Public Event OnStart()
    Public Event OnSend(ByVal Email As SyvonixExchange.IMailTemplate, ByVal User As SyvonixUsers.User)
    Public Event OnRefresh()
    Public Event OnStopped()

#End Region

#Region "Methods"

    ''' <summary>
    ''' The array grows by one element for each new key. A pair already in the hashtable is ignored.
    ''' Once a pair has been sent it leaves the hashtable, so it can be queued again.
    ''' </summary>
    Public Sub Add(ByVal UserId As Integer, ByVal EmailId As Integer)
        Dim MyKey As String

        MyKey = GetKey(UserId, EmailId)
        If Not m_MyDuplicateControler.ContainsKey(MyKey) Then
            m_MyDuplicateControler.Add(MyKey, MyKey)
            ReDim Preserve m_arrKeys(m_nKeyCount)
            m_arrKeys(m_nKeyCount) = MyKey
            m_nKeyCount += 1
        End If
    End Sub
    ''' <summary>
    ''' Each element is converted with CInt, so every item must be convertible to an integer.
    ''' </summary>
    Public Sub Add(ByVal UserIds() As Object, ByVal EmailId As Integer)
        Dim I As Integer
        For I = 0 To UserIds.Length - 1
            Add(CInt(UserIds(I)), EmailId)
        Next
    End Sub
    ''' <summary>
    ''' While running, this only sets the state, and the SendEmail loop rebuilds and resumes at the
    ''' start of its next pass. Otherwise the rebuild happens now and the pool ends in Sleep.
    ''' </summary>
    Public Sub Refresh()
        If m_nState = eState.Running Then
            m_isStartAfterRefresh = True
            m_nState = eState.RefreshingPool
        Else
            m_isStartAfterRefresh = False
            m_nState = eState.RefreshingPool
            RefreshPool()
        End If

    End Sub
    Private Sub RefreshPool()
        WriteInLog(csLog.eType.Infos, "Refresh the pool of emails", "", "BrisaTec.csEmailPool.Refresh")
        'On charge tous les users
        m_MyUserCollection = New SyvonixUsers.UserCollection

        ' An empty array lets the copy below work when nothing has been added yet.
        If IsNothing(m_arrKeys) Then ReDim m_arrKeys(-1)
        Dim MyOldKeys(m_arrKeys.Length - 1) As String
        Dim I As Integer
        Dim MyCurrentKey As String

        '1) On reconstruit la pool
        Array.Copy(m_arrKeys, MyOldKeys, m_arrKeys.Length)
        Array.Clear(m_arrKeys, 0, m_arrKeys.Length)
        m_arrKeys = Nothing
        m_nKeyCount = 0
        m_MyDuplicateControler.Clear()
        ' Sent keys are dropped below, so the next key to send is always at index 0 after a
        ' rebuild.
        m_nLastestIndex = 0
        For I = 0 To MyOldKeys.Length - 1
            MyCurrentKey = MyOldKeys(I)
            ' A blank key marks an email that SendNextEmail has already handled.
            If MyCurrentKey <> "" And Not m_MyDuplicateControler.ContainsKey(MyCurrentKey) Then
                ReDim Preserve m_arrKeys(m_nKeyCount)
                m_arrKeys(m_nKeyCount) = MyCurrentKey
                m_MyDuplicateControler.Add(MyCurrentKey, MyCurrentKey)
                m_nKeyCount += 1
            End If
        Next

        RaiseEvent OnRefresh()

        ' Calling SendEmail here starts a nested send loop. A SendEmail caller leaves right after
        ' RefreshPool returns, so only the inner loop continues.
        If m_isStartAfterRefresh Then
            m_nState = eState.Running
            SendEmail()
        Else
            m_nState = eState.Sleep
        End If

    End Sub

    Public Sub StartEmailing()
        ' This guard prevents a second send loop from starting while one is already running.
        If m_nState = eState.Running Then Exit Sub

        RaiseEvent OnStart()
        csLog.Trace(csLog.eType.Infos, "Start emailing", "", "BrisaTec.csEmailPool.StartEmailing()")
        WriteInLog(csLog.eType.Infos, "Start emailing", "", "BrisaTec.csEmailPool.StartEmailing()")

        m_isStartAfterRefresh = True
        RefreshPool()

    End Sub

    Private Sub SendEmail()
        Dim MyCurrentKey As String
        Dim MyCurrentEmail As SyvonixExchange.IMailTemplate
        Dim MyCurrentUser As SyvonixUsers.User
        Dim MySuccessMessage As String
        Dim MyLogInfos As String
        Dim MyErrorMessage As String
        Dim MyLogErrorDescription As String
        Dim MyLogErMessage As String

        ' Each pass sends one key. The loop ends when the state is Sleep or when an exit path
        ' calls StopEmailing.
        Do
            If m_nState = eState.RefreshingPool Then
                m_isStartAfterRefresh = True
                RefreshPool()
                Exit Sub
            End If

            If IsNothing(m_arrKeys) = False Then
                ' Keys added during sending make the array longer, so the bound is checked again
                ' on every pass.
                If m_nLastestIndex >= m_arrKeys.Length Then
                    StopEmailing()
                    Exit Sub
                End If
            Else
                StopEmailing()
                Exit Sub
            End If
            m_nState = eState.Running

            MyCurrentKey = m_arrKeys(m_nLastestIndex)
            If MyCurrentKey = "" Then
                'Si ce dernier est vide c'est ques des traitements successifs 
                'sont en cours 
                StopEmailing()
                Exit Sub
            End If

            ' Users and Emails both parse the key at the current index. The user comes from the
            ' collection loaded at the last rebuild.
            MyCurrentUser = Me.Users(m_nLastestIndex)
            MyCurrentEmail = Me.Emails(m_nLastestIndex)

            RaiseEvent OnSend(Me.Emails(m_nLastestIndex), Me.Users(m_nLastestIndex))

            If m_MyEmailSender.Send(MyCurrentEmail, MyCurrentUser) Then
                MySuccessMessage = "Email '" & MyCurrentEmail.Name & "'  successfully sent to " & MyCurrentUser.Name
                MyLogInfos = MySuccessMessage & "{" & Me.Users(m_nLastestIndex).Email & "}"
                WriteInLog(csLog.eType.Infos, MySuccessMessage, MyLogInfos, "BrisaTec.csEmailPool.StartEmailing()")
                RaiseEvent OnSendSuccessfully()
            Else

                ' Used when the sender reports a failure but gives no exception.
                MyErrorMessage = "Unknown error"
                If IsNothing(m_MyEmailSender.LastException) = False Then
                    MyErrorMessage = m_MyEmailSender.LastException.Message
                End If

                MyLogErrorDescription = "Cannot send the email '" & MyCurrentEmail.Name & "' to " & _
                                        MyCurrentUser.Name

                MyLogErMessage = MyLogErrorDescription & "{" & MyCurrentUser.Email & "}" & vbCrLf & MyErrorMessage
                WriteInLog(csLog.eType.Warnings, MyLogErrorDescription, MyLogErMessage, _
                           "BrisaTec.csEmailPool.StartEmailing()")

                RaiseEvent OnSendFailed(MyErrorMessage)

            End If


            ' The key is blanked whether the send succeeded or failed, so a failed email is not
            ' retried.
            SendNextEmail()
        Loop While m_nState <> eState.Sleep

    End Sub

    Private Sub SendNextEmail()
        ' Leaving the hashtable makes the pair addable again. The blank makes RefreshPool drop it.
        m_MyDuplicateControler.Remove(m_arrKeys(m_nLastestIndex))
        m_arrKeys(m_nLastestIndex) = ""
        ' The index moves forward only while running, so in other states it stays on the blanked
        ' key.
        Select Case m_nState
            Case eState.Running
                m_nLastestIndex += 1
                ' The loop in SendEmail then sends the email at the new index.
            ' In Sleep no further email is sent; in RefreshingPool the loop in SendEmail does the
            ' rebuild.
            Case eState.Sleep
            Case eState.RefreshingPool
        End Select
    End Sub

    ''' <summary>
    ''' The rebuild drops sent keys and, because the flag is cleared, it does not re-enter
    ''' SendEmail. Sleep also ends a running SendEmail loop when this is called from one of its
    ''' event handlers.
    ''' </summary>
    Public Sub StopEmailing()
        m_isStartAfterRefresh = False
        RefreshPool()
        m_nState = eState.Sleep
        csLog.Trace(csLog.eType.Infos, "Stop emailing", "", "BrisaTec.csEmailPool.StopEmailing()")
        WriteInLog(csLog.eType.Infos, "Stop emailing", "", "BrisaTec.csEmailPool.StopEmailing()")

        RaiseEvent OnStopped()

    End Sub

    Private Sub WriteInLog(ByVal Type As csLog.eType, ByVal Title As String, ByVal Description As String, _
                            ByVal Source As String)
        Dim MyLogFile As String
        ' The path is the TracesDir setting, followed by "Logs\", then today's date as yyyyMMdd
        ' with "_TraceEmail.xml".
        MyLogFile = AppSettings.Item(AppSettings.eKey.TracesDir) & LOG_DIR & LOG_FILE_NAME.Replace("[DATE]", Format(Now, "yyyyMMdd"))
        csLog.Trace(MyLogFile, Type, Title, Description, Source)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Blanked keys are included in this count until the next rebuild.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer
        Get
            ItemCount = m_nKeyCount
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing before any key exists. An index outside the array throws.
    ''' </summary>
    Default ReadOnly Property Users(ByVal ItemIndex As Integer) As SyvonixUsers.User
        Get
            If IsNothing(m_MyUserCollection) Then Return Nothing
            If IsNothing(m_arrKeys) Then Return Nothing
            Return CType(m_MyUserCollection.GetObjectById(Me.GetUserId(m_arrKeys(ItemIndex))), SyvonixUsers.User)
        End Get
    End Property

    ''' <summary>
    ''' Loads the template through MailFactory on every read, using the email id parsed from the
    ''' key.
    ''' </summary>
    ReadOnly Property Emails(ByVal ItemIndex As Integer) As SyvonixExchange.IMailTemplate

        Get
            Dim MyEmailId As Integer
            If IsNothing(m_arrKeys) Then Return Nothing
            MyEmailId = GetEmailId(m_arrKeys(ItemIndex))
            Return SyvonixExchange.MailFactory.GetMailTemplate(MyEmailId)
        End Get

    End Property

    Public ReadOnly Property Status() As eState
        Get
            Return m_nState
        End Get
    End Property

#End Region

#End Region

#Region "Private"

#Region "Members"
    ''' <summary>
    ''' Holds keys in send order; a blank string marks a sent entry.
    ''' </summary>
    Private m_arrKeys() As String
    Private m_nKeyCount As Integer = 0
    ''' <summary>
    ''' Holds only keys that are still pending, with each key stored as both key and value.
    ''' </summary>
    Private m_MyDuplicateControler As New Hashtable
    Private m_MyUserCollection As New SyvonixUsers.UserCollection
    Private m_MyEmailSender As SyvonixExchange.IMailSender = SyvonixExchange.MailFactory.GetMailSender()
    Private m_isStartAfterRefresh As Boolean = False
    Private m_nState As eState = eState.Sleep
    ''' <summary>
    ''' Position in m_arrKeys of the next key to send.
    ''' </summary>
    Private m_nLastestIndex As Integer = 0
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
#End Region

#Region "Methods"
    Private Const KEY_SEPARATOR As String = "_"
    ''' <summary>
    ''' For example, user 12 and email 3 give "12_3". Splitting on "_" then yields 12 at USER_INDEX
    ''' and 3 at EMAIL_INDEX.
    ''' </summary>
    Private Function GetKey(ByVal UserId As Integer, ByVal EmailId As Integer) As String
        Return CStr(UserId) & KEY_SEPARATOR & CStr(EmailId)
    End Function
    Private Function GetEmailId(ByVal Key As String) As Integer
        Dim MyKeyInfos() As String = Key.Split(CChar(KEY_SEPARATOR))
        Return CInt(MyKeyInfos(EMAIL_INDEX))
    End Function
    Private Function GetUserId(ByVal Key As String) As Integer
        Dim MyKeyInfos() As String = Key.Split(CChar(KEY_SEPARATOR))
        Return CInt(MyKeyInfos(USER_INDEX))
    End Function
#End Region

#End Region

#Region "Types"
    Public Enum eState
        Sleep
        Running
        RefreshingPool
    End Enum
#End Region

#Region "Const"
    ''' <summary>
    ''' These positions match the order GetKey writes: the user id first, then the email id.
    ''' </summary>
    Private Const USER_INDEX As Integer = 0
    Private Const EMAIL_INDEX As Integer = 1
#End Region

End Class
