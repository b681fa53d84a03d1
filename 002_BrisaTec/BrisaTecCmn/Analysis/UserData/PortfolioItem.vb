Imports SyvonixCommon
Imports SyvonixSurvey

Namespace Analysis.UserData

    Public Interface IPortfolioSettings
        Property ExportOptions As Analysis.XTab.IMergeOptionsExport
    End Interface

    Public Class PortfolioSettings
        Implements IPortfolioSettings
        ''' <summary>
        ''' Stays Nothing until the options are read or set; a Nothing value is saved as the
        ''' defaults.
        ''' </summary>
        Private _options As XTab.IMergeOptionsExport

        ''' <summary>The options as kept in AV_Folders ("": the defaults).</summary>
        Friend Property ExportOptionsXml As String
            Get
                ' Nothing is saved as "", so the column stays empty while the defaults are in use.
                Return If(_options Is Nothing, "", _options.ToXml())
            End Get
            Set(ByVal value As String)
                ' An empty column gives Nothing, and ExportOptions then creates fresh defaults on
                ' its first read.
                _options = If(value = "", Nothing, XTab.MergeOptionsFactory.GetExportOptions(XTab.MergeOptionsFactory.ToElement(value)))
            End Set
        End Property

        ''' <summary>The one object that the callers edit and that ExportOptionsXml saves.</summary>
        Public Property ExportOptions As XTab.IMergeOptionsExport Implements IPortfolioSettings.ExportOptions
            Get
                ' Created once and kept, so changes made to the returned object are the ones
                ' ExportOptionsXml later saves.
                If _options Is Nothing Then _options = New XTab.MergeOptionsExport()
                Return _options
            End Get
            Set(ByVal value As XTab.IMergeOptionsExport)
                _options = value
            End Set
        End Property
    End Class

    ''' <summary>An item of a portfolio folder (AV_Portfolio_Items): a saved analysis, its place and loading options.</summary>
    Public Interface IPortfolioItem
        Inherits ISurveyObject, IExceptionnable
        Property PortfolioId As Integer
        Property LoadingOptions As IPortfolioItemLoadingOptions
        Property Definition As Object
        Sub ChangeOrder(ByVal order As Integer)
        Overloads Function Save(ByVal context As XTab.IXTabDefinitionContext) As Boolean
    End Interface

    Friend Class PortfolioItem
        Inherits DbItem
        Implements IPortfolioItem

        Private _portfolioId As Integer
        Friend ItemOrder As Integer
        ''' <summary>
        ''' Every new item starts with the default loading options, and Fill replaces them with the
        ''' stored ones.
        ''' </summary>
        Private _options As IPortfolioItemLoadingOptions = PortfolioFactory.GetPortfolioItemLoadingOptions()

        Protected Overrides ReadOnly Property Table As String = "AV_Portfolio_Items"
        Protected Overrides ReadOnly Property Key As String = "PortfolioItemId"

        Protected Overrides Function Values() As Dictionary(Of String, Object)
            ' The loading options are stored as their <o/> XML and Definition as SerializerBase
            ' text.
            Return New Dictionary(Of String, Object) From {{"Name", Name}, {"PortfolioId", _portfolioId}, {"ItemOrder", ItemOrder}, {"LoadingOptions", _options.ToXml()}, {"Definition", SerializerBase(Of Object).ToText(Definition)}}
        End Function

        Friend Overrides Sub Fill(ByVal row As DataRow)
            _id = ToInt(row(Key))
            Name = row("Name") & ""
            _portfolioId = ToInt(row("PortfolioId"))
            ItemOrder = ToInt(row("ItemOrder"))
            ' Column text that is empty or not XML gives the default loading options.
            _options = PortfolioFactory.GetPortfolioItemLoadingOptions(row("LoadingOptions") & "")
            ' An empty Definition column leaves Definition unchanged, which is Nothing for a newly
            ' built item.
            If row("Definition") & "" <> "" Then Definition = SerializerBase(Of Object).FromText(row("Definition"))
        End Sub

        ''' <summary>The saved cross-tab definition (kept serialised in the column Definition).</summary>
        Public Property Definition As Object Implements IPortfolioItem.Definition

        ''' <summary>Saves the item in the survey of the context.</summary>
        Public Overloads Function Save(ByVal context As XTab.IXTabDefinitionContext) As Boolean Implements IPortfolioItem.Save
            ' SurveyId is taken from the context before the base Save writes the item.
            SurveyId = context.SurveyId
            Return Save()
        End Function

        Public Property PortfolioId As Integer Implements IPortfolioItem.PortfolioId
            Get
                Return _portfolioId
            End Get
            Set(ByVal value As Integer)
                _portfolioId = value
            End Set
        End Property

        Public Property LoadingOptions As IPortfolioItemLoadingOptions Implements IPortfolioItem.LoadingOptions
            Get
                Return _options
            End Get
            Set(ByVal value As IPortfolioItemLoadingOptions)
                _options = value
            End Set
        End Property

        Public Sub ChangeOrder(ByVal order As Integer) Implements IPortfolioItem.ChangeOrder
            ' The new order is written at once through Save.
            ItemOrder = order
            Save()
        End Sub

        ''' <summary>Sends the item to the recycle bin.</summary>
        Public Overrides Function Delete() As Boolean
            Try
                ' The row stays in the table, marked isDeleted=-1 with the deletion time as an OLE
                ' Automation date; Portfolio.Items reads only rows with isDeleted=0.
                Run("UPDATE AV_Portfolio_Items SET isDeleted=-1,DeletionDate=? WHERE PortfolioItemId=?", Date.Now.ToOADate(), _id)
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function
    End Class

End Namespace
