Namespace SyvonixDAL

    ''' <summary>An object stored as one row of a table.</summary>
    Public Interface IDbObject
        ReadOnly Property Id() As Integer
        Property Name() As String
        ''' <summary>OLE Automation date of the deletion (objects in the recycle bin).</summary>
        ReadOnly Property DeletionDate() As Double
        Function Save() As Boolean
        Function Delete() As Boolean
    End Interface

End Namespace
