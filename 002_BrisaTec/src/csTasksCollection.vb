Option Strict On

Imports SyvonixSharedDefinition.CommonConstant
Imports SyvonixDAL
Imports SyvonixCommon
Imports SyvonixCommon.AppContext

''' <summary>
''' Builds a list of csTasks from any query that returns a TaskId column, creating one csTasks per
''' row in the reader's order.
''' </summary>
Public Class csTasksCollection
	Inherits CollectionBase

    ''' <summary>
    ''' Selects tasks whose type has isAdministrativeTask set to a non-zero value, sorted by task
    ''' name.
    ''' </summary>
    Public Sub New()
        Dim strSqlQuery As String = "SELECT AV_Tasks.TaskId, AV_Tasks.Name, AV_TaskType.isAdministrativeTask FROM AV_Tasks INNER JOIN AV_TaskType " &
            "ON AV_Tasks.Type = AV_TaskType.TaskTypeId " &
            "WHERE AV_TaskType.isAdministrativeTask<> 0 " &
            "ORDER BY AV_Tasks.Name;"

        Init(strSqlQuery)
	End Sub

    ''' <summary>
    ''' Selects only the given user's tasks, sorted by name.
    ''' </summary>
    Public Sub New(ByVal UserId As Integer)
		Dim strSqlQuery As String = "SELECT TaskId FROM AV_Tasks WHERE UserId=" & UserId & " ORDER BY Name;"

        Init(strSqlQuery)
    End Sub

    Private Sub Init(ByVal SqlQuery As String)

        Dim oReader As IDataReader = QueryFactory.GetQuery.GetReader(SqlQuery)
            ' If no reader is returned, the collection stays empty and no error is raised.
            If Not IsNothing(oReader) Then
                Do While (oReader.Read())
                List.Add(New csTasks(CInt(oReader("TaskId"))))
				Loop
			oReader.Close()
		End If

    End Sub

    ''' <summary>
    ''' Default indexer, so callers can write TasksCol(i); an index outside 0 to Count-1 throws from
    ''' the underlying list.
    ''' </summary>
    Default Public Property Tasks(ByVal Index As Integer) As csTasks
        Get
            Return CType(List(Index), csTasks)
        End Get
        Set(ByVal Value As csTasks)
            List(Index) = Value
        End Set
    End Property
End Class
