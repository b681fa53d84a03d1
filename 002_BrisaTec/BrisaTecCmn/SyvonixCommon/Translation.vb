Imports SyvonixDAL

Namespace SyvonixCommon

    ''' <summary>The captions of one language (AV_Translation); a key the language lacks takes the English caption.</summary>
    Public Class Translation

        Private ReadOnly _languageId As Integer
        Private ReadOnly _captions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal languageId As Integer)
            _languageId = languageId
            Load(eLanguageId.eng_uk)
            If languageId <> eLanguageId.eng_uk Then Load(languageId)
        End Sub

        Private Sub Load(ByVal languageId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT TranslationKey, TranslationCaption FROM AV_Translation WHERE LanguageId=?", languageId)
            If reader Is Nothing Then Return
            While reader.Read()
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
                If key IsNot Nothing AndAlso _captions.TryGetValue(key, caption) Then Return caption
                Return ""
            End Get
        End Property

        Public Function GetValue(ByVal key As String) As String
            Return Item(key)
        End Function

        Public Function GetMyString(ByVal key As String) As String
            Return Item(key)
        End Function

    End Class

End Namespace
