Namespace SyvonixDAL

    ''' <summary>Statements that Query.Execute runs in one transaction.</summary>
    Public Class QueryTransaction
        Inherits List(Of String)
    End Class

End Namespace
