' Loads, edits, saves and deletes one scheduled task held as a row of AV_Tasks. The constructor
' that takes an id reads the row into private fields. For InvertAndReload tasks it then splits
' Parameters, and it disables the task when its survey is deleted or can't be found. Callers
' change fields through the properties and call Save, which inserts when the id is 0 and updates
' otherwise. Save and Delete return False on failure and leave a csError for GetError. Tasks chain
' to each other through the success and failure task ids, and Delete clears those ids in other
' rows.
Imports SyvonixDAL
Imports SyvonixSurvey
Imports SyvonixUsers
Imports SyvonixSecurity.XSS
Imports SyvonixCommon

Public Class csTasks
    ''' <summary>
    ''' Values are stored as integers in the Type column: None is 0 and the rest count up from 1 to
    ''' 9 in the listed order, so reordering or inserting a member changes what existing rows mean.
    ''' </summary>
    Public Enum eType
        None = 0
        BackupDatabase
        SendFolder
        SendEmail
        StartProgram
        DoIISReset
        ReloadSurvey
        EmptyRecycleBin
        InvertAndReload     'invert the questions in a survey
        GenerateSurveyStructure
    End Enum
    ''' <summary>
    ''' Stored as an integer in the EveryType column, None as 0 and Month to Hour as 1 to 4 in the
    ''' listed order; EveryValue is saved beside it.
    ''' </summary>
    Public Enum eEveryType
        None = 0
        Month
        Week
        Day
        Hour
    End Enum
    'seperated by # : first index={DataTypeToInvertData} then {SurveyId} then {ConnectionString} 
    Public Enum eDataTypeToInvertData
        ''' <summary>
        ''' The number written in the first '#' field of Parameters; InitTask reads the survey id
        ''' and connection string only when this field is 4 (SQL).
        ''' </summary>
        QES = 0
        SQL = 4
    End Enum
    Public Const PARAM_TASK_ID As String = "taskId"

    ''' <summary>
    ''' Equals the count of eType members after None.
    ''' </summary>
    Public Const NUMBER_OF_TASK_TYPE As Integer = 9

    ''' <summary>
    ''' Each keyword comes as an English and a French token, both wrapped in double question marks.
    ''' </summary>
    Public Const KEYWORD_TASKID_EN As String = "??Task:Id??"
    Public Const KEYWORD_TASKID_FR As String = "??Tache:Id??"
    Public Const KEYWORD_TASKNAME_EN As String = "??Task:Name??"
    Public Const KEYWORD_TASKNAME_FR As String = "??Tache:Nom??"
    Public Const KEYWORD_TASKBEGIN_EN As String = "??Task:Begin??"
    Public Const KEYWORD_TASKBEGIN_FR As String = "??Tache:Debut??"
    Public Const KEYWORD_TASKEND_EN As String = "??Task:End??"
    Public Const KEYWORD_TASKEND_FR As String = "??Tache:Fin??"
    Public Const KEYWORD_TASKTIME_EN As String = "??Task:Time??"
    Public Const KEYWORD_TASKTIME_FR As String = "??Tache:Temps??"
    Public Const KEYWORD_TASKATTEMPTS_EN As String = "??Task:TryCount??"
    Public Const KEYWORD_TASKATTEMPTS_FR As String = "??Tache:NombreEssais??"


    ''' <summary>
    ''' Zero means the task has no row yet; Save inserts in that case and stores the new id here.
    ''' </summary>
    Private m_nId As Integer = 0
    Private m_strName As String = ""
    Private m_nType As eType = csTasks.eType.None
    Private m_strDescription As String = ""
    ''' <summary>
    ''' Written to SQL with any comma turned into a dot, so a value such as 8.5 stays one numeric
    ''' literal under a culture that formats it as 8,5.
    ''' </summary>
    Private m_nStartHour As Double = 0.0
    ''' <summary>
    ''' Holds the stored number as an OLE Automation date; LatestStarting converts it, new rows get
    ''' 0, and Save's update never writes it.
    ''' </summary>
    Private m_nLatestStarting As Double = 0.0
    Private m_nEveryType As eEveryType = csTasks.eEveryType.None
    Private m_nEveryValue As Integer = 0
    Private m_isDisabled As Boolean = False
    Private m_nUserId As Integer = 0
    Private m_nEmailId As Integer = 0
    Private m_nSurveyId As Integer = 0
    Private m_nApplyTo As Integer = 0
    Private m_strProgramPath As String = ""
    Private m_strParameters As String = ""
    Private m_isWaitEndOfProgram As Boolean = False
    ''' <summary>
    ''' Kept in the TimeOut column.
    ''' </summary>
    Private m_nTimeOutInMs As Long = 0
    Private m_nFolderId As Integer = 0
    Private m_strFolderContentIds As String = ""
    ''' <summary>
    ''' Maps to TaskIdWhenTaskSuccess; 0 means no follow-up task, which is also what Delete writes
    ''' when the target task is removed.
    ''' </summary>
    Private m_nTaskIdWhenSuccess As Integer = 0     'Task id to launch after success
    ''' <summary>
    ''' Maps to TaskIdWhenTaskAbort, with the same rule for 0.
    ''' </summary>
    Private m_nTaskIdWhenFailed As Integer = 0     'Task id to launch after failed
    Private Const INVERTDATA_SEPARATOR As String = "#"
    Private Const INVERTDATA_DATATYPE_INDEX As Integer = 0
    Private Const INVERTDATA_SURVEYID_INDEX As Integer = 1
    Private Const INVERTDATA_CONNECTIONSTRING_INDEX As Integer = 2
    ''' <summary>
    ''' These three are filled only by InitTask from Parameters. They have no setters, and Save
    ''' writes only Parameters itself, so changing Parameters on a loaded object leaves them as they
    ''' were.
    ''' </summary>
    Private m_nDataTypeToInvertData As eDataTypeToInvertData = csTasks.eDataTypeToInvertData.QES
    Private m_nSurveyIdToInvertData As Integer = 0
    Private m_strConnectionStringToInvertData As String = ""

    ''' <summary>
    ''' Holds the last error from Save or Delete; a later success leaves it as it was, and GetError
    ''' returns a no-error csError while it is Nothing.
    ''' </summary>
    Private m_MyError As csError
