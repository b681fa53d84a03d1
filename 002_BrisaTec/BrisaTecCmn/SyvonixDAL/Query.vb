Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SyvonixDAL

    ''' <summary>Runs SQL on one database file. SQLite stands in for the Access engine; Access-only
    ''' syntax is adapted before a statement runs.</summary>
    Public Class Query

        ''' <summary>
        ''' Provider returns AccessProvider for every instance.
        ''' </summary>
        Public Enum eProvider
            AccessProvider
            SqlServerProvider
        End Enum

        Private ReadOnly _connectionString As String
        ''' <summary>
        ''' Set by each failing call and never cleared by a success, so after a True result it may
        ''' hold an older error.
        ''' </summary>
        Private _lastException As Exception

        Friend Sub New(ByVal dbPath As String)
            If Path.DirectorySeparatorChar = "/"c Then dbPath = dbPath.Replace("\", "/")
            ' FailIfMissing=True makes a missing file an error instead of an empty new database;
            ' every call opens its own connection with this string.
            _connectionString = "Data Source=" & dbPath & ";FailIfMissing=True;Default Timeout=30"
            Try
                ' Opening once checks the file; a failure is kept in LastException, not thrown, so
                ' callers check it before use.
                Open().Dispose()
            Catch ex As Exception
                _lastException = ex
            End Try
        End Sub

        Public ReadOnly Property LastException() As Exception
            Get
                Return _lastException
            End Get
        End Property

        Public ReadOnly Property Provider() As eProvider
            Get
                Return eProvider.AccessProvider
            End Get
        End Property

        Public Shared Function FormatString(ByVal value As String) As String
            ' Doubles single quotes for a SQL literal: it's becomes it''s, and Nothing becomes "".
            ' Needed where values are written into SQL text, as in transactions.
            Return (value & "").Replace("'", "''")
        End Function

        Public Shared Function FormatBoolean(ByVal value As Boolean) As String
            ' Access stores True as -1.
            Return If(value, "-1", "0")
        End Function

        ''' <summary>The statement in SQLite's dialect: "SELECT TOP n ..." becomes "SELECT ... LIMIT n",
        ''' "DELETE * FROM" becomes "DELETE FROM".</summary>
        Private Shared Function Adapt(ByVal sql As String) As String
            ' Anchored at the start, so only a leading DELETE * FROM changes.
            sql = Regex.Replace(sql, "^(\s*DELETE)\s+\*\s+(FROM)", "$1 $2", RegexOptions.IgnoreCase)
            ' Only a statement beginning SELECT TOP n is rewritten; Singleline lets the rest span
            ' lines, and a trailing ";" is dropped. SELECT TOP 5 * FROM T ORDER BY x; becomes
            ' SELECT * FROM T ORDER BY x LIMIT 5.
            Dim m As Match = Regex.Match(sql, "^(\s*SELECT\s+)TOP\s+(\d+)\s+(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then Return m.Groups(1).Value & m.Groups(3).Value & " LIMIT " & m.Groups(2).Value
            Return sql
        End Function

        ''' <summary>
        ''' The caller owns the open connection and must dispose it.
        ''' </summary>
        Private Function Open() As SqliteConnection
            Dim cn As New SqliteConnection(_connectionString)
            cn.Open()
            Return cn
        End Function

        ''' <summary>The rows of a SELECT, read at once so the connection is free again; whole numbers come as
        ''' Integer and reals as Double, as from Access. Nothing on error (see LastException).</summary>
        Public Function GetReader(ByVal sql As String, ByVal ParamArray parameters() As Object) As IDataReader
            Try
                ' Connection, command and reader close once the table is filled; the returned
                ' reader reads the in-memory table.
                Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(sql, cn, parameters), dr As IDataReader = cmd.ExecuteReader()
                    Dim t As New DataTable()
                    For i As Integer = 0 To dr.FieldCount - 1
                        ' A repeated column name gets its index appended: two TranslationCaption
                        ' columns at positions 3 and 4 become TranslationCaption and
                        ' TranslationCaption4.
                        t.Columns.Add(If(t.Columns.Contains(dr.GetName(i)), dr.GetName(i) & i, dr.GetName(i)), GetType(Object))
                    Next
                    While dr.Read()
                        Dim values(dr.FieldCount - 1) As Object
                        dr.GetValues(values)
                        For i As Integer = 0 To values.Length - 1
                            ' A Long within Integer range becomes Integer: 42 comes back as
                            ' Integer, 3000000000 stays Long.
                            If TypeOf values(i) Is Long AndAlso Math.Abs(CLng(values(i))) <= Integer.MaxValue Then values(i) = CInt(values(i))
                            If TypeOf values(i) Is Single OrElse TypeOf values(i) Is Decimal Then values(i) = CDbl(values(i))
                        Next
                        t.Rows.Add(values)
                    End While
                    Return t.CreateDataReader()
                End Using
            Catch ex As Exception
                _lastException = ex
                ' On error the result is Nothing, so callers test it before Read.
                Return Nothing
            End Try
        End Function

        Public Function Execute(ByVal sql As String) As Boolean
            ' Goes through the four-argument overload, where a Nothing table runs the statement
            ' without parameters.
            Return Execute(sql, 0, Nothing, Nothing)
        End Function

        ''' <summary>Runs a statement whose "?" marks take the values in order.</summary>
        Public Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Boolean
            Try
                Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(sql, cn, values)
                    cmd.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

        Private Shared Function Command(ByVal sql As String, ByVal cn As SqliteConnection, ByVal values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(Adapt(sql), cn)
            ' One positional parameter per value, in order, matching the "?" marks.
            For Each value As Object In values
                cmd.Parameters.Add(New SqliteParameter() With {.Value = value})
            Next
            Return cmd
        End Function

        ''' <summary>Runs an INSERT and gives the new row's key in newId.</summary>
        Public Function Execute(ByVal sql As String, ByRef newId As Integer, ByVal table As String, ByVal keyColumn As String) As Boolean
            ' Without a table, newId is left unchanged.
            If table Is Nothing Then Return Execute(sql, New Object() {})
            Return Insert(sql, newId)
        End Function

        ''' <summary>Runs an INSERT whose "?" marks take the values in order, and gives the new row's key in newId.</summary>
        Public Function Insert(ByVal sql As String, ByRef newId As Integer, ByVal ParamArray values() As Object) As Boolean
            Try
                Using cn As SqliteConnection = Open(), cmd As SqliteCommand = Command(sql, cn, values)
                    cmd.ExecuteNonQuery()
                    ' last_insert_rowid is per connection, so it is read on the same connection
                    ' right after the INSERT, with the INSERT's parameters cleared.
                    cmd.CommandText = "SELECT last_insert_rowid()"
                    cmd.Parameters.Clear()
                    newId = CInt(cmd.ExecuteScalar())
                End Using
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

        ''' <summary>Runs every statement of the transaction, all or none.</summary>
        Public Function Execute(ByVal transaction As QueryTransaction) As Boolean
            Try
                ' One connection and transaction for the whole list; if a statement throws, Commit
                ' is skipped and disposing the transaction rolls back the earlier ones.
                Using cn As SqliteConnection = Open(), tr As SqliteTransaction = cn.BeginTransaction(), cmd As New SqliteCommand("", cn, tr)
                    For Each sql As String In transaction
                        ' Statements are adapted but take no parameters, so values go into the SQL
                        ' text, e.g. through FormatString and FormatBoolean.
                        cmd.CommandText = Adapt(sql)
                        cmd.ExecuteNonQuery()
                    Next
                    tr.Commit()
                End Using
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

    End Class

End Namespace
