''' <summary>
''' Holds the data of one logged event and writes it as a new row of an Events table. Callers fill
''' in the type, the company, group, user, survey and plug-in ids, the IP address and item ids
''' through properties, then call Save. Save builds a literal INSERT statement and runs it through a
''' query object that each instance creates from an application setting. The name properties, the
''' item names and the EventDate property are held in memory only; Save writes none of them.
''' </summary>
Public Class csReportEvent
    ''' <summary>
    ''' Most Save and Delete members share a magnitude with opposite signs (SaveStyle 5, DeleteStyle
    ''' -5), and Connection and Disconnection follow the same pattern as 1 and -1.
    ''' </summary>
    Public Enum eEventType
        'Connection/Disconnection
        Connection = 1    'User log into the application
        Disconnection = -1    'User log off the application
        'Filter and Tables
        OpenSurvey = 2    'User open a survey
        DoTables = 3    'User run table(s)
        'Settings
        SaveSettings = 4    'User save survey settings
        SaveStyle = 5
        DeleteStyle = -5
        SaveSubPopulation = 6
        DeleteSubPopulation = -6
        SaveVariable = 7
        DeleteVariable = -7
        'Report Manager
        SaveProfile = 8
        DeleteProfile = -8
        SavePortFolio = 9
        DeletePortFolio = -9
        SaveItemInPortFolio = 10
        DeleteItemInPortFolio = -10
        SaveCalculation = 11
        DeleteCalculation = -11
        'Dictionnary
        ChangeLanguage = 12
        'Administration
        SaveCompany = 110
        DeleteCompany = -110
        SaveGroup = 111
        DeleteGroup = -111
        SaveUser = 112
        DeleteUser = -112
        SaveSurveyOfGroup = 113
        DeleteSurveyOfGroup = -113
        SaveDefaultSettingsOfSurvey = 114

        SaveRight = 150
        DeleteRight = -150
        'XMLSurvey
        AddSurvey = 180
        DeleteSurvey = -180
        AddCategory = 181
        DeleteCategory = -181
        ''' <summary>
        ''' SaveCategory is 183, while DeleteCategory -181 mirrors AddCategory 181; 182 belongs to
        ''' SavePackage.
        ''' </summary>
        SaveCategory = 183
        SavePackage = 182
        DeletePackage = -182
        ImportWeighting = 184
        DeleteWeighting = -184
        ReloadAllSurvey = 185
        ReloadSurvey = 186
        GenerateXmlOfSurvey = 187
        'Server
        StartBrisaTecServer = 210
        StopBrisaTecServer = 211
        ReStartBrisaTecServer = 212
        'Storage
        SaveStorageAndLink = 213
        'XMLSurvey
        SaveLanguage = 220
        DeleteLanguage = -220
        ImportLanguage = 221
        ExportLanguage = 222
        'Calculation
        SaveDefaultCalculationList = 250

        'Refactoring XML in SQL
        ChangeLicence = 260
    End Enum
    Private m_nId As Integer = 0
    Private m_nType As eEventType = eEventType.Connection
    Private m_nPlugInId As Integer = 0
    Private m_strPlugInName As String = String.Empty
    Private m_nCompanyId As Integer = 0
    Private m_strCompanyName As String = String.Empty
    Private m_nGroupId As Integer = 0
    Private m_strGroupName As String = String.Empty
    Private m_nUserId As Integer = 0
    Private m_strUserName As String = String.Empty
    Private m_nSurveyId As Integer = 0
    Private m_strSurveyName As String = String.Empty
    Private m_strIPAddress As String = String.Empty
    ''' <summary>
    ''' Now is evaluated when the instance is constructed, so the default EventDate is the creation
    ''' time.
    ''' </summary>
    Private m_dtEventDate As Date = Now
    ''' <summary>
    ''' Both arrays have upper bound 3, giving indices 0 to 3; any other index passed to ItemId or
    ''' ItemName throws IndexOutOfRangeException.
    ''' </summary>
    Private m_arrItemId(3) As Integer
    Private m_arrItemName(3) As String

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
    ''' <summary>
    ''' The query object is built once per instance from the value stored under csReportQueryString,
    ''' so constructing an event needs AppSettings.GetInstance and that key to be usable.
    ''' </summary>
    Private MyReportQuery As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery _
        (AppSettings.Item(SyvonixCommon.AppSettings.eKey.csReportQueryString))

    Public Property Id() As Integer
        Get
            Return m_nId
        End Get
        Set(ByVal Value As Integer)
            m_nId = Value
        End Set
    End Property
    Public Property Type() As eEventType
        Get
            Return m_nType
        End Get
        Set(ByVal Value As eEventType)
            m_nType = Value
        End Set
    End Property
    Public Property PlugInId() As Integer
        Get
            Return m_nPlugInId
        End Get
        Set(ByVal Value As Integer)
            m_nPlugInId = Value
        End Set
    End Property
    Public Property PlugInName() As String
        Get
            Return m_strPlugInName
        End Get
        Set(ByVal Value As String)
            m_strPlugInName = Value
        End Set
    End Property
    Public Property CompanyId() As Integer
        Get
            Return m_nCompanyId
        End Get
        Set(ByVal Value As Integer)
            m_nCompanyId = Value
        End Set
    End Property
    Public Property CompanyName() As String
        Get
            Return m_strCompanyName
        End Get
        Set(ByVal Value As String)
            m_strCompanyName = Value
        End Set
    End Property
    Public Property GroupId() As Integer
        Get
            Return m_nGroupId
        End Get
        Set(ByVal Value As Integer)
            m_nGroupId = Value
        End Set
    End Property
    Public Property GroupName() As String
        Get
            Return m_strGroupName
        End Get
        Set(ByVal Value As String)
            m_strGroupName = Value
        End Set
    End Property
    Public Property UserId() As Integer
        Get
            Return m_nUserId
        End Get
        Set(ByVal Value As Integer)
            m_nUserId = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return m_strUserName
        End Get
        Set(ByVal Value As String)
            m_strUserName = Value
        End Set
    End Property
    Public Property SurveyId() As Integer
        Get
            Return m_nSurveyId
        End Get
        Set(ByVal Value As Integer)
            m_nSurveyId = Value
        End Set
    End Property
    Public Property SurveyName() As String
        Get
            Return m_strSurveyName
        End Get
        Set(ByVal Value As String)
            m_strSurveyName = Value
        End Set
    End Property
    Public Property IPAddress() As String
        Get
            Return m_strIPAddress
        End Get
        Set(ByVal Value As String)
            m_strIPAddress = Value
        End Set
    End Property
    Public Property EventDate() As DateTime
        Get
            Return m_dtEventDate
        End Get
        Set(ByVal Value As DateTime)
            m_dtEventDate = Value
        End Set
    End Property
    ''' <summary>
    ''' As the default property, evt(0) = 5 sets the first item id.
    ''' </summary>
    Default Public Property ItemId(ByVal Index As Integer) As Integer
        Get
            Return m_arrItemId(Index)
        End Get
        Set(ByVal Value As Integer)
            m_arrItemId(Index) = Value
        End Set
    End Property
    Public Property ItemName(ByVal Index As Integer) As String
        Get
            Return m_arrItemName(Index)
        End Get
        Set(ByVal Value As String)
            m_arrItemName(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the current field values as one INSERT and returns the result of Execute; the object
    ''' keeps no record of whether the row was written.
    ''' </summary>
    Public Function Save() As Boolean
        Dim strSQL As String
        ' Date.Now becomes an OLE Automation date, a day count with the time as a fraction.
        ' Replace turns it into text in the current culture, so a comma decimal separator is
        ' changed to a dot to keep the number valid in SQL.
        Dim DateStr As String = Replace(Date.Now.ToOADate, ",", ".")
        ' Only the IP address is quoted, with single quotes doubled so it stays inside its string
        ' literal; the other values are numbers concatenated directly. CInt(m_nType) writes the
        ' numeric enum value, e.g. DeleteUser as -112. Only item slots 0 to 2 go into ItemId1 to
        ' ItemId3; slot 3 is not stored.
        strSQL = "Insert into Events (EventType,CompanyId,GroupId,UserId,SurveyId,PlugInId,IPAddress,EventDate,ItemId1,ItemId2,ItemId3) values (" & CInt(m_nType) & "," & m_nCompanyId & "," & m_nGroupId & "," & m_nUserId & "," & m_nSurveyId & "," & m_nPlugInId & ",'" & Replace(m_strIPAddress, "'", "''") & "'," & DateStr & "," & m_arrItemId(0) & "," & m_arrItemId(1) & "," & m_arrItemId(2) & ")"

        Return MyReportQuery.Execute(strSQL)
    End Function
End Class