#Region "constructor"
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads the task whose id is given; if no row matches, every field keeps its default and Id
    ''' stays 0.
    ''' </summary>
    Public Sub New(ByVal TaskId As Integer)
        InitTask(TaskId)
    End Sub
    Private Sub InitTask(ByVal TaskId As Integer)
        Dim cmd As System.Data.IDataReader
        Dim rst As System.Data.IDataRecord
        Dim sSQL As String
        Dim MyQuery As SyvonixDAL.Query
        ' The id is an Integer, so the concatenated text is always a plain number.
        sSQL = "Select * from AV_Tasks where TaskId=" & TaskId
        MyQuery = QueryFactory.GetQuery
        cmd = MyQuery.GetReader(sSQL)
        ' When no reader comes back, the row is skipped and the fields keep their defaults.
        If Not IsNothing(cmd) Then
            If cmd.Read Then
                rst = cmd
                m_nId = rst("TaskId")
                ' Appending an empty string turns a null text column into "" before assignment.
                m_strName = rst("Name") & ""
                ' The stored integer converts implicitly to eType; the other numeric columns here
                ' rely on the same implicit conversion.
                m_nType = rst("Type")
                m_strDescription = rst("Description") & ""
                m_nStartHour = rst("StartHour")
                m_nLatestStarting = rst("LatestStarting")
                m_nEveryType = rst("EveryType")
                m_nEveryValue = rst("EveryValue")
                m_isDisabled = rst("isDisabled") & ""
                m_nUserId = rst("UserId")
                m_nEmailId = rst("EmailId")
                m_nSurveyId = rst("SurveyId")
                m_nApplyTo = rst("ApplyTo")
                m_strProgramPath = rst("ProgramPath") & ""
                m_strParameters = rst("Parameters") & ""
                m_isWaitEndOfProgram = rst("isWaitEndOfProgram") & ""
                m_nTimeOutInMs = rst("TimeOut")
                m_nFolderId = rst("FolderId")
                m_strFolderContentIds = rst("FolderContentId") & ""
                m_nTaskIdWhenSuccess = rst("TaskIdWhenTaskSuccess")
                m_nTaskIdWhenFailed = rst("TaskIdWhenTaskAbort")
            End If
            cmd.Close()
        End If

        'if its task type InvertAndReload
        If Me.Type = csTasks.eType.InvertAndReload Then
            ' Example: Parameters "4#12#abc" gives the fields "4", "12" and "abc", so the data
            ' type becomes SQL, the survey id 12 and the connection string abc; "0#12" gives QES
            ' and reads nothing further.
            Dim strSplitParam() As String = m_strParameters.Split(INVERTDATA_SEPARATOR)
            ' A Parameters value with no '#', or whose first field is no number (a connection
            ' string alone, as the task page saves it), leaves the QES default and an empty
            ' connection string.
            If strSplitParam.Length > 1 AndAlso IsNumeric(strSplitParam(INVERTDATA_DATATYPE_INDEX)) Then
                ' The text is converted to the enum.
                m_nDataTypeToInvertData = strSplitParam(INVERTDATA_DATATYPE_INDEX)
                If m_nDataTypeToInvertData = eDataTypeToInvertData.SQL Then 'sql data
                    ' A non-numeric second field makes this implicit conversion throw, and the
                    ' exception leaves the constructor.
                    m_nSurveyIdToInvertData = strSplitParam(INVERTDATA_SURVEYID_INDEX)
                    ' Only the third field is kept, so text after a further '#' is dropped; with
                    ' just two fields the connection string stays empty.
                    If strSplitParam.Length > INVERTDATA_CONNECTIONSTRING_INDEX Then m_strConnectionStringToInvertData = strSplitParam(INVERTDATA_CONNECTIONSTRING_INDEX)
                End If
            End If
        End If
        ' A task tied to a survey that SurveyFactory can't return, or returns as deleted, is
        ' disabled in memory only; the flag reaches the database when Save runs.
        If m_nSurveyId <> 0 Then 'check survey
            Dim mySurvey As ISurvey = SurveyFactory.GetSurvey(m_nSurveyId)
            If Not IsNothing(mySurvey) Then
                If mySurvey.IsDeleted Then
                    m_isDisabled = True
                End If
            Else 'me.SuveyId <>0 which means that this task applies to a survey, but the SurveyId now contain a folder, or its content, since the survey doesn't exists it has been deleted or whatever. 
                m_isDisabled = True 'so the task is disabled.
            End If
        End If


    End Sub
