Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A right profile of AV_Rights: its Definition XML holds the items of each category.</summary>
    Public Class Right

        Public Enum eLevel
            NoAccess = 0
            eLevel_NoAccess = NoAccess
            OwnerOnly = 1
            OwnerGroup = 2
            OwnerCompany = 3
            FullAccess = 4
            Modify = 4
            VIEWING = 1
            ADD_MODIFY = 4
        End Enum

        Private ReadOnly _id As Integer
        Public ReadOnly Property Administration As New RightItemCollection()
        Public ReadOnly Property Analyse As New RightItemCollection()
        Public ReadOnly Property Authentication As New RightItemCollection()

        Public Sub New(ByVal rightId As Integer)
            _id = rightId
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT Definition FROM AV_Rights WHERE RightId=?", rightId)
            If reader Is Nothing Then Return
            Dim definition As String = If(reader.Read(), reader("Definition") & "", "")
            reader.Close()
            If definition = "" Then Return
            Dim doc As New Xml.XmlDocument()
            doc.LoadXml(definition)
            For Each category As Xml.XmlElement In doc.DocumentElement.ChildNodes.OfType(Of Xml.XmlElement)()
                Dim items As RightItemCollection = Nothing
                Select Case category.Name
                    Case "Administration" : items = Administration
                    Case "Analyse" : items = Analyse
                    Case "Authentication" : items = Authentication
                End Select
                If items Is Nothing Then Continue For
                For Each item As Xml.XmlElement In category.GetElementsByTagName("Item")
                    items.Add(item.GetAttribute("Name"), New RightItem With {.Visible = Converter.ToBoolean(item.GetAttribute("Visible")),
                        .Level = CType(Converter.ToInt(item.GetAttribute("Level")), eLevel), .MaxUnits = Converter.ToInt(item.GetAttribute("MaxUnits")), .Collection = items})
                Next
            Next
        End Sub

        ''' <summary>A right that shows every item at that level.</summary>
        Public Sub New(ByVal level As eLevel)
            For Each items As RightItemCollection In {Administration, Analyse, Authentication}
                items.AllItems = New RightItem With {.Visible = True, .Level = level}
            Next
        End Sub

        Public ReadOnly Property Id As Integer
            Get
                Return _id
            End Get
        End Property

    End Class

End Namespace
