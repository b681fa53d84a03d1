Imports SyvonixDAL

Namespace SyvonixCommon

    ''' <summary>The languages of AV_Language.</summary>
    Public Class LanguageFactory

        ''' <summary>
        ''' A row of AV_Language whose Id is the LCID itself, so the database never generates it;
        ''' Stored tells Save whether that row already exists.
        ''' </summary>
        Private Class Language
            Implements ILanguage
            ''' <summary>
            ''' Stored is True for languages read by Load and becomes True after a successful Save;
            ''' _lastException holds the latest Run's error, or Nothing after a success.
            ''' </summary>
            Public LanguageId As Integer, Caption As String, Stored As Boolean, _lastException As Exception
            Public Property IsRightToLeft As Boolean Implements ILanguage.IsRightToLeft
            Public Property IsDisabled As Boolean Implements ILanguage.IsDisabled
            ''' <summary>
            ''' A new language starts with "." and ","; Load replaces both with the stored columns.
            ''' </summary>
            Public Property DecimalSymbol As String = "." Implements ILanguage.DecimalSymbol
            Public Property ThousandSeparator As String = "," Implements ILanguage.ThousandSeparator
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
            ''' <summary>
            ''' Never assigned here, so it reads 0.
            ''' </summary>
            Public ReadOnly Property DeletionDate As Double Implements IDbObject.DeletionDate
            Public ReadOnly Property LastException As Exception Implements ILanguage.LastException
                Get
                    Return _lastException
                End Get
            End Property
            ''' <summary>
            ''' Changes the key in memory only; Save and Delete then use it.
            ''' </summary>
            Public Sub SetLCID(ByVal lcid As Integer) Implements ILanguage.SetLCID
                LanguageId = lcid
            End Sub
            ''' <summary>Updates the stored language, inserts a new one.</summary>
            Public Function Save() As Boolean Implements IDbObject.Save
                ' Both statements take the same six values in the same order, so one Run call
                ' serves either; Booleans go in through CInt, so True is stored as -1 and False as
                ' 0.
                Dim sql As String = If(Stored, "UPDATE AV_Language SET LanguageCaption=?,IsRightToLeft=?,isDisabled=?,DecimalSymbol=?,ThousandSeparator=? WHERE LanguageId=?",
                    "INSERT INTO AV_Language (LanguageCaption,IsRightToLeft,isDisabled,DecimalSymbol,ThousandSeparator,LanguageId) VALUES (?,?,?,?,?,?)")
                If Not Run(sql, Caption, CInt(IsRightToLeft), CInt(IsDisabled), DecimalSymbol, ThousandSeparator, LanguageId) Then Return False
                ' Set only after the row was written, so a failed INSERT is tried again as an
                ' INSERT on the next Save.
                Stored = True
                Return True
            End Function
            Public Function Delete() As Boolean Implements IDbObject.Delete
                Return Run("DELETE FROM AV_Language WHERE LanguageId=?", LanguageId)
            End Function
            ''' <summary>
            ''' Each call takes a fresh Query from QueryFactory and copies its error on failure,
            ''' clearing it on success.
            ''' </summary>
            Private Function Run(ByVal sql As String, ByVal ParamArray values() As Object) As Boolean
                Dim query As Query = QueryFactory.GetQuery()
                Dim ok As Boolean = query.Execute(sql, values)
                _lastException = If(ok, Nothing, query.LastException)
                Return ok
            End Function
        End Class

        Private Class LanguageCollection
            Inherits List(Of ILanguage)
            Implements ILanguageCollection
            Public ReadOnly Property CountOf As Integer Implements ILanguageCollection.Count
                Get
                    Return Count
                End Get
            End Property
            Default Public ReadOnly Property ItemAt(ByVal index As Integer) As ILanguage Implements ILanguageCollection.Item
                Get
                    Return Item(index)
                End Get
            End Property
        End Class

        ''' <summary>The languages offered to the users: the enabled ones.</summary>
        Public Shared Function GetLanguageCollection() As ILanguageCollection
            ' Keeps enabled rows; Load also drops rows with isDeleted set.
            Return Load("isDisabled=0")
        End Function

        ''' <summary>Every language, disabled ones too.</summary>
        Public Shared Function GetEntireLanguageCollection() As ILanguageCollection
            Return Load("1=1")
        End Function

        ''' <summary>
        ''' condition is pasted into the WHERE clause as SQL text, and the callers here pass only
        ''' fixed strings. A failed query gives an empty collection, not Nothing.
        ''' </summary>
        Private Shared Function Load(ByVal condition As String) As ILanguageCollection
            Dim languages As New LanguageCollection()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Language WHERE isDeleted=0 AND " & condition & " ORDER BY LanguageCaption")
            If reader Is Nothing Then Return languages
            While reader.Read()
                ' Appending "" turns a null column into "", so caption and separators are never
                ' Nothing.
                languages.Add(New Language With {.LanguageId = CInt(reader("LanguageId")), .Caption = reader("LanguageCaption") & "", .Stored = True,
                    .IsRightToLeft = Converter.ToBoolean(reader("IsRightToLeft")), .IsDisabled = Converter.ToBoolean(reader("isDisabled")),
                    .DecimalSymbol = reader("DecimalSymbol") & "", .ThousandSeparator = reader("ThousandSeparator") & ""})
            End While
            reader.Close()
            Return languages
        End Function

        ''' <summary>The language with that LCID; a new one with Id 0 (not stored) when none is recorded.</summary>
        Public Shared Function GetLanguage(ByVal lcid As Integer) As ILanguage
            ' Disabled languages are scanned too, so a disabled LCID is found; deleted rows are
            ' not, since Load skips them.
            For Each language As ILanguage In GetEntireLanguageCollection()
                If language.Id = lcid Then Return language
            Next
            ' The fallback does not carry lcid: GetLanguage(1036) with no such row gives Id 0 and
            ' Stored False, so the caller calls SetLCID before Save inserts it.
            Return GetLanguage()
        End Function

        ''' <summary>A new left-to-right language, without id until SetLCID.</summary>
        Public Shared Function GetLanguage() As ILanguage
            ' Caption is "" rather than Nothing, and Stored False makes the first Save an INSERT.
            Return New Language With {.Caption = ""}
        End Function

    End Class

End Namespace
