Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A right profile of AV_Rights: its Definition XML holds the items of each category.</summary>
    Partial Public Class Right
        Implements IDbObject

        ''' <summary>
        ''' Many aliases share the values 0 to 4. For example, FullAccess, Modify, ADD_MODIFY, eRoot
        ''' and eSurveyMaster all equal 4, so comparisons and Select Case cannot tell them apart.
        ''' </summary>
        Public Enum eLevel
            NoAccess = 0
            eLevel_NoAccess = NoAccess
            OwnerOnly = 1
            OwnerGroup = 2
            OwnerCompany = 3
            FullAccess = 4
            Modify = 4
            [each] = 1
            VIEWING = 1
            ADD_MODIFY = 4
            PluginLevel = 1
            LowAdministrator = 2
            VeryLowAdministrator = 3
            USER = 1
            GROUP_ADMIN = 2
            COMPANY_ADMIN = 3
            eRoot = 4
            eUser = 1
            eOwner = 2
            eLogicalGroup = 3
            eSurveyMaster = 4
        End Enum

        Public ReadOnly Property Id As Integer Implements IDbObject.Id
        Public Property Name As String = "" Implements IDbObject.Name
        ''' <summary>
        ''' Parsed into the three collections only when the right is constructed. Changing it later
        ''' does not reparse them.
        ''' </summary>
        Public Property Definition As String = ""
        Public Property Authorizations As String = ""
        Public ReadOnly Property IsDeleted As Boolean
        Public ReadOnly Property DeletionDate As Double Implements IDbObject.DeletionDate
        Public ReadOnly Property LastException As Exception
        ''' <summary>
        ''' Filled only by Parse, each category holding its items from every depth.
        ''' </summary>
        Public ReadOnly Property Administration As New RightItemCollection()
        Public ReadOnly Property Analyse As New RightItemCollection()
        Public ReadOnly Property Authentication As New RightItemCollection()

        ''' <summary>
        ''' When no row matches, Definition stays "". Parse then adds nothing, and Id stays 0.
        ''' </summary>
        Public Sub New(ByVal rightId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Rights WHERE RightId=?", rightId)
            If reader Is Nothing Then Return
            If reader.Read() Then
                _Id = rightId
                Name = reader("RightName") & ""
                Definition = reader("Definition") & ""
                Authorizations = reader("Authorizations") & ""
                _IsDeleted = Converter.ToBoolean(reader("isDeleted"))
                _DeletionDate = Converter.ToDouble(reader("DeletionDate"))
            End If
            reader.Close()
            ' Parsing runs after the reader is closed.
            Parse(Definition)
        End Sub

        ''' <summary>A right that gives every item at that level.</summary>
        Public Sub New(ByVal level As eLevel)
            ' Definition is not set here, so the parsed XML lives only in the three collections,
            ' and Id stays 0.
            Parse(Template("1", level))
        End Sub

        Private Sub Parse(ByVal xml As String)
            ' An empty definition leaves every collection empty.
            If xml = "" Then Return
            Dim doc As New Xml.XmlDocument()
            doc.LoadXml(xml)
            ' Only direct child elements of the root are read. Names other than the three
            ' categories are skipped.
            For Each category As Xml.XmlElement In doc.DocumentElement.ChildNodes.OfType(Of Xml.XmlElement)()
                Dim items As RightItemCollection = Nothing
                Select Case category.Name
                    Case "Administration" : items = Administration
                    Case "Analyse" : items = Analyse
                    Case "Authentication" : items = Authentication
                End Select
                If items IsNot Nothing Then AddItems(category, items)
            Next
        End Sub

        ''' <summary>Adds the items under node to items, each with its own sub-items, and to the category's items too.</summary>
        Private Shared Sub AddItems(ByVal node As Xml.XmlElement, ByVal items As RightItemCollection, Optional ByVal category As RightItemCollection = Nothing)
            ' Only child elements named "Item" count; other elements are ignored.
            For Each element As Xml.XmlElement In node.ChildNodes.OfType(Of Xml.XmlElement)().Where(Function(x) x.Name = "Item")
                Dim item As New RightItem With {.Visible = Converter.ToBoolean(element.GetAttribute("Visible")),
                    .Level = CType(Converter.ToInt(element.GetAttribute("Level")), eLevel), .MaxUnits = Converter.ToInt(element.GetAttribute("MaxUnits"))}
                ' Example: Administration > A > B. The top call adds A to Administration. The
                ' recursion, with items = A and category = Administration, adds B to A and to
                ' Administration, so a category reaches its items at any depth.
                items.Add(element.GetAttribute("Name"), item)
                If category IsNot Nothing Then category.Add(element.GetAttribute("Name"), item)
                ' If(category, items) passes the top-level collection down through every depth.
                ' The item itself then serves as the collection for its sub-items.
                AddItems(element, item, If(category, items))
            Next
        End Sub

        ''' <summary>The items of the administrators' right (1), all set to visible and level.</summary>
        Private Shared Function Template(ByVal visible As String, ByVal level As eLevel) As String
            Dim doc As New Xml.XmlDocument()
            ' Right 1 is loaded from the database on every call.
            doc.LoadXml(New Right(1).Definition)
            ' GetElementsByTagName finds Items at every depth, so nested Items are rewritten too.
            For Each item As Xml.XmlElement In doc.GetElementsByTagName("Item")
                item.SetAttribute("Visible", visible)
                item.SetAttribute("Level", CInt(level).ToString())
            Next
            Return doc.OuterXml
        End Function

        ''' <summary>The definition XML; for a right never defined, every item hidden.</summary>
        Public Function ToXml() As String
            ' Returns the stored definition as it is. Only when it is empty does it build the
            ' template with Visible "0" and NoAccess.
            Return If(Definition <> "", Definition, Template("0", eLevel.NoAccess))
        End Function

        Public Function Save() As Boolean Implements IDbObject.Save
            ' Name is the first value, so an empty name is rejected.
            Dim newId As Integer = EntityStore.SaveRow("AV_Rights", "RightId", Id, "RightName,Definition,Authorizations", _LastException, Name, Definition, Authorizations)
            If newId <> 0 Then _Id = newId
            Return newId <> 0
        End Function

        ''' <summary>Moves the right to the recycle bin, unless a user holds it.</summary>
        Public Function Delete() As Boolean Implements IDbObject.Delete
            ' Only users that are not deleted block the deletion.
            If EntityStore.Scalar("SELECT COUNT(*) FROM AV_Users WHERE RightId=? AND isDeleted=0", Id) > 0 Then
                _LastException = New InvalidOperationException("The right '" & Name & "' is given to users.")
                Return False
            End If
            ' DeleteRows fails when no row has this Id, for example when Id is 0.
            Return EntityStore.DeleteRows("AV_Rights", "RightId=?", _LastException, Id)
        End Function

    End Class

End Namespace
