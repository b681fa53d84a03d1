Namespace Analysis.XTab

    Public Enum eXTabResultType
        e_XTabListing = 0
        e_XTabChart = 1
    End Enum

    Public Interface IXTabResultContext
        ReadOnly Property CurrentPage As Integer
        ReadOnly Property Title As String
    End Interface

    ''' <summary>A page of results (a table or a chart).</summary>
    Public Interface IXTabResultPage
        ReadOnly Property Type As eXTabResultType
        ReadOnly Property Context As IXTabResultContext
        Function GenerateOutputs() As Boolean
    End Interface

    ''' <summary>The result pages of a run cross-tab, found by InputKey.</summary>
    Public Interface IXTabResults
        Inherits IEnumerable(Of IXTabResultPage)
        ReadOnly Property InputKey As String
        ReadOnly Property OutputKey As String
        Property Name As String
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IXTabResultPage
    End Interface

    Partial Public Class XTabFactory
        ''' <summary>The results of the runs of the site, by InputKey; the run adds its results here.</summary>
        Public Shared ReadOnly ResultsCache As New Concurrent.ConcurrentDictionary(Of String, IXTabResults)

        ''' <summary>The results of a run cross-tab, Nothing when unknown.</summary>
        Public Shared Function GetResults(ByVal inputKey As String) As IXTabResults
            Dim results As IXTabResults = Nothing
            ResultsCache.TryGetValue(inputKey & "", results)
            Return results
        End Function
    End Class

End Namespace
