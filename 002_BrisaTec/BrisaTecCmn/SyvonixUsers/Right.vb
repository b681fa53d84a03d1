Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A right profile (AV_Rights) and its items (AV_RightItems) by category.</summary>
    Public Class Right

        Public Enum eLevel
            NoAccess = 0
            eLevel_NoAccess = NoAccess
            OwnerOnly = 1
            OwnerGroup = 2
            OwnerCompany = 3
            FullAccess = 4
        End Enum

        Private ReadOnly _id As Integer
        Public ReadOnly Property Administration As New RightItemCollection()
        Public ReadOnly Property Analyse As New RightItemCollection()
        Public ReadOnly Property Authentication As New RightItemCollection()

        Public Sub New(ByVal rightId As Integer)
            _id = rightId
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT Category, ItemName, Visible, [Level] FROM AV_RightItems WHERE RightId=?", rightId)
            If reader Is Nothing Then Return
            While reader.Read()
                Dim category As RightItemCollection = Nothing
                Select Case reader("Category") & ""
                    Case "Administration" : category = Administration
                    Case "Analyse" : category = Analyse
                    Case "Authentication" : category = Authentication
                End Select
                If category IsNot Nothing Then
                    category.Add(reader("ItemName") & "", New RightItem With {.Visible = Converter.ToBoolean(reader("Visible")),
                        .Level = CType(Converter.ToInt(reader("Level")), eLevel)})
                End If
            End While
            reader.Close()
        End Sub

        Public ReadOnly Property Id As Integer
            Get
                Return _id
            End Get
        End Property

    End Class

End Namespace
