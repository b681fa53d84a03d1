''' <summary>SyvonixDAL on databases made by Databases/create_databases.py from the shipped SQL files.</summary>
Public Class DalTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub SeedHoldsTheAdministrator()
        ' The seed database must already hold the admin login with its stored password value,
        ' compared as text.
        Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT UserId FROM AV_Users WHERE UserPassword='218F60A4646382DF68F2993D74C3FB8C' AND UserLogin='admin'")
        Assert.True(dr.Read())
        ' The id column must come back as an Integer, not some other numeric type.
        Assert.IsType(Of Integer)(dr("UserId"))
    End Sub

    <Fact>
    Public Sub AccessSqlRunsOnSqlite()
        Dim report As Query = QueryFactory.GetQuery(SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.ReportDb))
        For i As Integer = 1 To 4
            ' Four rows for user 7, with passwords P1 to P4 and UpdateDate rising from 45001 to
            ' 45004.
            Assert.True(report.Execute("INSERT INTO AV_Users (UserPassword,UserId,UpdateDate) VALUES ('P" & i & "',7," & (45000 + i) & ")"))
        Next
        ' Access forms (TOP, HAVING, an aggregate in ORDER BY) must run on SQLite: newest first,
        ' TOP 3 keeps P4, P3, P2 and drops P1.
        Dim dr As IDataReader = report.GetReader("SELECT TOP 3 UserPassword, UserId, Max(UpdateDate) AS MaxOfUpdateDate FROM AV_Users GROUP BY UserPassword, UserId HAVING UserId=7 ORDER BY Max(UpdateDate) DESC;")
        Dim seen As String = ""
        While dr.Read()
            seen &= dr("UserPassword")
        End While
        Assert.Equal("P4P3P2", seen)
        ' Access's "Delete *" form must be accepted as well.
        Assert.True(QueryFactory.GetQuery().Execute("Delete * from AV_PlugIn_Translation where PlugInId=1"))
    End Sub

    <Fact>
    Public Sub ExecuteAndReaderRoundTrip()
        Dim q As Query = QueryFactory.GetQuery()
        Dim id As Integer
        ' This Execute overload fills id with the new TaskId from the given table and key column;
        ' FormatString carries the apostrophe through, so the name reads back as Jo's.
        Assert.True(q.Execute("Insert into AV_Tasks (Name,[Parameters],isDisabled) values ('" & Query.FormatString("Jo's") & "','',0)", id, "AV_Tasks", "TaskId"))
        Dim tr As New QueryTransaction()
        tr.Add("Update AV_Tasks set isDisabled=" & Query.FormatBoolean(True) & " where TaskId=" & id)
        tr.Add("Update AV_Tasks set StartHour=0.5 where TaskId=" & id)
        ' Both updates run through a single Execute of the transaction.
        Assert.True(q.Execute(tr))
        Dim dr As IDataReader = q.GetReader("Select * from AV_Tasks where TaskId=" & id & " and isDisabled<>0")
        Assert.True(dr.Read())
        Assert.Equal("Jo's", dr("Name"))
        Assert.True(CBool(dr("isDisabled")))
        Assert.Equal(0.5, CDbl(dr("StartHour")))
        ' Bad SQL gives a Nothing reader rather than an exception.
        Assert.Null(q.GetReader("Select nothing from nowhere"))
        ' A missing database file shows up in the query's LastException.
        Assert.NotNull(QueryFactory.GetQuery(Folder & "missing.mdb").LastException)
    End Sub

End Class
