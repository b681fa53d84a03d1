Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>Companies not deleted, by name.</summary>
    Partial Public Class CompanyCollection
        Inherits List(Of Company)

        ''' <summary>
        ''' Creates one Company per non-deleted row, sorted by name. The list is empty when
        ''' GetReader gives Nothing.
        ''' </summary>
        Public Sub New()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Companies WHERE isDeleted=0 ORDER BY CompanyName")
            If reader Is Nothing Then Return
            While reader.Read()
                Dim item As New Company()
                item.Load(reader)
                Add(item)
            End While
            reader.Close()
        End Sub

        ''' <summary>
        ''' Searches only the loaded list. List.Find gives Nothing when no company has that id.
        ''' </summary>
        Public Function GetObjectById(ByVal id As Integer) As Company
            Return Find(Function(c) c.Id = id)
        End Function

    End Class

End Namespace
