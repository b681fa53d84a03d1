Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>Groups not deleted, by name.</summary>
    Partial Public Class GroupCollection
        Inherits List(Of Group)

        ''' <summary>
        ''' Lists every non-deleted group.
        ''' </summary>
        Public Sub New()
            Me.New("")
        End Sub

        ''' <summary>
        ''' The where text is appended after "isDeleted=0", so it must begin with " AND ". Its ?
        ''' placeholders take values in order; for example, Company.LoadGroups passes " AND
        ''' CompanyId=?" with the company's Id.
        ''' </summary>
        Friend Sub New(ByVal where As String, ByVal ParamArray values() As Object)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Groups WHERE isDeleted=0" & where & " ORDER BY GroupName", values)
            If reader Is Nothing Then Return
            While reader.Read()
                Dim item As New Group()
                item.Load(reader)
                Add(item)
            End While
            reader.Close()
        End Sub

        ''' <summary>
        ''' Searches only the loaded list and gives Nothing when the id is absent.
        ''' </summary>
        Public Function GetObjectById(ByVal id As Integer) As Group
            Return Find(Function(g) g.Id = id)
        End Function

    End Class

End Namespace
