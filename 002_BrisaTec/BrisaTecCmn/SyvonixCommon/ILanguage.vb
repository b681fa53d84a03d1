Imports SyvonixDAL

Namespace SyvonixCommon

    Public Interface ILanguage
        Inherits IDbObject
        ReadOnly Property IsRightToLeft As Boolean
        ReadOnly Property IsDisabled As Boolean
    End Interface

End Namespace
