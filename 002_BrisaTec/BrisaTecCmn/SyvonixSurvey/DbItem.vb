Imports SyvonixCommon
Imports SyvonixDAL
Namespace SyvonixSurvey

    ''' <summary>A survey object stored as one row: Name and SurveyId plus the columns of Values.</summary>
    Public Interface ISurveyObject
        Inherits IDbObject
        Property SurveyId As Integer
    End Interface

    <Serializable> Public MustInherit Class DbItem
        Implements ISurveyObject, IExceptionnable

        Protected _id As Integer
        Protected _lastException As Exception
        Public Property SurveyId As Integer Implements ISurveyObject.SurveyId

        Protected MustOverride ReadOnly Property Table As String
        Protected MustOverride ReadOnly Property Key As String

        Protected Overridable Function Values() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"Name", Name}, {"SurveyId", SurveyId}}
        End Function

        Friend Overridable Sub Fill(ByVal row As DataRow)
            _id = ToInt(row(Key))
            Name = row("Name") & ""
            SurveyId = ToInt(row("SurveyId"))
        End Sub

        Friend Sub SetId(ByVal id As Integer)
            _id = id
        End Sub

        Public ReadOnly Property Id As Integer Implements IDbObject.Id
            Get
                Return _id
            End Get
        End Property

        Public Property Name As String = "" Implements IDbObject.Name

        Public ReadOnly Property DeletionDate As Double Implements IDbObject.DeletionDate

        Public ReadOnly Property LastException As Exception Implements IExceptionnable.LastException
            Get
                Return _lastException
            End Get
        End Property

        ''' <summary>Inserts the row (Id is then set) or updates it.</summary>
        Public Function Save() As Boolean Implements IDbObject.Save
            Dim v As Dictionary(Of String, Object) = Values()
            Try
                If _id = 0 Then
                    _id = Insert("INSERT INTO " & Table & " (" & String.Join(",", v.Keys) & ") VALUES (" & String.Join(",", v.Keys.Select(Function(k) "?")) & ")", v.Values.ToArray())
                Else
                    CheckSaved()
                    Run("UPDATE " & Table & " SET " & String.Join(",", v.Keys.Select(Function(k) k & "=?")) & " WHERE " & Key & "=?", v.Values.Concat({_id}).ToArray())
                End If
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

        Public Overridable Function Delete() As Boolean Implements IDbObject.Delete
            Try
                CheckSaved()
                Run("DELETE FROM " & Table & " WHERE " & Key & "=?", _id)
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

        ''' <summary>The rows that a user sees by their save level (ApplyTo 1 his own, 2 his group's, 3 his company's, 4 everybody's);
        ''' its values: the user (-1 for a group), then his group twice.</summary>
        Friend Const SAVE_LEVELS As String = "(UserId=? AND ApplyTo=1 OR ApplyTo=2 AND UserId IN (SELECT UserId FROM AV_Users WHERE GroupId=?) OR ApplyTo=3 AND UserId IN " &
            "(SELECT UserId FROM AV_Users u JOIN AV_Groups g ON u.GroupId=g.GroupId WHERE g.CompanyId=(SELECT CompanyId FROM AV_Groups WHERE GroupId=?)) OR ApplyTo=4)"

        ''' <summary>The saved items of a table, read by a WHERE clause.</summary>
        Friend Shared Function Load(Of T As {DbItem, New})(ByVal where As String, ByVal ParamArray values() As Object) As BasicList(Of T)
            Dim list As New BasicList(Of T)
            Dim item As New T()
            For Each row As DataRow In Rows("SELECT * FROM " & item.Table & " WHERE " & where & " ORDER BY Name", values)
                item = New T()
                item.Fill(row)
                list.Add(item)
            Next
            Return list
        End Function

        ''' <summary>The saved item; for an unknown id Nothing, or when orUnsaved an item that bears the id, named "",
        ''' whose Save and Delete fail.</summary>
        Friend Shared Function LoadOne(Of T As {DbItem, New})(ByVal id As Integer, Optional ByVal orUnsaved As Boolean = False) As T
            Dim item As New T()
            item.SetId(id)
            Return If(Load(Of T)(item.Key & "=?", id).FirstOrDefault(), If(orUnsaved, item, Nothing))
        End Function

        ''' <summary>Throws when no row bears the item's id.</summary>
        Private Sub CheckSaved()
            If Rows("SELECT " & Key & " FROM " & Table & " WHERE " & Key & "=?", _id).Count = 0 Then Throw New InvalidOperationException("No item " & _id & " in " & Table & ".")
        End Sub
    End Class

End Namespace
