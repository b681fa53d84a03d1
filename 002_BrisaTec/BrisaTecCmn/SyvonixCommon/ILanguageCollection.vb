Namespace SyvonixCommon

    ''' <summary>
    ''' Indexed from 0 and enumerable; LanguageFactory's loaders fill it sorted by caption.
    ''' </summary>
    Public Interface ILanguageCollection
        Inherits IEnumerable(Of ILanguage)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As ILanguage
    End Interface

End Namespace
