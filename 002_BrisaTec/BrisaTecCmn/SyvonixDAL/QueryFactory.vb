Imports System.Text.RegularExpressions
Imports SyvonixCommon

Namespace SyvonixDAL

    Public Class QueryFactory

        ''' <summary>A query on the main database, BrisaTec.mdb in the DbFolder setting.</summary>
        Public Shared Function GetQuery() As Query
            Return New Query(AppSettings.GetInstance()(AppSettings.eKey.DbFolder) & "BrisaTec.mdb")
        End Function

        ''' <summary>A query on another database: a file path or a connection string naming it as Data Source.
        ''' When it cannot be opened, LastException says why.</summary>
        Public Shared Function GetQuery(ByVal connection As String) As Query
            Dim m As Match = Regex.Match(connection & "", "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
            Return New Query(If(m.Success, m.Groups(1).Value, connection & ""))
        End Function

    End Class

End Namespace
