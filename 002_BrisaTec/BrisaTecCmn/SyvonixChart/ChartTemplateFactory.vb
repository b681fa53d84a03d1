Imports SyvonixUsers

Namespace SyvonixChart

    Public Interface IChartTemplate
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property ApplyTo As Integer
        ReadOnly Property CreatedBy As Integer
    End Interface

    Public Interface IChartTemplateCollection
        Inherits SyvonixCommon.IBasicList(Of IChartTemplate)
    End Interface

    ''' <summary>Chart templates; none are stored by this library.</summary>
    Public Class ChartTemplateFactory
        Private Class ChartTemplateCollection
            Inherits SyvonixCommon.BasicList(Of IChartTemplate)
            Implements IChartTemplateCollection
        End Class

        Public Shared Function GetChartTemplateCollection(ByVal user As User) As IChartTemplateCollection
            Return New ChartTemplateCollection()
        End Function
    End Class

End Namespace
