Namespace Analysis.XTab
    ' The least of issue 10's cross-tab run (results of a run, a table page, IXTab) that the export and the portfolio
    ' cache use, written before that issue lands: its own definitions replace this file.

    <Serializable> Public Class XTabResults
        Inherits SyvonixCommon.BasicList(Of IXTabResultPage)
        Implements IXTabResults
        Public ReadOnly Property InputKey As String = Guid.NewGuid().ToString("N") Implements IXTabResults.InputKey
        Public ReadOnly Property OutputKey As String = Guid.NewGuid().ToString("N") Implements IXTabResults.OutputKey
        Public Property Name As String = "" Implements IXTabResults.Name
        Private ReadOnly Property CountOf As Integer Implements IXTabResults.Count
            Get
                Return Count
            End Get
        End Property
        Private ReadOnly Property ItemAt(ByVal index As Integer) As IXTabResultPage Implements IXTabResults.Item
            Get
                Return Me(index)
            End Get
        End Property
    End Class

    ''' <summary>One table: the responses of a row question (then Total) by those of a column question (then Total), per calculation.</summary>
    <Serializable> Public Class XTabResultPage
        Implements IXTabResultPage
        Public RowCaption, ColumnCaption As String
        Public RowCaptions, ColumnCaptions As List(Of String)
        Public Calculations As New List(Of String)
        ''' <summary>Values(calculation)(row, column), Total last.</summary>
        Public Values As New List(Of Double(,))
        Public ReadOnly Property Type As eXTabResultType Implements IXTabResultPage.Type
        Public ReadOnly Property Context As IXTabResultContext Implements IXTabResultPage.Context
        Public Function GenerateOutputs() As Boolean Implements IXTabResultPage.GenerateOutputs
            Return True
        End Function
    End Class

    Public Interface IMergeOptions
        Property Export As IMergeOptionsExport
    End Interface

    Public Interface IXTab
        ReadOnly Property Results As IXTabResults
        ReadOnly Property LastException As Exception
        Function Execute() As Boolean
    End Interface

    Partial Public Class XTabFactory
        Private Class XTab
            Implements IXTab
            Public Property Results As IXTabResults = New XTabResults() Implements IXTab.Results
            Public ReadOnly Property LastException As Exception = New NotSupportedException("Cross-tabs are computed by the analysis stand-in of issue 10") Implements IXTab.LastException
            Public Function Execute() As Boolean Implements IXTab.Execute
                Return False
            End Function
        End Class

        Public Shared Function GetXTab(ByVal definition As Object) As IXTab
            Return New XTab()
        End Function

        ''' <summary>The cross-tab definition of the session (issue 10 builds it from the panels).</summary>
        Public Shared Function GetDefinitionFromWebCache() As Object
            Return SyvonixCommon.WebCache.GetValue("XTabDefinition")
        End Function
    End Class

End Namespace
