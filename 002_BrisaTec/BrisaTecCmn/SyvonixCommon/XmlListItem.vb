Namespace SyvonixCommon

    ''' <summary>One item of a client XML list: id, caption and extra attributes.</summary>
    Public Class XmlListItem
        Public ReadOnly Property Id As String
        Public ReadOnly Property Type As String
        Public ReadOnly Property Caption As String
        Public ReadOnly Property AdditionalProps As New HashList()

        Public Sub New(ByVal id As String, Optional ByVal type As String = Nothing, Optional ByVal caption As String = "")
            _Id = id & ""
            _Type = type & ""
            _Caption = caption & ""
        End Sub
    End Class

End Namespace
