Namespace SyvonixChart

    Public Interface IChartBuilder
        Function CreateGraph() As Boolean
    End Interface

    ''' <summary>Draws the template over the data into an image file of TemporaryDirectoryPath.</summary>
    Public Class ChartBuilder
        Implements IChartBuilder
        ''' <summary>
        ''' Holds only the file name of the last image CreateGraph made. Call CreateGraph before
        ''' ToHTML; until then this is Nothing and the tag's src ends with "/".
        ''' </summary>
        Private _file As String
        Public Property Data As ChartData
        Public Property Template As IChartTemplate
        Public Property TemporaryDirectoryPath As String
        Public Property ChartHeight As Integer = 350
        Public Property ChartWidth As Integer = 420
        Public Property LastException As Exception

        Public Function CreateGraph() As Boolean Implements IChartBuilder.CreateGraph
            Try
                ' A new GUID in the N format gives a fresh name on every call. JPEG gets .jpg, and
                ' every other format, including SVG and FLASH, gets .png.
                _file = Guid.NewGuid().ToString("N") & If(Template.ImageFormat = eImageFormat.JPEG, ".jpg", ".png")
                ' A template without a definition is drawn with the defaults of a new
                ' ChartDefinition. The directory path is joined with no separator, so it must end
                ' with one.
                ChartRenderer.Render(If(Template.Definition, New ChartDefinition()), Data, ChartWidth, ChartHeight, TemporaryDirectoryPath & _file)
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            End Try
        End Function

        ''' <summary>The image tag of the file written by CreateGraph, under the folder URL.</summary>
        Public Function ToHTML(ByVal folderUrl As String) As String
            ' TrimEnd stops a URL that already ends in "/" from producing "//" before the file
            ' name.
            Return String.Format("<img src=""{0}/{1}"" width=""{2}"" height=""{3}"" alt="""" />", folderUrl.TrimEnd("/"c), _file, ChartWidth, ChartHeight)
        End Function
    End Class

    ''' <summary>
    ''' Adds nothing: it draws exactly as ChartBuilder does.
    ''' </summary>
    Public Class ChartToNevron
        Inherits ChartBuilder
    End Class

    Public Class ChartToDundas
        Inherits ChartBuilder
    End Class

End Namespace