#End Region
#Region "properties"
    'get the task id ; Read only
    ReadOnly Property Id() As Integer
        Get
            Id = m_nId
        End Get
    End Property
    Public Property Name() As String
        Get
            Name = m_strName
        End Get
        Set(ByVal Value As String)
            ' Only Name and Description pass their value through RequestCleaner.Clean; the other
            ' setters store what they are given.
            m_strName = RequestCleaner.Clean(Value)
        End Set
    End Property
    'Eg of Type : csTasks.eType
    Property Type() As eType
        Get
            Type = m_nType
        End Get
        Set(ByVal Value As eType)
            m_nType = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Description = m_strDescription
        End Get
        Set(ByVal Value As String)
            m_strDescription = RequestCleaner.Clean(Value)
        End Set
    End Property
    Public Property EveryType() As eEveryType
        Get
            EveryType = m_nEveryType
        End Get
        Set(ByVal Value As eEveryType)
            m_nEveryType = Value
        End Set
    End Property
    Public Property EveryValue() As Integer
        Get
            EveryValue = m_nEveryValue
        End Get
        Set(ByVal Value As Integer)
            m_nEveryValue = Value
        End Set
    End Property
    Public Property UserId() As Integer
        Get
            UserId = m_nUserId
        End Get
        Set(ByVal Value As Integer)
            m_nUserId = Value
        End Set
    End Property
    Property SurveyId() As Integer
        Get
            SurveyId = m_nSurveyId
        End Get
        Set(ByVal Value As Integer)
            m_nSurveyId = Value
        End Set
    End Property
    Public Property EmailId() As Integer
        Get
            EmailId = m_nEmailId
        End Get
        Set(ByVal Value As Integer)
            m_nEmailId = Value
        End Set
    End Property
    Public Property StartHour() As Double
        Get
            StartHour = m_nStartHour
        End Get
        Set(ByVal Value As Double)
            m_nStartHour = Value
        End Set
    End Property
    Public Property isDisabled() As Boolean
        Get
            isDisabled = m_isDisabled
        End Get
        Set(ByVal Value As Boolean)
            m_isDisabled = Value
        End Set
    End Property
    ReadOnly Property LatestStarting() As Date
        Get
            ' Converts the stored double with Date.FromOADate; there is no setter.
            LatestStarting = Date.FromOADate(m_nLatestStarting)
        End Get
    End Property
    Public Property ApplyTo() As Integer
        Get
            ApplyTo = m_nApplyTo
        End Get
        Set(ByVal Value As Integer)
            m_nApplyTo = Value
        End Set
    End Property
    Property ProgramPath() As String
        Get
            ProgramPath = m_strProgramPath
        End Get
        Set(ByVal Value As String)
            m_strProgramPath = Value
        End Set
    End Property
    Property Parameters() As String
        Get
            Parameters = m_strParameters
        End Get
        Set(ByVal strParametersValue As String)
            m_strParameters = strParametersValue
        End Set
    End Property
    Property isWaitEndOfProgram() As Boolean
        Get
            isWaitEndOfProgram = m_isWaitEndOfProgram
        End Get
        Set(ByVal isWaitEndOfProgramValue As Boolean)
            m_isWaitEndOfProgram = isWaitEndOfProgramValue
        End Set
    End Property
    Property TimeOutInMs() As Long
        Get
            TimeOutInMs = m_nTimeOutInMs
        End Get
        Set(ByVal lngTimeOutInMsValue As Long)
            m_nTimeOutInMs = lngTimeOutInMsValue
        End Set
    End Property
    Property FolderId() As Integer
        Get
            FolderId = m_nFolderId
        End Get
        Set(ByVal nFolderIdValue As Integer)
            m_nFolderId = nFolderIdValue
        End Set
    End Property
    Property FolderContentIds() As String
        Get
            FolderContentIds = m_strFolderContentIds
        End Get
        Set(ByVal strFolderContentId As String)
            m_strFolderContentIds = strFolderContentId
        End Set
    End Property
    Property TaskIdWhenSuccess() As Integer
        Get
            TaskIdWhenSuccess = m_nTaskIdWhenSuccess
        End Get
        Set(ByVal nTaskIdWhenSuccess As Integer)
            m_nTaskIdWhenSuccess = nTaskIdWhenSuccess
        End Set
    End Property
    Property TaskIdWhenFailed() As Integer
        Get
            TaskIdWhenFailed = m_nTaskIdWhenFailed
        End Get
        Set(ByVal nTaskIdWhenFailed As Integer)
            m_nTaskIdWhenFailed = nTaskIdWhenFailed
        End Set
    End Property
    ReadOnly Property DataTypeToInvertData() As eDataTypeToInvertData
        Get
            DataTypeToInvertData = m_nDataTypeToInvertData
        End Get
    End Property
    ReadOnly Property SurveyIdToInvertData() As Integer
        Get
            SurveyIdToInvertData = m_nSurveyIdToInvertData
        End Get
    End Property
    ReadOnly Property ConnectionStringToInvertData() As String
        Get
            ConnectionStringToInvertData = m_strConnectionStringToInvertData
        End Get
    End Property
