''' <summary>
''' Holds one plug-in parameter as a plain data record: an id, a category from eParamType, a
''' caption, a name, a string value and a flag. It is filled either through the full constructor or
''' through the read-write properties, and it does no validation or persistence of its own.
''' </summary>
Public Class csPlugInParameter

    ''' <summary>
    ''' Members take the default VB numbering from 0, so Custom is 0 and OtherInfos is 3; inserting
    ''' a value in the middle would renumber every value after it.
    ''' </summary>
    Public Enum eParamType
        Custom
        UserInfos
        SurveyInfos
        OtherInfos
    End Enum

    Private m_nParamId As Integer = 0
    Private m_nType As eParamType = eParamType.Custom
    Private m_strCaption As String = ""
    Private m_strName As String = ""
    Private m_strValue As String = ""
    Private m_isOnPlugIn As Boolean = False

    ''' <summary>
    ''' Leaves every field at its declared default: id 0, type Custom, empty caption, name and
    ''' value, and the flag False.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' isOnPlugIn defaults to False, so a five-argument call sets the same flag value as the empty
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal ParamId As Integer, ByVal Type As eParamType, ByVal Caption As String, ByVal Name As String, ByVal Value As String, Optional ByVal isOnPlugIn As Boolean = False)
        m_nParamId = ParamId
        m_nType = Type
        m_strCaption = Caption
        m_strName = Name
        m_strValue = Value
        m_isOnPlugIn = isOnPlugIn
    End Sub

    Public Property ParamId() As Integer
        Get
            Return m_nParamId
        End Get
        Set(ByVal Value As Integer)
            m_nParamId = Value
        End Set
    End Property

    Public Property Type() As eParamType
        Get
            Return m_nType
        End Get
        Set(ByVal Value As eParamType)
            m_nType = Value
        End Set
    End Property

    Public Property Caption() As String
        Get
            Return m_strCaption
        End Get
        Set(ByVal Value As String)
            m_strCaption = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal Value As String)
            m_strName = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return m_strValue
        End Get
        Set(ByVal Value As String)
            m_strValue = Value
        End Set
    End Property

    Public Property isOnPlugIn() As Boolean
        Get
            Return m_isOnPlugIn
        End Get
        Set(ByVal Value As Boolean)
            m_isOnPlugIn = Value
        End Set
    End Property

End Class
