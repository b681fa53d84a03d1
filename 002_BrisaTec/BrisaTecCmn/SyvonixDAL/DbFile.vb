Namespace SyvonixDAL

    ''' <summary>Maintenance of a database file: backup and compaction (SQLite's VACUUM stands in for Access's compact and repair).</summary>
    Public Class DbFile

        Private Shared _lastException As Exception

        Public Shared ReadOnly Property LastException As Exception
            Get
                Return _lastException
            End Get
        End Property

        Private Shared Function Run(ByVal dbPath As String, ByVal sql As String, ByVal ParamArray values() As Object) As Boolean
            Dim q As Query = QueryFactory.GetQuery(dbPath)
            If q.LastException Is Nothing AndAlso q.Execute(sql, values) Then Return True
            _lastException = q.LastException
            Return False
        End Function

        Public Shared Function Compact(ByVal dbPath As String) As Boolean
            Return Run(dbPath, "VACUUM")
        End Function

        ''' <summary>Copies the database into folder as &lt;name&gt;_yyyyMMddHHmmss&lt;ext&gt;; its path, or "" on failure.</summary>
        Public Shared Function DoBackup(ByVal dbPath As String, ByVal folder As String) As String
            Dim target As String = folder & Path.GetFileNameWithoutExtension(dbPath.Replace("\", "/")) & "_" & Date.Now.ToString("yyyyMMddHHmmss") & Path.GetExtension(dbPath)
            Return If(Run(dbPath, "VACUUM INTO ?", If(Path.DirectorySeparatorChar = "/"c, target.Replace("\", "/"), target)), target, "")
        End Function

    End Class

End Namespace
