' Loads one task type row from AV_TaskType and resolves its display caption through the
' application translation, using the row's key. Save writes back only the retry limit, retry time
' and email id; the other values are read-only and come from the constructor that takes an id.
Imports SyvonixDAL

Public Class csTasksType

    Private m_nId As Integer
    Private m_strTranslationKey As String = ""
    Private m_strNameOfType As String = ""
    Private m_nMaxAttempts As Integer = 0
    Private m_nTimeOutInMinute As Integer = 0
    Private m_nEmailId As Integer 'id de l'email à envoyer si le nb de tentatives est atteint. 
    Private m_isAdministrativTask As Boolean = True
    Public Sub New()

    End Sub
    ''' <summary>
    ''' If no row matches, Id stays 0 and the defaults remain, including isAdministrativ as True;
    ''' Save on such an object targets TaskTypeId 0.
    ''' </summary>
    Public Sub New(ByVal TypeId As Integer)
        Dim cmd As System.Data.IDataReader
        Dim rst As System.Data.IDataRecord
        Dim sSQL As String
        Dim MyQuery As SyvonixDAL.Query
        sSQL = "Select * from AV_TaskType where TaskTypeId=" & TypeId
        MyQuery = QueryFactory.GetQuery
        cmd = MyQuery.GetReader(sSQL)
        If Not IsNothing(cmd) Then
            ' The Finally block closes the reader even when a column conversion or the translation
            ' lookup throws.
            Try
            If cmd.Read Then
                rst = cmd
                m_nId = TypeId
                m_strTranslationKey = rst("TranslationKey")
                m_nMaxAttempts = rst("MaxTryCount")
                m_nTimeOutInMinute = rst("TryTime")
                m_nEmailId = rst("EmailId")
                m_isAdministrativTask = rst("isAdministrativeTask")
                Dim objTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
                ' Caption is the translated text for TranslationKey, not a column of its own.
                m_strNameOfType = objTranslation.Item(m_strTranslationKey)
            End If

            Finally
                cmd.Close()
            End Try
        End If
    End Sub
    Public ReadOnly Property Id() As Integer
        Get
            Id = m_nId
        End Get
    End Property
    Public ReadOnly Property Caption() As String
        Get
            Caption = m_strNameOfType
        End Get
    End Property
    Property MaxAttempts() As Integer
        Get
            MaxAttempts = m_nMaxAttempts
        End Get
        Set(ByVal Value As Integer)
            m_nMaxAttempts = Value
        End Set
    End Property
    Property TimeOutInMinutes() As Integer
        Get
            TimeOutInMinutes = m_nTimeOutInMinute
        End Get
        Set(ByVal Value As Integer)
            m_nTimeOutInMinute = Value
        End Set
    End Property
    Property EmailId() As Integer
        Get
            EmailId = m_nEmailId
        End Get
        Set(ByVal Value As Integer)
            m_nEmailId = Value
        End Set
    End Property

    ReadOnly Property isAdministrativ() As Boolean
        Get
            isAdministrativ = m_isAdministrativTask
        End Get
    End Property
    Public Function Save() As Boolean
        Dim sSQL As String
        Dim MyQuery As SyvonixDAL.Query
        ' Only MaxTryCount, TryTime and EmailId are written, for the row with this object's Id;
        ' Caption and isAdministrativ stay as stored.
        sSQL = "Update AV_TaskType set MaxTryCount=" & m_nMaxAttempts & ",TryTime='" & m_nTimeOutInMinute & "',EmailId=" & m_nEmailId & " where TaskTypeId=" & m_nId

        MyQuery = QueryFactory.GetQuery
        ' Returns the query layer's result directly and keeps no error object, unlike csTasks.
        Return MyQuery.Execute(sSQL)
    End Function
End Class
