Imports SyvonixDAL

Namespace SyvonixUsers

    Partial Public Class User

        ''' <summary>Gives all this user's data (sub-populations, profiles, folders (portfolios), tasks, calculated questions,
        ''' own survey settings) to another user.</summary>
        Public Function ReAssignData(ByVal targetUserId As Integer) As Boolean
            Dim query As Query = QueryFactory.GetQuery()
            ' The target is loaded, and an Id of 0 means no row was read, so an unknown user stops
            ' the transfer before any table changes.
            If New User(targetUserId).Id = 0 Then
                _LastException = New ArgumentException("User " & targetUserId & " not found")
                Return False
            End If
            ' Tables are updated one after another with no transaction; a failure returns False
            ' with the query's exception, and tables already updated keep the target's id.
            For Each table As String In {"AV_Survey_SubPopulations", "AV_Survey_Profiles", "AV_Folders", "AV_Tasks", "AV_CalculatedQuestions", "AV_Survey_Settings"}
                If Not query.Execute("UPDATE " & table & " SET UserId=? WHERE UserId=?", targetUserId, Id) Then
                    _LastException = query.LastException
                    Return False
                End If
            Next
            Return True
        End Function

    End Class

End Namespace
