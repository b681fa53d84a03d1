' Loads and inserts the menu text, tooltip and popup title of one plug-in in one language, using
' the AV_PlugIn_Translation table through the SyvonixDAL query object. The two-argument
' constructor fills the fields from the matching row, and the properties let the caller change
' them. Save writes the fields back with an INSERT only, never an UPDATE.
Imports SyvonixDAL

Public Class csPlugInTranslation

    Private m_nPlugInId As Integer = 0
    Private m_nLanguageId As Integer = -1
    Private m_strMenu As String = ""
    Private m_strToolTip As String = ""
    Private m_strPopupTitle As String = ""

    Public Sub New()

    End Sub

    Public Sub New(ByVal PlugInId As Integer, ByVal LanguageId As Integer)
        m_nPlugInId = PlugInId
        m_nLanguageId = LanguageId

        ' Both ids are integers appended straight into the statement; only the first row returned
        ' is used.
        Dim Sql As String = "Select * from AV_PlugIn_Translation where PlugInId=" & m_nPlugInId & " and LanguageId=" & m_nLanguageId
        Dim reader As IDataReader = QueryFactory.GetQuery.GetReader(Sql)
        ' If the reader is Nothing or no row matches, the three texts stay empty strings, so the
        ' object reads as a blank translation instead of failing.
        If Not IsNothing(reader) Then
            If reader.Read Then
                ' Appending "" turns a DBNull column into an empty string, because the VB &
                ' operator treats DBNull as empty.
                m_strMenu = reader("MenuTranslation") & ""
                m_strToolTip = reader("MenuToolTip") & ""
                m_strPopupTitle = reader("PopupTitle") & ""
            End If
            reader.Close()
        End If
    End Sub

    Public Property PlugInId() As Integer
        Get
            Return m_nPlugInId
        End Get
        Set(ByVal Value As Integer)
            m_nPlugInId = Value
        End Set
    End Property

    Public Property LanguageId() As Integer
        Get
            Return m_nLanguageId
        End Get
        Set(ByVal Value As Integer)
            m_nLanguageId = Value
        End Set
    End Property

    Public Property Menu() As String
        Get
            Return m_strMenu
        End Get
        Set(ByVal Value As String)
            m_strMenu = Value
        End Set
    End Property

    Public Property ToolTip() As String
        Get
            Return m_strToolTip
        End Get
        Set(ByVal Value As String)
            m_strToolTip = Value
        End Set
    End Property

    Public Property PopupTitle() As String
        Get
            Return m_strPopupTitle
        End Get
        Set(ByVal Value As String)
            m_strPopupTitle = Value
        End Set
    End Property

    Public Function Save() As Boolean
        ' Each text goes through Query.FormatString before being wrapped in single quotes, while
        ' the two ids are written unquoted as numbers.
        Dim Sql As String = "Insert into AV_PlugIn_Translation  (PlugInId,LanguageId,MenuTranslation,MenuToolTip,PopupTitle) values (" & _
            m_nPlugInId & "," & _
            m_nLanguageId & ",'" & _
            Query.FormatString(m_strMenu) & "','" & _
            Query.FormatString(m_strToolTip) & "','" & _
            Query.FormatString(m_strPopupTitle) & "')"

        ' The Boolean from Execute is passed through unchanged and is the only sign of success
        ' that the caller receives.
        Return QueryFactory.GetQuery.Execute(Sql)
    End Function

End Class
