Imports SyvonixDAL

Namespace SyvonixCommon

    Public Interface ILanguage
        Inherits IDbObject
        ReadOnly Property IsRightToLeft As Boolean
    End Interface

End Namespace
