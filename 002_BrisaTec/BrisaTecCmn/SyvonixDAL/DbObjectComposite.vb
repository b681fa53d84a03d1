Namespace SyvonixDAL

    Public Class DbObjectComposite

        ''' <summary>Whether table has a row whose idColumn is id (table and column are names the code gives).</summary>
        Public Shared Function IsExist(ByVal table As String, ByVal idColumn As String, ByVal id As Integer) As Boolean
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT " & idColumn & " FROM " & table & " WHERE " & idColumn & "=?", id)
            If dr Is Nothing Then Return False
            Using dr
                Return dr.Read()
            End Using
        End Function

    End Class

End Namespace
