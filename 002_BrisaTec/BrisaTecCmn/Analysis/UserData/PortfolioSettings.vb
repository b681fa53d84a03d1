Imports Analysis.XTab

Namespace Analysis.UserData

    Public Interface IPortfolioSettings
        Property ExportOptions As IMergeOptionsExport
    End Interface

    Partial Public Interface IPortfolio
        ReadOnly Property Settings As IPortfolioSettings
    End Interface

    Public Class PortfolioSettings
        Implements IPortfolioSettings
        Public Property ExportOptions As IMergeOptionsExport = New MergeOptionsExport() Implements IPortfolioSettings.ExportOptions
    End Class

    ''' <summary>The export options are kept as XML in the column Settings (until the analysis session part brings its own portfolio settings).</summary>
    Partial Friend Class Portfolio
        Public ReadOnly Property Settings As IPortfolioSettings = New PortfolioSettings() Implements IPortfolio.Settings

        Protected Overrides Function Values() As Dictionary(Of String, Object)
            Dim v As Dictionary(Of String, Object) = MyBase.Values()
            v("Settings") = Settings.ExportOptions.ToXml()
            Return v
        End Function

        Friend Overrides Sub Fill(ByVal row As DataRow)
            MyBase.Fill(row)
            If row("Settings") & "" <> "" Then Settings.ExportOptions = MergeOptionsFactory.GetExportOptions(MergeOptionsFactory.ToElement(row("Settings")))
        End Sub
    End Class


End Namespace
