Imports SyvonixDAL

Namespace SyvonixCommon

    ''' <summary>The languages of AV_Language that are not deleted.</summary>
    Public Class LanguageFactory

        Private Class Language
            Implements ILanguage
            Public LanguageId As Integer, Caption As String, RightToLeft As Boolean, Disabled As Boolean
            Public ReadOnly Property Id As Integer Implements IDbObject.Id
                Get
                    Return LanguageId
                End Get
            End Property
            Public Property Name As String Implements IDbObject.Name
                Get
                    Return Caption
                End Get
                Set(ByVal value As String)
                    Caption = value
                End Set
            End Property
            Public ReadOnly Property DeletionDate As Double Implements IDbObject.DeletionDate
            Public Function Save() As Boolean Implements IDbObject.Save
                Return QueryFactory.GetQuery().Execute("UPDATE AV_Language SET LanguageCaption=? WHERE LanguageId=?", Caption, LanguageId)
            End Function
            Public Function Delete() As Boolean Implements IDbObject.Delete
                Return QueryFactory.GetQuery().Execute("UPDATE AV_Language SET isDeleted=1 WHERE LanguageId=?", LanguageId)
            End Function
            Public ReadOnly Property IsDisabled As Boolean Implements ILanguage.IsDisabled
                Get
                    Return Disabled
                End Get
            End Property
            Public ReadOnly Property IsRightToLeft As Boolean Implements ILanguage.IsRightToLeft
                Get
                    Return RightToLeft
                End Get
            End Property
        End Class

        Private Class LanguageCollection
            Inherits List(Of ILanguage)
            Implements ILanguageCollection
            Public ReadOnly Property Count1 As Integer Implements ILanguageCollection.Count
                Get
                    Return Count
                End Get
            End Property
            Default Public ReadOnly Property Item1(ByVal index As Integer) As ILanguage Implements ILanguageCollection.Item
                Get
                    Return Item(index)
                End Get
            End Property
        End Class

        Public Shared Function GetLanguageCollection() As ILanguageCollection
            Dim languages As New LanguageCollection()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT LanguageId, LanguageCaption, IsRightToLeft, isDisabled FROM AV_Language WHERE isDeleted=0 ORDER BY LanguageCaption")
            If reader Is Nothing Then Return languages
            While reader.Read()
                languages.Add(New Language With {.LanguageId = CInt(reader("LanguageId")), .Caption = reader("LanguageCaption") & "",
                    .RightToLeft = Converter.ToBoolean(reader("IsRightToLeft")), .Disabled = Converter.ToBoolean(reader("isDisabled"))})
            End While
            reader.Close()
            Return languages
        End Function

        ''' <summary>The language with that LCID; a left-to-right language of that id when none is recorded.</summary>
        Public Shared Function GetLanguage(ByVal lcid As Integer) As ILanguage
            For Each language As ILanguage In GetLanguageCollection()
                If language.Id = lcid Then Return language
            Next
            Return New Language With {.LanguageId = lcid, .Caption = ""}
        End Function

    End Class

End Namespace
