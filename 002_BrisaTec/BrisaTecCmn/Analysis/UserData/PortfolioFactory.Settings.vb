Namespace Analysis.UserData

    Partial Public Class PortfolioFactory
        ''' <summary>
        ''' Each call returns new settings whose export options are created on first read.
        ''' </summary>
        Public Shared Function GetPortfolioSettings() As IPortfolioSettings
            Return New PortfolioSettings()
        End Function
    End Class

End Namespace
