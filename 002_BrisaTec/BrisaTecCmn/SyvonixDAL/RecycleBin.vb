Imports SyvonixCommon

Namespace SyvonixDAL

    ''' <summary>
    ''' DbMap has no members of its own; FieldsSearch.Tables drives both how the recycle bin loads
    ''' its rows and which tables it empties.
    ''' </summary>
    Public Class DbMap
        Public Class FieldsSearch
            ''' <summary>Class name of the deleted objects, their table, key and name columns.</summary>
            Friend Shared ReadOnly Tables As String()() = {
                New String() {"Company", "AV_Companies", "CompanyId", "CompanyName"}, New String() {"Group", "AV_Groups", "GroupId", "GroupName"},
                New String() {"Right", "AV_Rights", "RightId", "RightName"}, New String() {"User", "AV_Users", "UserId", "UserName"},
                New String() {"Survey", "AV_Surveys", "SurveyId", "Name"}, New String() {"PlugIn", "AV_PlugIns", "PlugInId", "Name"},
                New String() {"ProfileQuestions", "AV_Survey_Profiles", "SurveyProfileId", "SurveyProfileName"},
                New String() {"PortfolioItem", "AV_Portfolio_Items", "PortfolioItemId", "Name"}}

            ''' <summary>The table of the objects of that class, "" when unknown.</summary>
            Public Shared Function GetTableName(ByVal typeName As String) As String
                ' When no row's first entry equals typeName, FirstOrDefault gives Nothing and the
                ' If falls back to a two-entry array, so index 1 yields "" rather than throwing;
                ' for example "Survey" gives "AV_Surveys".
                Return If(Tables.FirstOrDefault(Function(t) t(0) = typeName), {"", ""})(1)
            End Function
        End Class
    End Class

    ''' <summary>The deleted rows (isDeleted set, DeletionDate the OLE date of the deletion) of the tables of DbMap.</summary>
    Public Class RecycleBin
        Implements IExceptionnable

        ''' <summary>
        ''' Carries only the key, name and deletion date of one deleted row; Save and Delete always
        ''' return False, because the bin changes rows only through Remove, Restore and RemoveAll.
        ''' </summary>
        Private MustInherit Class BinItem
            Implements IDbObject
            Public Property Id As Integer Implements IDbObject.Id
            Public Property Name As String Implements IDbObject.Name
            Public Property DeletionDate As Double Implements IDbObject.DeletionDate
            Public Function Save() As Boolean Implements IDbObject.Save
                Return False
            End Function
            Public Function Delete() As Boolean Implements IDbObject.Delete
                Return False
            End Function
        End Class
        ''' <summary>
        ''' There is one empty subclass for each first entry of Tables, and the constructor finds it
        ''' by that exact name through reflection. A class name must match its entry, and a new row
        ''' in Tables needs a class here, or creating the item fails.
        ''' </summary>
        Private Class Company : Inherits BinItem : End Class
        Private Class Group : Inherits BinItem : End Class
        Private Class Right : Inherits BinItem : End Class
        Private Class User : Inherits BinItem : End Class
        Private Class Survey : Inherits BinItem : End Class
        Private Class PlugIn : Inherits BinItem : End Class
        Private Class ProfileQuestions : Inherits BinItem : End Class
        Private Class PortfolioItem : Inherits BinItem : End Class

        ''' <summary>
        ''' Holds the rows of all tables in the order of Tables, each table sorted by DeletionDate
        ''' ascending. It is filled once by the constructor and is not refreshed by Remove, Restore
        ''' or RemoveAll.
        ''' </summary>
        Private ReadOnly _items As New List(Of IDbObject)
        ''' <summary>
        ''' Set only by Run when a statement fails; a later success leaves the old exception in
        ''' place.
        ''' </summary>
        Private _lastException As Exception

        Public Sub New()
            For Each t As String() In DbMap.FieldsSearch.Tables
                ' A new query is opened for each table. The column list puts key, name and date at
                ' positions 0, 1 and 2, which the loop below reads by index.
                Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT " & t(2) & "," & t(3) & ",DeletionDate FROM " & t(1) & " WHERE isDeleted<>0 ORDER BY DeletionDate")
                ' A table whose reader cannot be obtained is skipped, so the bin simply lacks its
                ' rows.
                If reader Is Nothing Then Continue For
                While reader.Read()
                    Dim item As BinItem = DirectCast(Activator.CreateInstance(GetType(RecycleBin).GetNestedType(t(0), Reflection.BindingFlags.NonPublic)), BinItem)
                    item.Id = Converter.ToInt(reader(0))
                    ' Concatenating with "" turns a null name into an empty string.
                    item.Name = reader(1) & ""
                    item.DeletionDate = Converter.ToDouble(reader(2))
                    _items.Add(item)
                End While
                reader.Close()
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Positions run from 0 to Count minus 1; the item's runtime class name is the first entry
        ''' of Tables for the table it came from.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As IDbObject
            Get
                Return _items(index)
            End Get
        End Property

        Public ReadOnly Property LastException As Exception Implements IExceptionnable.LastException
            Get
                Return _lastException
            End Get
        End Property

        ''' <summary>
        ''' All stops at the first table whose delete fails, so later tables are untouched and the
        ''' result is False. Each statement runs on its own, so tables already emptied stay emptied.
        ''' </summary>
        Public Function RemoveAll() As Boolean
            Return DbMap.FieldsSearch.Tables.All(Function(t) Run("DELETE FROM " & t(1) & " WHERE isDeleted<>0"))
        End Function

        ''' <summary>
        ''' table is the table name, the second entry of Tables such as "AV_Users", not the class
        ''' name. Only a row still flagged as deleted is removed.
        ''' </summary>
        Public Function Remove(ByVal table As String, ByVal id As Integer) As Boolean
            Return Run("DELETE FROM " & table & " WHERE isDeleted<>0 AND " & KeyOf(table) & "=?", id)
        End Function

        ''' <summary>
        ''' Clears the flag and zeroes DeletionDate for the row of that id, whether or not it was
        ''' flagged.
        ''' </summary>
        Public Function Restore(ByVal table As String, ByVal id As Integer) As Boolean
            Return Run("UPDATE " & table & " SET isDeleted=0,DeletionDate=0 WHERE " & KeyOf(table) & "=?", id)
        End Function

        ''' <summary>
        ''' First throws for a table that is not in Tables, so Remove and Restore throw for it
        ''' rather than return False; "AV_Groups" gives "GroupId".
        ''' </summary>
        Private Shared Function KeyOf(ByVal table As String) As String
            Return DbMap.FieldsSearch.Tables.First(Function(t) t(1) = table)(2)
        End Function

        ''' <summary>
        ''' Reports failure through the return value and LastException instead of throwing; values
        ''' fill the ? markers in order.
        ''' </summary>
        Private Function Run(ByVal sql As String, ByVal ParamArray values() As Object) As Boolean
            Dim query As Query = QueryFactory.GetQuery()
            If query.Execute(sql, values) Then Return True
            _lastException = query.LastException
            Return False
        End Function

    End Class

End Namespace