#End Region
    ReadOnly Property GetError() As csError
        Get
            If IsNothing(m_MyError) Then
                Return New csError(csError.eCustomError.e_No_Error, "", "")
            Else
                Return m_MyError
            End If

        End Get
    End Property
    ''' <summary>
    ''' Repeats the survey check from InitTask, so a task saved with a missing or deleted survey is
    ''' stored as disabled. Returns True on success, or False with m_MyError set.
    ''' </summary>
    Public Function Save() As Boolean

        If m_nSurveyId <> 0 Then 'check survey
            Dim mySurvey As ISurvey = SurveyFactory.GetSurvey(m_nSurveyId)
            If Not IsNothing(mySurvey) Then
                If mySurvey.IsDeleted Then
                    m_isDisabled = True
                End If
            Else 'me.SuveyId <>0 which means that this task applies to a survey, but the SurveyId now contain a folder, or its content, since the survey doesn't exists it has been deleted or whatever. 
                m_isDisabled = True 'so the task is disabled.
            End If
        End If

        ' Id 0 picks the insert path; any other id updates that row.
        Dim bIsNewTask As Boolean = IIf(m_nId = 0, True, False)

        Dim MyQuery As SyvonixDAL.Query = QueryFactory.GetQuery
        Dim sSQL As String
        Dim nNewTaskId As Integer
        ' The update writes every column except TaskId and LatestStarting, and it makes no rights
        ' check.
        If Not bIsNewTask Then
            'Update
            sSQL = "Update AV_Tasks set Name='" & Query.FormatString(m_strName) & "',Type=" & m_nType & ",Description='" & Query.FormatString(m_strDescription) & "',StartHour=" & m_nStartHour.ToString.Replace(",", ".") & ",EveryType=" & m_nEveryType & ",EveryValue=" & m_nEveryValue & ",isDisabled=" & Query.FormatBoolean(m_isDisabled) & ",EmailId=" & m_nEmailId & ",UserId=" & m_nUserId & ",SurveyId=" & m_nSurveyId & ",ApplyTo=" & m_nApplyTo & ",ProgramPath='" & Query.FormatString(m_strProgramPath) & "',[Parameters]='" & Query.FormatString(m_strParameters) & "',isWaitEndOfProgram=" & Query.FormatBoolean(m_isWaitEndOfProgram) & ",TimeOut=" & m_nTimeOutInMs & ",FolderId=" & m_nFolderId & ",FolderContentId='" & Query.FormatString(m_strFolderContentIds) & "',TaskIdWhenTaskSuccess=" & m_nTaskIdWhenSuccess & ",TaskIdWhenTaskAbort=" & m_nTaskIdWhenFailed & " where TaskId=" & m_nId
            If MyQuery.Execute(sSQL) Then
                Return True
            Else
                m_MyError = New csError(csError.eCustomError.eUNKNOWN, "", "")
                Return False
            End If
        ElseIf bIsNewTask = True Then

            'insert 
            sSQL = ""
            'check Max rights
            If m_nUserId <> 0 Then
                ' Only inserts for a non-zero user are limited. The user's existing task count is
                ' compared to the MaxUnits of the ScheduledTasks right: with MaxUnits 5 and 5
                ' tasks already stored, the insert is refused.
                sSQL = "Select count(TaskId) as CountOfTasks from AV_Tasks where UserId=" & m_nUserId
                Dim nCount As Integer = 0
                Dim cmd As System.Data.IDataReader
                cmd = MyQuery.GetReader(sSQL)
                If Not IsNothing(cmd) Then
                    If cmd.Read Then
                        nCount = cmd("CountOfTasks")
                    End If
                    cmd.Close()
                End If
                Dim oMyRight As Right = AppContext.GetRight
                ' The test is >=, so the count must stay below MaxUnits for the new task to fit;
                ' the warning is logged through TreatError before returning False.
                If nCount >= oMyRight.Analyse("ScheduledTasks").MaxUnits Then
                    m_MyError = New csError(csError.eCustomError.eRightError_MAX_TASKS_SAVE_REACHED, "BrisaTec.csTasks.Save()", "")
                    m_MyError.TreatError(csLog.eType.Warnings)
                    Return False
                End If
            End If

            ' LatestStarting is inserted as 0, and the other columns take the object's fields as
            ' they stand.
            sSQL = "Insert into AV_Tasks (Name,Type,Description,LatestStarting,StartHour,EveryType,EveryValue,isDisabled,EmailId,UserId,SurveyId,ApplyTo,ProgramPath,[Parameters],isWaitEndOfProgram,TimeOut,FolderId,FolderContentId,TaskIdWhenTaskSuccess,TaskIdWhenTaskAbort) values ('" & Query.FormatString(m_strName) & "'," & m_nType & ",'" & Query.FormatString(m_strDescription) & "',0," & m_nStartHour.ToString.Replace(",", ".") & "," & m_nEveryType & "," & m_nEveryValue & "," & Query.FormatBoolean(m_isDisabled) & "," & m_nEmailId & "," & m_nUserId & "," & m_nSurveyId & "," & m_nApplyTo & ",'" & Query.FormatString(m_strProgramPath) & "','" & Query.FormatString(m_strParameters) & "'," & Query.FormatBoolean(m_isWaitEndOfProgram) & "," & m_nTimeOutInMs & "," & m_nFolderId & ",'" & Query.FormatString(m_strFolderContentIds) & "'," & m_nTaskIdWhenSuccess & "," & m_nTaskIdWhenFailed & ")"
            ' The extra arguments name the table and its key column. After success nNewTaskId
            ' becomes m_nId, so a second Save on this object updates the new row.
            If MyQuery.Execute(sSQL, nNewTaskId, "AV_Tasks", "TaskId") Then
                m_nId = nNewTaskId
                Return True
            Else
                m_MyError = New csError(csError.eCustomError.eUNKNOWN, "", "")
                Return False
            End If

        End If

    End Function
    Public Function Delete() As Boolean
        ' Task id 1 returns False without touching the database, so that task can never be deleted
        ' here.
        If m_nId = 1 Then
            Return False
        End If
        Dim sSQL As String = "Delete from AV_Tasks where TaskId=" & m_nId
        Dim MyQuery As SyvonixDAL.Query = QueryFactory.GetQuery
        ' Once the row is gone, other tasks that chained to it get their success or failure target
        ' reset to 0; the results of these two updates don't affect the True returned.
        If MyQuery.Execute(sSQL) Then
            'set to 0: task id when success
            sSQL = "Update AV_Tasks set TaskIdWhenTaskSuccess=0 where TaskIdWhenTaskSuccess=" & m_nId
            MyQuery.Execute(sSQL)
            'set to 0 : task id when failed
            sSQL = "Update AV_Tasks set TaskIdWhenTaskAbort=0 where TaskIdWhenTaskAbort=" & m_nId
            MyQuery.Execute(sSQL)

            Return True
        Else
            m_MyError = New csError(csError.eCustomError.eUNKNOWN, "", "")
            Return False
        End If
    End Function


End Class
