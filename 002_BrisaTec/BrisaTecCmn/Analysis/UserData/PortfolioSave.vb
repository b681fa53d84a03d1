Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixUsers

Namespace Analysis.UserData
    ' Portfolios saved at a level (ApplyTo) with their items (AV_Portfolio_Items), and portfolios imported from an analysis XML
    ' <Portfolio><Item Name="" LoadingOptions="<o .../>"/>...</Portfolio>.

    Partial Public Interface IPortfolio
        Property ApplyTo As Integer
        ReadOnly Property CreatedBy As Integer
        Overloads Function Save(ByVal user As User) As Boolean
        Function ToTabsMLString() As String
    End Interface

    Partial Public Interface IPortfolioCollection
        Sub Add(ByVal portfolio As IPortfolio)
    End Interface

    Partial Friend Class PortfolioCollection
        ''' <summary>
        ''' BasicList's own Add does the work, and this private member only maps the interface's Add
        ''' to it.
        ''' </summary>
        Private Sub AddPortfolio(ByVal portfolio As IPortfolio) Implements IPortfolioCollection.Add
            Add(portfolio)
        End Sub
    End Class

    Partial Friend Class Portfolio
        Public Property ApplyTo As Integer = 1 Implements IPortfolio.ApplyTo
        ''' <summary>
        ''' Set only for portfolios built from an analysis XML. While it is set, Items returns it
        ''' instead of reading the database.
        ''' </summary>
        Friend _items As BasicList(Of IPortfolioItem)

        Public ReadOnly Property CreatedBy As Integer Implements IPortfolio.CreatedBy
            Get
                ' The creator is the owning user, set by Save(user) or, for a new portfolio
                ' without an owner, by Values.
                Return UserId
            End Get
        End Property

        ''' <summary>The tables of every item, run now: &lt;TabsML name&gt;&lt;Tabs name&gt;&lt;Table&gt;&lt;Cell r c&gt;text or number...</summary>
        Public Function ToTabsMLString() As String Implements IPortfolio.ToTabsMLString
            Dim doc As New Xml.XmlDocument()
            ' The root element is named TabsML and carries the portfolio's name.
            Dim root As Xml.XmlElement = CType(doc.AppendChild(doc.CreateElement("TabsML")), Xml.XmlElement)
            root.SetAttribute("name", Name)
            For Each item As IPortfolioItem In Items
                Dim tabs As Xml.XmlElement = CType(root.AppendChild(doc.CreateElement("Tabs")), Xml.XmlElement)
                tabs.SetAttribute("name", item.Name)
                ' Each item's definition is run now. An item that fails gets an error attribute
                ' with the message and no tables, and the loop moves on to the next item.
                Dim run As XTab.IXTab = XTab.XTabFactory.GetXTab(item.Definition)
                If Not run.Execute() Then tabs.SetAttribute("error", run.LastException.Message) : Continue For
                ' Only result pages of type XTabResultPage become Table elements.
                For Each page As XTab.XTabResultPage In run.Results.OfType(Of XTab.XTabResultPage)()
                    Dim table As Xml.XmlNode = tabs.AppendChild(doc.CreateElement("Table"))
                    ' Each cell is a (row, column, value) tuple.
                    For Each cell As Tuple(Of Integer, Integer, Object) In XTab.XTabResultController.Cells(page)
                        Dim e As Xml.XmlElement = CType(table.AppendChild(doc.CreateElement("Cell")), Xml.XmlElement)
                        e.SetAttribute("r", cell.Item1) : e.SetAttribute("c", cell.Item2)
                        ' Values are written with the invariant culture, so 1.5 becomes "1.5"
                        ' whatever the machine's locale.
                        e.InnerText = Convert.ToString(cell.Item3, Globalization.CultureInfo.InvariantCulture)
                    Next
                Next
            Next
            Return doc.OuterXml
        End Function

        ''' <summary>Saves the portfolio as the user's.</summary>
        Public Overloads Function Save(ByVal user As User) As Boolean Implements IPortfolio.Save
            ' The portfolio's owner becomes the given user before the base Save runs.
            UserId = user.Id
            Return Save()
        End Function
    End Class

    Partial Public Class PortfolioFactory

        ''' <summary>A new portfolio.</summary>
        Public Shared Function GetPortfolio() As IPortfolio
            Return New Portfolio()
        End Function

        ''' <summary>An unsaved portfolio of the context's survey with the items of the XML; the report lists them.</summary>
        Public Shared Function GetPorfolioFromAnalyseXml(ByVal xml As Xml.XmlDocument, ByVal context As XTab.IXTabDefinitionContext, ByVal report As IPortfolioReport) As IPortfolio
            ' The name comes from the root's Name attribute, while the survey, the level and the
            ' owner come from the context.
            Dim result As New Portfolio() With {.Name = xml.DocumentElement.GetAttribute("Name"), .SurveyId = context.SurveyId, .ApplyTo = context.ApplyTo, .UserId = context.UserId}
            ' Assigning _items makes Items return these in-memory items rather than the
            ' database's.
            result._items = New BasicList(Of IPortfolioItem)
            For Each node As Xml.XmlElement In xml.DocumentElement.SelectNodes("Item")
                ' The items carry only a name, a survey and loading options. Their Definition
                ' stays Nothing, and nothing is saved here.
                Dim item As New PortfolioItem() With {.Name = node.GetAttribute("Name"), .SurveyId = context.SurveyId, .LoadingOptions = GetPortfolioItemLoadingOptions(node.GetAttribute("LoadingOptions"))}
                result._items.Add(item)
                report.Add(item.Name)
            Next
            Return result
        End Function

    End Class

End Namespace
