Namespace Analysis.XTab
    ' The least of issue 10's result types (cross-tab results) and of the export options that XTabResultController reads,
    ' written before that issue lands: its own definitions replace this file.

    Public Interface IMergeOptionsExport
        Property IsOneTabPerSheet As Boolean
        Function ToXml() As String
    End Interface

    Public Interface IXTabResultPage
        ReadOnly Property Output As String
        Sub GenerateOutputs()
    End Interface

    Public Interface IXTabResults
        Inherits SyvonixCommon.IBasicList(Of IXTabResultPage)
        ReadOnly Property InputKey As String
        Property Name As String
    End Interface

    <Serializable> Public Class XTabResults
        Inherits SyvonixCommon.BasicList(Of IXTabResultPage)
        Implements IXTabResults
        Public ReadOnly Property InputKey As String = Guid.NewGuid().ToString("N") Implements IXTabResults.InputKey
        Public Property Name As String = "" Implements IXTabResults.Name
    End Class

    ''' <summary>One table: the responses of a row question (then Total) by those of a column question (then Total), per calculation.</summary>
    <Serializable> Public Class XTabResultPage
        Implements IXTabResultPage
        Public RowCaption, ColumnCaption As String
        Public RowCaptions, ColumnCaptions As List(Of String)
        Public Calculations As New List(Of String)
        ''' <summary>Values(calculation)(row, column), Total last.</summary>
        Public Values As New List(Of Double(,))
        Public Property Output As String = "" Implements IXTabResultPage.Output
        Public Sub GenerateOutputs() Implements IXTabResultPage.GenerateOutputs
        End Sub
    End Class

End Namespace

Namespace Analysis.XTab

    Partial Public Class XTabFactory
        ''' <summary>The cross-tab definition of the session (issue 10 builds it from the panels).</summary>
        Public Shared Function GetDefinitionFromWebCache() As Object
            Return SyvonixCommon.WebCache.GetValue("XTabDefinition")
        End Function
    End Class

End Namespace

Namespace Analysis.XTab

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
    End Class

End Namespace
