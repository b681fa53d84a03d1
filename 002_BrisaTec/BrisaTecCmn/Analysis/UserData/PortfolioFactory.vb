Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixUsers

Namespace Analysis.UserData

    Public Enum ePortfolioItemLoadingType
        [Static] = 0
        Dynamic = 1
        ''' <summary>
        ''' The long names reuse the values 0 and 1, so either spelling converts to the same stored
        ''' number.
        ''' </summary>
        ePortfolioItemLoadingOptionsStatic = 0
        ePortfolioItemLoadingOptionsDynamic = 1
    End Enum

    ''' <summary>How the items of a portfolio are loaded, by key ("XTabSettings"); XML &lt;o key="n"/&gt;.</summary>
    Public Interface IPortfolioItemLoadingOptions
        Inherits IEnumerable(Of KeyValuePair(Of String, ePortfolioItemLoadingType))
        Default Property Item(ByVal key As String) As ePortfolioItemLoadingType
        Function ToXml() As String
        Sub Update(ByVal key As String, ByVal value As ePortfolioItemLoadingType)
    End Interface

    ''' <summary>The text file that tells what an import did.</summary>
    Public Interface IPortfolioReport
        ReadOnly Property FilePath As String
        Sub Add(ByVal line As String)
    End Interface

    Public Interface IPortfolio
        Inherits IScriptedObject, IExceptionnable
        ReadOnly Property Items As IBasicList(Of IPortfolioItem)
        ReadOnly Property Settings As IPortfolioSettings
        Function GetKey() As String
        Function CopyTo(ByVal adaptor As SyvonixScripting.ISyvonixScriptAdapator, ByVal map As ISurveysEquivalenceMap, ByVal report As IPortfolioReport) As IPortfolio
    End Interface

    Public Interface IPortfolioCollection
        Inherits IBasicList(Of IPortfolio)
    End Interface

    ''' <summary>A portfolio (folder) of AV_Folders; its definition is kept in Script.</summary>
    Friend Class Portfolio
        Inherits ScriptedItem
        Implements IPortfolio

        Protected Overrides ReadOnly Property Table As String = "AV_Folders"
        Protected Overrides ReadOnly Property Key As String = "FolderId"

        Public Function CopyTo(ByVal adaptor As SyvonixScripting.ISyvonixScriptAdapator, ByVal map As ISurveysEquivalenceMap, ByVal report As IPortfolioReport) As IPortfolio Implements IPortfolio.CopyTo
            ' The copy is made by the base class's Copy, which receives the adaptor and the
            ' report.
            Return Copy(Of Portfolio)(adaptor, report)
        End Function

        ''' <summary>
        ''' The export options live here; Values saves them to the ExportOptions column and Fill
        ''' reads them back.
        ''' </summary>
        Private ReadOnly _settings As New PortfolioSettings()
        Public ReadOnly Property Settings As IPortfolioSettings Implements IPortfolio.Settings
            Get
                Return _settings
            End Get
        End Property

        Protected Overrides Function Values() As Dictionary(Of String, Object)
            ' A new portfolio (id 0) that has no owner is saved as the current user's.
            If _id = 0 AndAlso UserId = 0 Then UserId = AppContext.GetUserId()
            Dim v As Dictionary(Of String, Object) = MyBase.Values()
            v("ExportOptions") = _settings.ExportOptionsXml
            v("ApplyTo") = ApplyTo
            Return v
        End Function

        Friend Overrides Sub Fill(ByVal row As DataRow)
            MyBase.Fill(row)
            ' Appending "" turns a DBNull column into an empty string, which PortfolioSettings
            ' reads as the default options.
            _settings.ExportOptionsXml = row("ExportOptions") & ""
            ApplyTo = ToInt(row("ApplyTo"))
        End Sub

        '''<summary>The items of the folder, in their order.</summary>
        Public ReadOnly Property Items As IBasicList(Of IPortfolioItem) Implements IPortfolio.Items
            Get
                ' Items set by GetPorfolioFromAnalyseXml are returned as they are. Otherwise the
                ' items not deleted are read from the database on every call and sorted by
                ' ItemOrder, so each call returns a new list.
                If _items IsNot Nothing Then Return _items
                Return New BasicList(Of IPortfolioItem)(DbItem.Load(Of PortfolioItem)("isDeleted=0 AND PortfolioId=?", Id).OrderBy(Function(i) i.ItemOrder))
            End Get
        End Property

        Public Function GetKey() As String Implements IPortfolio.GetKey
            Return CStr(Id)
        End Function
    End Class

    Friend Class PortfolioCollection
        Inherits BasicList(Of IPortfolio)
        Implements IPortfolioCollection
    End Class

    Public Class PortfolioFactory

        Private Class LoadingOptions
            Implements IPortfolioItemLoadingOptions
            ''' <summary>
            ''' The dictionary starts with XTabSettings set to Dynamic and keys are never removed,
            ''' so ToXml always writes that key.
            ''' </summary>
            Public ReadOnly Values As New Dictionary(Of String, ePortfolioItemLoadingType) From {{"XTabSettings", ePortfolioItemLoadingType.Dynamic}}

            Public Sub Update(ByVal key As String, ByVal value As ePortfolioItemLoadingType) Implements IPortfolioItemLoadingOptions.Update
                Values(key) = value
            End Sub

            Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of String, ePortfolioItemLoadingType)) Implements IEnumerable(Of KeyValuePair(Of String, ePortfolioItemLoadingType)).GetEnumerator
                Return Values.GetEnumerator()
            End Function

            Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
                Return Values.GetEnumerator()
            End Function

            Default Public Property Item(ByVal key As String) As ePortfolioItemLoadingType Implements IPortfolioItemLoadingOptions.Item
                Get
                    Dim value As ePortfolioItemLoadingType = ePortfolioItemLoadingType.Dynamic
                    Values.TryGetValue(key, value)
                    Return value
                End Get
                Set(ByVal value As ePortfolioItemLoadingType)
                    Values(key) = value
                End Set
            End Property

            Public Function ToXml() As String Implements IPortfolioItemLoadingOptions.ToXml
                ' Each option becomes an attribute of a single <o> element, with the key as the
                ' attribute name and the enum's number as its value, e.g. <o XTabSettings="1" />.
                ' Keys must therefore be valid XML names.
                Dim node As New Xml.XmlDocument()
                node.AppendChild(node.CreateElement("o"))
                For Each pair As KeyValuePair(Of String, ePortfolioItemLoadingType) In Values
                    node.DocumentElement.SetAttribute(pair.Key, CStr(CInt(pair.Value)))
                Next
                Return node.OuterXml
            End Function

        End Class

        Private Class Report
            Implements IPortfolioReport
            ''' <summary>
            ''' Each report gets its own temporary .txt file, which the first Add creates.
            ''' </summary>
            Public Property FilePath As String = AppContext.GetTempFile(".txt") Implements IPortfolioReport.FilePath
            Public Sub Add(ByVal line As String) Implements IPortfolioReport.Add
                ' Lines are appended, so the report builds up across calls.
                IO.File.AppendAllText(FilePath, line & Environment.NewLine)
            End Sub
        End Class

        ''' <summary>Every item loaded dynamically.</summary>
        Public Shared Function GetPortfolioItemLoadingOptions() As IPortfolioItemLoadingOptions
            Return New LoadingOptions()
        End Function

        ''' <summary>The options that ToXml wrote; the defaults for anything else (e.g. "-9999").</summary>
        Public Shared Function GetPortfolioItemLoadingOptions(ByVal xml As String) As IPortfolioItemLoadingOptions
            Dim options As New LoadingOptions()
            ' Appending "" turns Nothing into an empty string, so Nothing keeps the defaults like
            ' any text that does not start with "<".
            If (xml & "").StartsWith("<") Then
                Dim doc As New Xml.XmlDocument()
                doc.LoadXml(xml)
                For Each attribute As Xml.XmlAttribute In doc.DocumentElement.Attributes
                    ' Attribute values must be integers or CInt throws, and any integer is cast,
                    ' even one outside the enum; keys not present in the XML keep their defaults.
                    options(attribute.Name) = CType(CInt(attribute.Value), ePortfolioItemLoadingType)
                Next
            End If
            Return options
        End Function

        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal user As User) As IPortfolioCollection
            Dim list As New PortfolioCollection()
            ' Lists only the portfolios the user owns for the survey, whatever their ApplyTo.
            list.AddRange(DbItem.Load(Of Portfolio)("SurveyId=? AND UserId=?", surveyId, user.Id))
            Return list
        End Function

        Public Shared Function GetPortfolio(ByVal id As Integer) As IPortfolio
            Return DbItem.LoadOne(Of Portfolio)(id)
        End Function

        Public Shared Function GetPortfolioItem(ByVal id As Integer) As IPortfolioItem
            ' An id of 0 gives a new unsaved item, and an unknown id gives Nothing.
            If id = 0 Then Return New PortfolioItem()
            Return DbItem.Load(Of PortfolioItem)("PortfolioItemId=?", id).FirstOrDefault()
        End Function

        Public Shared Function GetPorfolioReport() As IPortfolioReport
            Dim result As New Report()
            ' The report's first line is the time it was created.
            result.Add(Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Return result
        End Function

    End Class

End Namespace
