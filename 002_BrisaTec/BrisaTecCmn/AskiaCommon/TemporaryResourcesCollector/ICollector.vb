Namespace BrisaTecCmn.AskiaCommon.TemporaryResourcesCollector

    Public Interface ICollector
        ''' <summary>Deletes the temporary resources that have expired.</summary>
        Sub Collect()
    End Interface

End Namespace
