Imports SyvonixDAL

Namespace SyvonixCommon

    Public Interface ILanguage
        Inherits IDbObject
        Property IsRightToLeft As Boolean
        Property IsDisabled As Boolean
        Property DecimalSymbol As String
        Property ThousandSeparator As String
        ReadOnly Property LastException As Exception
        ''' <summary>
        ''' In LanguageFactory's implementation this sets Id, which stays 0 on a new language until
        ''' it is called.
        ''' </summary>
        Sub SetLCID(ByVal lcid As Integer)
    End Interface

End Namespace
