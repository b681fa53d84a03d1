Namespace BrisaTecCmn.AskiaCommon.TemporaryResourcesCollector

    Public Class CollectorFactory

        ''' <summary>The collector of the web site's temporary folder.</summary>
        Public Shared Function GetMainCollector() As ICollector
            Return New TempFolderCollector(SyvonixCommon.AppContext.GetTempRootDirectory())
        End Function

    End Class

End Namespace
