Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixLogs

    ''' <summary>The event log: rows of the report database's Events table.</summary>
    Public Class LogEvent

        ''' <summary>Log entries take EventType 1000 + eType, apart from the audit events of the report.</summary>
        Public Const LOG_EVENT_TYPE As Integer = 1000

        Public Enum eType
            Information = 0
            Warning = 1
            [Error] = 2
            Errors = [Error]
            e_Def_Warning = Warning
            e_ErrorException = 3
        End Enum

        Public Shared Sub AddEvent(ByVal type As eType, ByVal title As String, ByVal description As String, ByVal source As String)
            Dim query As Query = QueryFactory.GetQuery(AppSettings.GetInstance()(AppSettings.eKey.csReportQueryString))
            If query Is Nothing Then Return
            query.Execute("INSERT INTO Events (EventType, UserId, IPAddress, EventDate, Title, Description, Source) VALUES (?, ?, ?, ?, ?, ?, ?)",
                LOG_EVENT_TYPE + CInt(type), AppContext.GetUserId(), AppContext.GetIPAddress(), Date.Now.ToOADate(), title & "", description & "", source & "")
        End Sub

        ''' <summary>The same entry, from the program appName; eventId is not kept.</summary>
        Public Shared Sub AddEvent(ByVal type As eType, ByVal title As String, ByVal description As String, ByVal source As String, ByVal eventId As Integer, ByVal appName As String)
            AddEvent(type, title, description, appName & ": " & source)
        End Sub

        Public Shared Sub AddEvent(ByVal ex As Exception)
            AddEvent(eType.e_ErrorException, ex.Message, ex.ToString(), ex.Source)
        End Sub

    End Class

End Namespace
