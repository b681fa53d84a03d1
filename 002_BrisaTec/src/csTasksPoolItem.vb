' Represents a scheduled task held by a csTasksPool, extending csTasks with the day and time of
' its next run and an attempt counter that csTaskComparer and the mail body use. The constructor
' computes that slot. Execute dispatches on the task type to one private routine, stamps
' LatestStarting in AV_Tasks unless the run was started manually, and logs success. Most routines
' time their work and, when it succeeds, call SendEmail, which picks a mail template, fills task
' keywords into the recipient's translation and sends it. HasChange reloads the stored task to
' detect edits to its definition.
Imports SyvonixDAL


Partial Public Class csTasksPoolItem
    Inherits csTasks

    ''' <summary>
    ''' Set from outside; inside this class it is only read, to fill the attempts keyword of the
    ''' report mail.
    ''' </summary>
    Private m_nActualNumberOfAttempts As Integer = 0
    ''' <summary>
    ''' Time of day in the same numeric form as StartHour and mdUsefull.ToOATime; csTaskComparer
    ''' uses it to order tasks that share a day.
    ''' </summary>
    Private m_nHourOfExecution As Double = 0
    ''' <summary>
    ''' Holds only the day of the month, with no month or year, so ordering across a month boundary
    ''' compares these day numbers alone.
    ''' </summary>
    Private m_nDayOfExecution As Integer = 0
    Private m_MyPool As csTasksPool = Nothing
    ''' <summary>
    ''' Numeric codes accepted in the EmptyRecycleBin parameters. Groups through Languages take the
    ''' implicit values 2 to 6, and CleanRecycleBin acts only on Surveys, Users, Groups, Companies
    ''' and Rights.
    ''' </summary>
    Private Enum eBinType
        None = -1
        Surveys = 0
        Users = 1
        Groups
        Companies
        Rights
        PlugIns
        Languages
    End Enum

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()


    ''' <summary>
    ''' By default the next run is today at StartHour. A task repeating by Hour that already started
    ''' today is instead scheduled EveryValue minutes after LatestStarting: a start at 10:30 with
    ''' EveryValue 90 gives 12:00 today, while 23:30 plus 60 gives 00:30 with the day number of the
    ''' next day.
    ''' </summary>
    Public Sub New(ByVal TaskId As Integer, ByRef Pool As csTasksPool)
        MyBase.New(TaskId)
        m_MyPool = Pool
        m_nHourOfExecution = Me.StartHour
        m_nDayOfExecution = Now.Day
        If Me.EveryType = eEveryType.Hour And Me.LatestStarting.Day = Now.Day Then
            Dim d As Date = DateAdd(DateInterval.Minute, Me.EveryValue, Me.LatestStarting)
            m_nDayOfExecution = d.Day
            ' The time is rebuilt from its hour, minute and second, so any fraction of a second in
            ' LatestStarting is dropped.
            m_nHourOfExecution = mdUsefull.ToOATime(d.Hour & ":" & d.Minute & ":" & d.Second)
        End If
    End Sub

    Public Property ActualNumberOfAttempts() As Integer
        Get
            Return m_nActualNumberOfAttempts
        End Get
        Set(ByVal Value As Integer)
            m_nActualNumberOfAttempts = Value
        End Set
    End Property

    Public Property DayOfExecution() As Integer
        Get
            Return m_nDayOfExecution
        End Get
        Set(ByVal Value As Integer)
            m_nDayOfExecution = Value
        End Set
    End Property
    Public Property HourOfExecution() As Double
        Get
            Return m_nHourOfExecution
        End Get
        Set(ByVal Value As Double)
            m_nHourOfExecution = Value
        End Set
    End Property

    ''' <summary>
    ''' A type with no matching case counts as success without doing anything. When the run is not
    ''' manual, LatestStarting is written whatever the result, so a failed run is still recorded as
    ''' started.
    ''' </summary>
    Public Function Execute(Optional ByVal isStartManually As Boolean = False) As Boolean
        Dim isOK As Boolean = False

        Select Case Me.Type
            Case eType.BackupDatabase : isOK = ExecuteDBBackup()
            Case eType.SendFolder : isOK = ExecuteSendFolder()
            Case eType.SendEmail : isOK = ExecuteSendEmail()
            Case eType.StartProgram : isOK = ExecuteStartProgram()
            Case eType.DoIISReset : isOK = ExecuteIISReset()
            Case eType.ReloadSurvey : isOK = ExecuteReloadSurvey()
            Case eType.EmptyRecycleBin : isOK = CleanRecycleBin()
            Case eType.InvertAndReload : isOK = InvertAndReload()
            Case eType.GenerateSurveyStructure : isOK = GenerateSurveyStructure()
            Case Else : isOK = True
        End Select

        If Not isStartManually Then
            Dim sSql As String = ""
            ' The decimal comma is swapped for a dot so the OLE date is valid SQL under cultures
            ' that format doubles with a comma, e.g. 45000,5 becomes 45000.5.
            sSql = "Update AV_Tasks set LatestStarting=" & CStr(Now.ToOADate()).Replace(",", ".") & " where TaskId=" & Me.Id
            Dim Query As Query = QueryFactory.GetQuery()
            Query.Execute(sSql)
        End If

        If isOK Then
            csLog.Trace(csLog.eType.Infos, "Task '" & Me.Name & "' successfully done", "", "BrisaTec.csTasksPoolItem.Execute()")
        End If

        Return isOK
    End Function

    Private Function ExecuteDBBackup() As Boolean
        Dim dStart As Date = Now
        Dim sDbFullPath As String
        Dim BakName As String
        Dim oQuery As Query
        Dim sDbNames() As String

        Dim backupFolder As String = AppSettings(SyvonixCommon.AppSettings.eKey.APP_PATH) & "ServerResources\DbBackup\"
        CreateFolder(backupFolder)

        ' Parameters hold ";"-separated database file names, each resolved under BASES_PATH.
        sDbNames = Me.Parameters.Split(";")

        If sDbNames.Length = 0 Then
            Return True
        End If

        oQuery = SyvonixDAL.QueryFactory.GetQuery
        Dim isOK As Boolean = True
        For i As Integer = 0 To sDbNames.Length - 1
            sDbFullPath = AppSettings(SyvonixCommon.AppSettings.eKey.BASES_PATH) & sDbNames(i)
            ' An empty backup name marks the whole task as failed, but the loop goes on so the
            ' remaining databases are still backed up.
            BakName = SyvonixDAL.DbFile.DoBackup(sDbFullPath, backupFolder)
            If BakName = String.Empty Then
                isOK = False
            End If
            ' The array is reused to carry the backup file paths to SendEmail as attachments.
            ' Failed entries become empty strings, and SendEmail skips them because they fail its
            ' file-exists check.
            sDbNames(i) = BakName
        Next

        Dim dEnd As Date = Now
        If isOK Then
            SendEmail(dStart, dEnd, sDbNames) 'Send the email with all backup as attachments
        End If

        Return isOK
    End Function

    ''' <summary>
    ''' Empty parameters send the plain report with zero duration. Otherwise the parameters are
    ''' ";"-separated user ids handed to the mailing pool, and success means queued, not delivered.
    ''' </summary>
    Private Function ExecuteSendEmail() As Boolean
        Dim isOK As Boolean = False
        Dim sUserIds() As String
        If Me.Parameters = "" Then
            isOK = SendEmail(Now, Now)
        Else
            ' The user ids can only be queued when the owning pool has a mailing pool.
            If Not IsNothing(m_MyPool.MailingPool) Then
                sUserIds = Me.Parameters.Split(";")
                ' Recipients are added before Refresh and StartEmailing so that the started run
                ' includes them.
                m_MyPool.MailingPool.Add(sUserIds, Me.EmailId)
                m_MyPool.MailingPool.Refresh()
                m_MyPool.MailingPool.StartEmailing()
                isOK = True
            Else
                csLog.Trace(csLog.eType.Errors, "Cannot start the emailing", "Cannot start the emailing by the task", "BrisaTec.csTasksPoolItem.ExecuteSendEmail()")
                isOK = False
            End If
        End If

        Return isOK
    End Function
    ''' <summary>
    ''' Success is the result of starting the process. With isWaitEndOfProgram it also covers
    ''' waiting for the program within TimeOutInMs. Both a failed start and an exception are logged
    ''' and suppress the report mail.
    ''' </summary>
    Private Function ExecuteStartProgram() As Boolean
        Dim dStart As Date
        Dim dEnd As Date
        Dim isOK As Boolean = False
        Dim exProcess As SyvonixProcess.Process
        Dim nTimeOutInMs As Long

        dStart = Now

        Try
            nTimeOutInMs = Me.TimeOutInMs

            exProcess = New SyvonixProcess.Process()
            exProcess.FilePath = Me.ProgramPath
            exProcess.Parameters = Me.Parameters
            exProcess.IsWait = Me.isWaitEndOfProgram
            exProcess.TimeOut = Me.TimeOutInMs

            isOK = exProcess.Start()
            If Not isOK Then
                isOK = False
                If Not IsNothing(exProcess.LastException) Then
                    Dim err As New csError(exProcess.LastException, "", "")
                    err.TreatError(csLog.eType.Errors)
                Else
                    csLog.Trace(csLog.eType.Errors, "Cannot start process", "Unknown error", "BrisaTec.csTasksPoolItem.InvertAndReload()")
                End If
            End If
        Catch ex As Exception
            Dim err As New csError(ex, "BrisaTec.csTasksPoolItem.ExecuteStartProgram()", "Try to Start program")
            err.TreatError()
            isOK = False
        End Try

        dEnd = Now
        If isOK Then
            SendEmail(dStart, dEnd)
        End If

        Return isOK
    End Function
    ''' <summary>
    ''' Shell starts iisreset hidden and does not wait for it, so success only means it was
    ''' launched, and the reported duration covers only the launch.
    ''' </summary>
    Private Function ExecuteIISReset() As Boolean
        Dim dStart As Date
        Dim dEnd As Date
        Dim isOK As Boolean = False
        dStart = Now
        Try
            Shell("iisreset", AppWinStyle.Hide)
            isOK = True
        Catch ex As Exception
            Dim err As New csError(ex, "BrisaTec.csTasks.ExecuteIISReset()", "Try to do IIS reset")
            err.TreatError()
            isOK = False
        End Try
        dEnd = Now
        If isOK Then
            SendEmail(dStart, dEnd)
        End If

        Return isOK
    End Function
    Private Function ExecuteReloadSurvey() As Boolean
        Dim dStart As Date
        Dim dEnd As Date
        Dim isOK As Boolean = False
        dStart = Now
        Dim oSurvey As SyvonixSurvey.ISurvey
        ' If no survey is found, the method returns False without logging or mailing.
        oSurvey = SyvonixSurvey.SurveyFactory.GetSurvey(Me.SurveyId)
        If IsNothing(oSurvey) Then Return False
        isOK = oSurvey.Reload()
        If Not isOK Then
            Dim sErrorMessage As String = String.Empty
            If Not IsNothing(oSurvey.LastException) Then
                sErrorMessage = oSurvey.LastException.Message
            End If
            csLog.Trace(csLog.eType.Errors, "Cannot reload survey '" & oSurvey.Name & "'", sErrorMessage, "BrisaTec.csTasksPoolItem.InvertAndReload()")
        End If
        dEnd = Now
        If isOK Then
            SendEmail(dStart, dEnd)
        End If

        Return isOK
    End Function
    ''' <summary>
    ''' Picks the template id from the task type, overridden by the task's own EmailId when nonzero:
    ''' type 5 with task 0 gives 5, and type 5 with task 7 gives 7. With no id it returns True, so
    ''' tasks without a configured mail still count as successful. It returns False when the user's
    ''' language has no translation.
    ''' </summary>
    Private Function SendEmail(ByVal BeginDate As Date, ByVal EndDate As Date, Optional ByVal Attachments() As String = Nothing) As Boolean
        Dim nEmailId As Integer

        Dim tasktype As New BrisaTec.csTasksType(Me.Type)
        Dim user As SyvonixUsers.User
        nEmailId = 0
        If tasktype.EmailId <> 0 Then
            nEmailId = tasktype.EmailId
        End If
        If Me.EmailId <> 0 Then
            nEmailId = Me.EmailId
        End If
        If nEmailId <= 0 Then
            Return True
        End If
        If Me.UserId = 0 Then
            ' A task without a UserId mails user 1.
            user = New SyvonixUsers.User(1)
        Else
            user = New SyvonixUsers.User(Me.UserId)
        End If

        Dim mailtemplate As SyvonixExchange.IMailTemplate
        mailtemplate = SyvonixExchange.MailFactory.GetMailTemplate(nEmailId)
        Dim Translation As SyvonixExchange.IMailTemplateTranslation
        Translation = mailtemplate.Translations.GetFromUniqueIdentifier(CStr(user.LanguageId))
        If IsNothing(Translation) Then
            Return False
        End If

        ' Only attachments that exist on disk are kept, joined with ";". With none given, the
        ' translation's attachments are left unchanged.
        If Not IsNothing(Attachments) AndAlso Attachments.Length > 0 Then
            Dim sAttachFiles As String = String.Empty
            For i As Integer = 0 To Attachments.Length - 1
                If isFileExists(Attachments(i)) Then
                    If Not sAttachFiles = String.Empty Then
                        sAttachFiles = sAttachFiles & ";"
                    End If
                    sAttachFiles = sAttachFiles & Attachments(i)
                End If
            Next
            Translation.Attachments = sAttachFiles
        End If

        Dim callback As SyvonixScripting.IBrisaTecContext = New SyvonixScripting.BrisaTecContext()
        callback.User = user
        With Translation
            If Not Me.SurveyId = 0 Then
                callback.Survey = SyvonixSurvey.SurveyFactory.GetSurvey(Me.SurveyId)
            End If

            Dim strBody As String = Translation.Body
            ' Each placeholder has an English and a French keyword, and both are replaced so
            ' templates in either language are filled.
            strBody = strBody.Replace(Me.KEYWORD_TASKID_EN, CStr(Me.Id))
            strBody = strBody.Replace(Me.KEYWORD_TASKID_FR, CStr(Me.Id))

            strBody = strBody.Replace(Me.KEYWORD_TASKNAME_EN, Me.Name)
            strBody = strBody.Replace(Me.KEYWORD_TASKNAME_FR, Me.Name)

            strBody = strBody.Replace(Me.KEYWORD_TASKBEGIN_EN, mdUsefull.TransformDateToString(BeginDate, "dd/MM/yyyy HH:mm:ss"))
            strBody = strBody.Replace(Me.KEYWORD_TASKBEGIN_FR, mdUsefull.TransformDateToString(BeginDate, "dd/MM/yyyy HH:mm:ss"))

            strBody = strBody.Replace(Me.KEYWORD_TASKEND_EN, mdUsefull.TransformDateToString(EndDate, "dd/MM/yyyy HH:mm:ss"))
            strBody = strBody.Replace(Me.KEYWORD_TASKEND_FR, mdUsefull.TransformDateToString(EndDate, "dd/MM/yyyy HH:mm:ss"))

            ' Whole seconds between begin and end: 10:00:00 to 10:02:05 gives 125.
            Dim nProcessTimeInSeconds As Long = DateDiff(DateInterval.Second, BeginDate, EndDate)
            strBody = strBody.Replace(Me.KEYWORD_TASKTIME_EN, CStr(nProcessTimeInSeconds))
            strBody = strBody.Replace(Me.KEYWORD_TASKTIME_FR, CStr(nProcessTimeInSeconds))

            strBody = strBody.Replace(Me.KEYWORD_TASKATTEMPTS_EN, CStr(Me.ActualNumberOfAttempts))
            strBody = strBody.Replace(Me.KEYWORD_TASKATTEMPTS_FR, CStr(Me.ActualNumberOfAttempts))

            Translation.Body = strBody
        End With

        Dim mailSender As SyvonixExchange.IMailSender
        mailSender = SyvonixExchange.MailFactory.GetMailSender
        ' The filled translation is written back into the template before sending, so the sender
        ' uses the substituted body and attachments.
        mailtemplate.Translations.Update(Translation)
        Return mailSender.Send(mailtemplate, callback)

    End Function
    ''' <summary>
    ''' Parameters may mix numeric eBinType codes and names: "0;Right" cleans surveys and rights.
    ''' Users, groups and companies share one flag. The method always returns True and always sends
    ''' the report mail.
    ''' </summary>
    Private Function CleanRecycleBin() As Boolean
        Dim dStart As Date = Now
        Dim dEnd As Date
        Dim bCleanUsers As Boolean = False
        Dim bCleanRights As Boolean
        Dim bCleanSurveys As Boolean = False

        Dim sBinTypes() As String

        bCleanRights = False

        sBinTypes = Me.Parameters.Split(";")
        Dim i As Integer = 0
        For i = 0 To sBinTypes.Length - 1
            ' Numeric entries go through eBinType, and others are matched by exact, case-sensitive
            ' name. Unknown values are ignored.
            If SyvonixCommon.MathUsefull.IsNumber(sBinTypes(i)) Then
                Select Case CInt(sBinTypes(i))
                    Case eBinType.Surveys : bCleanSurveys = True
                    Case eBinType.Users, eBinType.Companies, eBinType.Groups : bCleanUsers = True
                    Case eBinType.Rights : bCleanRights = True
                End Select
            Else
                Select Case sBinTypes(i)
                    Case "Company", "Group", "User" : bCleanUsers = True
                    Case "Survey" : bCleanSurveys = True
                    Case "Right" : bCleanRights = True
                End Select
            End If
        Next

        Dim bins As New RecycleBin

        Dim nIndex As Integer = 0

        Dim sType As String
        For nIndex = 0 To bins.Count - 1
            ' Items are matched on the runtime class name of each recycle bin entry, which must
            ' equal the names tested below.
            sType = bins(nIndex).GetType().Name
            If sType = "Survey" And bCleanSurveys Then bins(nIndex).Remove()
            If sType = "Right" And bCleanRights Then bins(nIndex).Remove()
            If (sType = "User" Or sType = "Group" Or sType = "Company") And bCleanUsers Then bins(nIndex).Remove()

        Next
        dEnd = Now

        Me.SendEmail(dStart, dEnd)
        Return True

    End Function

    ''' <summary>
    ''' Runs DataInverter.exe from BIN_PATH and waits for it to finish, then reloads the survey. A
    ''' mail is sent only when both steps succeed.
    ''' </summary>
    Private Function InvertAndReload() As Boolean
        Dim dStart As Date
        Dim dEnd As Date
        Dim isOK As Boolean = False
        Dim sParameters As String
        Dim exProcess As SyvonixProcess.Process
        Dim oSurvey As SyvonixSurvey.ISurvey
        dStart = Now
        oSurvey = SyvonixSurvey.SurveyFactory.GetSurvey(Me.SurveyId)
        If IsNothing(oSurvey) Then Return False
        ' The survey's connection string is quoted because it may contain spaces or semicolons. It
        ' is followed by /invert and the numeric data type.
        sParameters = """" & oSurvey.DataSource.ConnectionString & """"
        sParameters = sParameters & " /invert /type:" & CInt(Me.DataTypeToInvertData)
        If Me.DataTypeToInvertData = eDataTypeToInvertData.SQL Then
            ' Only the SQL data type needs the target survey id and its quoted connection string.
            sParameters = sParameters & " /surveyId:" & Me.SurveyIdToInvertData & " /surveyConnection:""" & Me.ConnectionStringToInvertData & """"
        End If

        exProcess = New SyvonixProcess.Process()
        exProcess.FilePath = AppSettings(SyvonixCommon.AppSettings.eKey.BIN_PATH) & "DataInverter.exe"
        exProcess.Parameters = sParameters
        exProcess.IsAllowToSleep = False
        exProcess.IsWait = True
        ' A timeout that is not positive is passed as -1.
        If Me.TimeOutInMs > 0 Then
            exProcess.TimeOut = Me.TimeOutInMs
        Else
            exProcess.TimeOut = -1
        End If

        ' When the process fails to start, the survey is not reloaded.
        If Not exProcess.Start() Then
            isOK = False
            If Not IsNothing(exProcess.LastException) Then
                Dim err As New csError(exProcess.LastException, "", "")
                err.TreatError(csLog.eType.Errors)
            Else
                csLog.Trace(csLog.eType.Errors, "Cannot start process", "Unknown error", "BrisaTec.csTasksPoolItem.InvertAndReload()")
            End If
            Return False
        End If

        isOK = oSurvey.Reload()
        If Not isOK Then
            Dim sErrorMessage As String = String.Empty
            If Not IsNothing(oSurvey.LastException) Then
                sErrorMessage = oSurvey.LastException.Message
            End If
            csLog.Trace(csLog.eType.Errors, "Cannot reload survey '" & oSurvey.Name & "'", sErrorMessage, "BrisaTec.csTasksPoolItem.InvertAndReload()")
        End If

        dEnd = Now
        If isOK Then
            SendEmail(dStart, dEnd)
        End If

        Return isOK
    End Function

    Private Function GenerateSurveyStructure() As Boolean
        Dim dStart As Date
        Dim dEnd As Date
        Dim isOK As Boolean = False
        dStart = Now
        Dim oSurvey As SyvonixSurvey.ISurvey
        oSurvey = SyvonixSurvey.SurveyFactory.GetSurvey(Me.SurveyId)
        ' Unlike the reload routines, a missing survey is reported through csError before
        ' returning False.
        If IsNothing(oSurvey) Then
            Dim cErr As New csError(csError.eCustomError.eUNKNOWN, "BrisaTec.csTasksPoolItem.GenerateSurveyStructure()", "Cannot found the survey with id '" & Me.SurveyId & "'")
            cErr.TreatError()
            Return False
        End If
        Try
            Dim ss As New SyvonixSurvey.SurveyStructure(oSurvey.Id)
            ss.GenerateXml()
            ' A failure that generation records in LastException returns False without being
            ' logged here, while a thrown exception is logged below.
            If Not IsNothing(ss.LastException) Then
                Return False
            End If
            isOK = True
        Catch ex As Exception
            Dim err As New csError(ex, "BrisaTec.csTasksPoolItem.GenerateSurveyStructure()", "Try to generate the structure of survey '" & oSurvey.Name & "'")
            err.TreatError()
            Return False
        End Try

        If isOK Then
            dEnd = Now
            SendEmail(dStart, dEnd)
        End If

        Return isOK
    End Function

    ''' <summary>
    ''' Reloads the task from storage by Id and compares the definition fields one by one, so any
    ''' differing field makes the result True. LatestStarting, which Execute writes, and Name are
    ''' not compared, so a run alone does not register as a change.
    ''' </summary>
    Public Function HasChange() As Boolean
        Dim bHasChange As Boolean = False

        Dim task As New csTasks(Me.Id)
        With task
            If Not Me.Type = .Type Then bHasChange = True
            If Not Me.isDisabled = .isDisabled Then bHasChange = True
            If Not Me.EveryType = .EveryType Then bHasChange = True
            If Not Me.EveryValue = .EveryValue Then bHasChange = True
            If Not Me.StartHour = .StartHour Then bHasChange = True
            If Not Me.EmailId = .EmailId Then bHasChange = True
            If Not Me.SurveyId = .SurveyId Then bHasChange = True
            If Not Me.FolderId = .FolderId Then bHasChange = True
            If Not Me.FolderContentIds = .FolderContentIds Then bHasChange = True
            If Not Me.ProgramPath = .ProgramPath Then bHasChange = True
            If Not Me.isWaitEndOfProgram = .isWaitEndOfProgram Then bHasChange = True
            If Not Me.Parameters = .Parameters Then bHasChange = True
            If Not Me.TaskIdWhenFailed = .TaskIdWhenFailed Then bHasChange = True
            If Not Me.TaskIdWhenSuccess = .TaskIdWhenSuccess Then bHasChange = True
            If Not Me.TimeOutInMs = .TimeOutInMs Then bHasChange = True
            If Not Me.UserId = .UserId Then bHasChange = True
        End With

        Return bHasChange
    End Function
End Class
