Namespace SyvonixUsers

    ''' <summary>The rights not deleted, by name.</summary>
    Partial Public Class RightCollection
        Inherits List(Of Right)

        ''' <summary>
        ''' Builds the list from every right whose isDeleted is 0, ordered by RightName, passing
        ''' each id to the Right constructor.
        ''' </summary>
        Public Sub New()
            AddRange(EntityStore.Ids("SELECT RightId FROM AV_Rights WHERE isDeleted=0 ORDER BY RightName").Select(Function(id) New Right(id)))
        End Sub

        Public Function GetObjectById(ByVal id As Integer) As Right
            ' Searches only the loaded list; gives the type's default when no right has that id.
            Return Find(Function(r) r.Id = id)
        End Function

    End Class

End Namespace
