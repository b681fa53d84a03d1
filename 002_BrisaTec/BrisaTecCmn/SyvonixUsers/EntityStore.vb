Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>Rows of the users' tables: saved with parameters, deleted by marking them (recycle bin).</summary>
    Friend Module EntityStore

        ''' <summary>Inserts the row when id is 0, else updates it; columns "A,B,..." take values in order, the first
        ''' being the name, which may not be empty. Gives the row's id, 0 on failure (error in ex).</summary>
        Function SaveRow(ByVal table As String, ByVal key As String, ByVal id As Integer, ByVal columns As String, ByRef ex As Exception, ByVal ParamArray values() As Object) As Integer
            If (values(0) & "").Trim() = "" Then
                ex = New ArgumentException("The name cannot be empty.")
                Return 0
            End If
            Dim names() As String = columns.Split(","c)
            Dim q As Query = QueryFactory.GetQuery()
            Dim ok As Boolean = If(id = 0, q.Insert("INSERT INTO " & table & "(" & columns & ") VALUES(" & String.Join(",", names.Select(Function(n) "?")) & ")", id, values),
                q.Execute("UPDATE " & table & " SET " & String.Join(",", names.Select(Function(n) n & "=?")) & " WHERE " & key & "=?", values.Concat({id}).ToArray()))
            If Not ok Then
                ex = q.LastException
                Return 0
            End If
            ex = Nothing
            Return id
        End Function

        ''' <summary>True, with the reason in ex, when the licence allows no more users: AdminSelUsers' rule for adding
        ''' users, companies and groups.</summary>
        Function UserLicenceRefuses(ByRef ex As Exception) As Boolean
            If SyvonixCommon.LicenseFactory.GetLicense().MaxUsers > New UserCollection().Count Then Return False
            ex = New InvalidOperationException(SyvonixCommon.AppContext.GetTranslation()("err-99010"))
            Return True
        End Function

        ''' <summary>Marks the rows of table that match where (with values) as deleted now; fails when no row matches.</summary>
        Function DeleteRows(ByVal table As String, ByVal where As String, ByRef ex As Exception, ByVal ParamArray values() As Object) As Boolean
            If Scalar("SELECT COUNT(*) FROM " & table & " WHERE " & where, values) = 0 Then
                ex = New ArgumentException("No row of " & table & " to delete.")
                Return False
            End If
            Return DeleteDependentRows(table, where, ex, values)
        End Function

        ''' <summary>Marks the rows of table that match where as deleted now, none being fine: the rows that hang on a
        ''' deleted one.</summary>
        Function DeleteDependentRows(ByVal table As String, ByVal where As String, ByRef ex As Exception, ByVal ParamArray values() As Object) As Boolean
            Dim q As Query = QueryFactory.GetQuery()
            Dim args As New List(Of Object) From {Date.Now.ToOADate()}
            args.AddRange(values)
            If q.Execute("UPDATE " & table & " SET isDeleted=-1,DeletionDate=? WHERE " & where, args.ToArray()) Then Return True
            ex = q.LastException
            Return False
        End Function

        ''' <summary>The first column of the first row as a number, 0 when none.</summary>
        Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader(sql, values)
            If reader Is Nothing Then Return 0
            Scalar = If(reader.Read(), SyvonixCommon.Converter.ToInt(reader(0)), 0)
            reader.Close()
        End Function

        ''' <summary>The ids that a query gives in its first column.</summary>
        Function Ids(ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Integer)
            Ids = New List(Of Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader(sql, values)
            If reader Is Nothing Then Return Ids
            While reader.Read()
                Ids.Add(SyvonixCommon.Converter.ToInt(reader(0)))
            End While
            reader.Close()
        End Function

    End Module

End Namespace
