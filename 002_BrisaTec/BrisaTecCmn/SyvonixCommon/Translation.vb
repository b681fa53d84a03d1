Imports SyvonixDAL

Namespace SyvonixCommon

    ''' <summary>The captions of one language (AV_Translation); a key the language lacks takes the English caption.
    ''' Export and Import use a tab-separated file: key, group, plug-in, English caption, caption of the language.</summary>
    Public Class Translation

        Private ReadOnly _languageId As Integer
        ''' <summary>
        ''' Case-insensitive, so "Save" and "SAVE" find the same entry; filled by Reload, read by
        ''' Item.
        ''' </summary>
        Private ReadOnly _captions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Export writes this line first, and Import refuses a file whose first line differs by any
        ''' character.
        ''' </summary>
        Private Const Header As String = "TranslationKey" & vbTab & "Group" & vbTab & "PlugIn" & vbTab & "English" & vbTab & "Caption"
        ''' <summary>
        ''' Set by Export to the query's error, if any, and by Import to Nothing on success or the
        ''' failure's cause.
        ''' </summary>
        Public ReadOnly Property LastException As Exception

        Public Sub New(ByVal languageId As Integer)
            _languageId = languageId
            Reload()
        End Sub

        ''' <summary>
        ''' English rows load first, then this language's rows overwrite the same keys, so a key
        ''' only English has keeps its English caption. For eng_uk itself the table is read once.
        ''' </summary>
        Private Sub Reload()
            _captions.Clear()
            Load(eLanguageId.eng_uk)
            If _languageId <> eLanguageId.eng_uk Then Load(_languageId)
        End Sub

        Private Sub Load(ByVal languageId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT TranslationKey, TranslationCaption FROM AV_Translation WHERE LanguageId=?", languageId)
            If reader Is Nothing Then Return
            While reader.Read()
                ' A later row with the same key overwrites the earlier one, which is what lets the
                ' second Load replace English captions.
                _captions(reader("TranslationKey") & "") = reader("TranslationCaption") & ""
            End While
            reader.Close()
        End Sub

        Public ReadOnly Property LanguageId As Integer
            Get
                Return _languageId
            End Get
        End Property

        ''' <summary>The caption of a key, "" when no language has it.</summary>
        Default Public ReadOnly Property Item(ByVal key As String) As String
            Get
                Dim caption As String = Nothing
                ' A Nothing key gives "" instead of the exception TryGetValue would raise.
                If key IsNot Nothing AndAlso _captions.TryGetValue(key, caption) Then Return caption
                Return ""
            End Get
        End Property

        Public Function GetValue(ByVal key As String) As String
            Return Item(key)
        End Function

        ''' <summary>Writes the keys of the given groups and plug-ins to a new temporary file; its path, "" on failure.</summary>
        Public Function Export(ByVal groupIds As ArrayList, ByVal plugInIds As ArrayList) As String
            Dim query As Query = QueryFactory.GetQuery()
            ' e is the English row and t this language's row, joined by key, so a key this
            ' language lacks still comes out with a null fifth column. The first "?"
            ' (t.LanguageId) takes _languageId, the second takes English.
            Dim reader As IDataReader = query.GetReader("SELECT e.TranslationKey, e.TranslationGroupId, e.PlugInId, e.TranslationCaption, t.TranslationCaption FROM AV_Translation e LEFT JOIN AV_Translation t ON t.TranslationKey=e.TranslationKey AND t.LanguageId=? WHERE e.LanguageId=? ORDER BY e.TranslationKey", _languageId, CInt(eLanguageId.eng_uk))
            _LastException = query.LastException
            If reader Is Nothing Then Return ""
            Dim path As String = AppContext.GetTempFile(".xls")
            Using writer As New StreamWriter(path, False, Text.Encoding.UTF8)
                writer.WriteLine(Header)
                While reader.Read()
                    ' Ids are compared as text: ArrayList.Contains uses Equals, so an Integer 3 in
                    ' the lists never matches "3". A row is kept when its group or its plug-in is
                    ' listed.
                    If groupIds.Contains(reader(1) & "") OrElse plugInIds.Contains(reader(2) & "") Then
                        ' All five columns are escaped, so tabs and line breaks inside captions
                        ' cannot split a row.
                        writer.WriteLine(String.Join(vbTab, Enumerable.Range(0, 5).Select(Function(i) Escape(reader(i) & ""))))
                    End If
                End While
            End Using
            reader.Close()
            Return path
        End Function

        ''' <summary>Stores the captions of an exported file edited for this language; False when the file is no export.</summary>
        Public Function Import(ByVal filePath As String) As Boolean
            _LastException = Nothing
            Try
                ' Any failure from here on, a missing file included, is caught and returned as
                ' False with its cause in LastException.
                Dim lines() As String = File.ReadAllLines(filePath, Text.Encoding.UTF8)
                If lines.Length = 0 OrElse lines(0) <> Header Then Throw New FormatException("The file is not a translation file.")
                Dim query As Query = QueryFactory.GetQuery()
                For Each line As String In lines.Skip(1)
                    Dim cols() As String = line.Split(ControlChars.Tab)
                    ' Rows without a caption for this language are skipped, so untranslated keys
                    ' keep their stored caption.
                    If cols.Length < 5 OrElse cols(4) = "" Then Continue For
                    ' Each row is DELETE then INSERT with no transaction around the file: rows
                    ' before a failing one stay stored.
                    If Not query.Execute("DELETE FROM AV_Translation WHERE TranslationKey=? AND LanguageId=?", cols(0), _languageId) OrElse
                       Not query.Execute("INSERT INTO AV_Translation (TranslationKey,LanguageId,TranslationCaption,TranslationGroupId,PlugInId) VALUES (?,?,?,?,?)",
                                         cols(0), _languageId, Unescape(cols(4)), Converter.ToInt(cols(1)), Converter.ToInt(cols(2))) Then Throw query.LastException
                Next
                ' Reloads the Translation object AppContext gives for this language, so captions
                ' read through it show the import.
                AppContext.GetTranslation(_languageId).Reload()
                Return True
            Catch ex As Exception
                _LastException = ex
                Return False
            End Try
        End Function

        Private Shared Function Escape(ByVal text As String) As String
            ' Backslash is doubled first; done later, it would double the backslashes just written
            ' for tabs and breaks. A real tab becomes \t and C:\x becomes C:\\x.
            Return text.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        Private Shared Function Unescape(ByVal value As String) As String
            ' Reads each backslash pair once: \t, \r and \n give tab, CR and LF, any other \c
            ' gives c, so \\ returns one backslash, undoing Escape.
            Return Text.RegularExpressions.Regex.Replace(value, "\\(.)", Function(m) If(m.Groups(1).Value = "t", vbTab, If(m.Groups(1).Value = "r", vbCr, If(m.Groups(1).Value = "n", vbLf, m.Groups(1).Value))))
        End Function

        Public Function GetMyString(ByVal key As String) As String
            Return Item(key)
        End Function

    End Class

End Namespace
