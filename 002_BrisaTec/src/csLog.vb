' Writes trace entries to a per-day XML log file and converts logs in an older layout to the
' current one. Trace builds a TraceItem from the caller's text plus the current user, IP address
' and application version. WriteInFile then reads the whole file, converts it if its root lacks
' the v attribute, inserts the new item's XML just after the opening root tag and rewrites the
' file. Each read-modify-write runs under one shared lock, so concurrent calls in this process do
' not interleave. UpdateFile runs the same path with no item, which converts a file in place.
Imports System.Xml
Imports System.IO
Imports SyvonixCommon
Imports SyvonixUsers

Public Class csLog

#Region "Xml declararions"

    ''' <summary>
    ''' Element and attribute names of the current layout; the attribute names are kept short
    ''' because every entry repeats them.
    ''' </summary>
    Const XML_NAME_ROOT As String = "root"
    Const XML_NAME_ITEM As String = "item"

    Const XML_ATT_ID As String = "id"
    Const XML_ATT_TITLE As String = "c"
    Const XML_ATT_TYPE As String = "t"
    Const XML_ATT_DESCRIPTION As String = "d"
    Const XML_ATT_DATE As String = "dt"
    Const XML_ATT_USER_ID As String = "usrId"
    Const XML_ATT_USER_NAME As String = "usrName"
    Const XML_ATT_IP_ADDRESS As String = "ip"
    Const XML_ATT_SOURCE As String = "s"
    Const XML_ATT_VERSION As String = "v"

    ''' <summary>
    ''' Version written for entries converted from the older layout, since those nodes carry no
    ''' application version.
    ''' </summary>
    Const UNKNOWN_VERSION As String = "Unknown"

#End Region

#Region "Declarations"

    ''' <summary>
    ''' The [DATE] placeholder is replaced with yyyyMMdd, so each calendar day gets its own file.
    ''' </summary>
    Private Const LOG_DIR As String = "Logs\"
    Private Const LOG_FILE_NAME As String = "[DATE]_TraceLog.xml"
    ''' <summary>
    ''' Shared across all calls so that two threads cannot both load the same file and then
    ''' overwrite each other's new entry.
    ''' </summary>
    Private Shared ReadOnly m_oWriteLock As New Object

#End Region

#Region "Type enum"

    Public Enum eType As Integer
        Infos = 0
        Errors = 1
        Warnings = 2
    End Enum

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Logs to the day file under the configured base path and returns False only if the final
    ''' write fails.
    ''' </summary>
    Public Shared Function Trace(ByVal Type As eType, ByVal Title As String, ByVal Description As String, ByVal Source As String) As Boolean
        Dim strFile As String
        Dim oTraceItem As TraceItem

        ' Gives BasePath & "Logs\" & yyyyMMdd & "_TraceLog.xml". No separator is added, so
        ' BasePath must already end with one.
        strFile = AppSettings.GetInstance()(AppSettings.eKey.BasePath) & LOG_DIR & LOG_FILE_NAME.Replace("[DATE]", Format(Now, "yyyyMMdd"))

        oTraceItem = New TraceItem(Type, Title, Description, Source)
        Return WriteInFile(strFile, oTraceItem)
    End Function

    ''' <summary>
    ''' Same as the other overload, but the caller chooses the file path.
    ''' </summary>
    Public Shared Function Trace(ByVal FileName As String, ByVal Type As eType, ByVal Title As String, ByVal Description As String, ByVal Source As String) As Boolean
        Dim oTraceItem As New TraceItem(Type, Title, Description, Source)
        Return WriteInFile(FileName, oTraceItem)
    End Function

#End Region

#Region "Write in file"

    ''' <summary>
    ''' Default content is an empty current-layout root, which is used when the file does not exist
    ''' yet.
    ''' </summary>
    Private Shared Function WriteInFile(ByVal FileName As String, ByVal Item As TraceItem) As Boolean
        Dim strContent As String = "<" & XML_NAME_ROOT & " " & XML_ATT_VERSION & "=""1.0.0""></" & XML_NAME_ROOT & ">"
        Dim oWriter As StreamWriter

        SyncLock m_oWriteLock
            ' Exceptions from loading or converting an existing file are raised here, outside the
            ' Try, so they reach the caller instead of producing False.
            If isFileExists(FileName) Then
                Dim oXmlDoc As New Xml.XmlDocument
                oXmlDoc.Load(FileName)

                strContent = oXmlDoc.DocumentElement.OuterXml

                ' A root without the v attribute marks the older layout, and its children are
                ' rebuilt as current-layout items before the new entry is added.
                If IsNothing(oXmlDoc.DocumentElement.Attributes(XML_ATT_VERSION)) Then
                    strContent = UpdateContent(strContent)
                End If

                If Not IsNothing(Item) Then
                    ' The Id is the number of entries already present. A file with 3 items gives
                    ' the new item Id 3, and because new items go first, the ids read 3, 2, 1, 0
                    ' from top to bottom.
                    Item.Id = oXmlDoc.DocumentElement.ChildNodes.Count
                End If
            End If

            ' UpdateFile passes Nothing, which arrives as a default TraceItem whose date is
            ' Nothing. This date check is therefore what keeps an empty entry out of a
            ' conversion-only call.
            If Not IsNothing(Item) AndAlso Not IsNothing(Item.DateOfEvent) AndAlso Item.DateOfEvent <> "" Then
                ' Replace looks for the exact opening tag text. Inserting right after it makes the
                ' new item the root's first child, so the file is ordered newest first.
                strContent = strContent.Replace("<" & XML_NAME_ROOT & " " & XML_ATT_VERSION & "=""1.0.0"">", "<" & XML_NAME_ROOT & " " & XML_ATT_VERSION & "=""1.0.0"">" & Item.ToXmlString)
            End If

            Try
                ' Append is False because strContent already holds the whole document, which
                ' replaces the old file.
                oWriter = New StreamWriter(FileName, False, Text.Encoding.UTF8)
                oWriter.Write(strContent)
                oWriter.Close()

                Return True
            Catch ex As Exception
                Return False
            End Try
        End SyncLock

    End Function

#End Region

#Region "Update older log file"

    ''' <summary>
    ''' Update the log file转化旧版本的log文件
    ''' </summary>
    Public Shared Sub UpdateFile(ByVal FileName As String)
        ' Rewrites the file through WriteInFile without adding an entry. The file is only
        ' converted if it exists and its root lacks v; otherwise it is written back unchanged or
        ' created empty.
        WriteInFile(FileName, Nothing)
    End Sub

    ''' <summary>
    ''' Builds a new root and turns each old child node into a TraceItem whose Id is its position,
    ''' so the first old node gets Id 0.
    ''' </summary>
    Private Shared Function UpdateContent(ByVal Content As String) As String
        Dim strContent As String = "<" & XML_NAME_ROOT & " " & XML_ATT_VERSION & "=""1.0.0"">"
        Dim oXmlDoc As New Xml.XmlDocument
        oXmlDoc.LoadXml(Content)

        For iItem As Integer = 0 To oXmlDoc.DocumentElement.ChildNodes.Count - 1

            Dim XmlNode As Xml.XmlNode = oXmlDoc.DocumentElement.ChildNodes(iItem)
            Dim oTraceItem As New TraceItem(XmlNode)
            oTraceItem.Id = iItem
            strContent &= oTraceItem.ToXmlString()

        Next

        strContent &= "</" & XML_NAME_ROOT & ">"
        Return strContent
    End Function


#End Region

#Region "TraceItem strucutre"

    ''' <summary>
    ''' Holds one log entry and serializes it as a single self-closing item element.
    ''' </summary>
    Private Structure TraceItem
        Private m_nId As Integer


        ''' <summary>
        ''' Reads an entry in the older layout, where the node name gives the type and upper-case
        ''' attributes hold the fields.
        ''' </summary>
        Public Sub New(ByVal OlderXmlNode As XmlNode)
            m_strTitle = GetXmlAttribute(OlderXmlNode, "COMMENT")

            ' Any other node name leaves Type at its default, Infos.
            Select Case OlderXmlNode.Name
                Case "TRACEERROR" : Type = eType.Errors
                Case "TRACEEXCLAMATION" : Type = eType.Warnings
                Case "TRACEEVENT" : Type = eType.Infos
            End Select

            m_strDescription = GetXmlAttribute(OlderXmlNode, "DESCRIPTION")
            m_strIpAddress = GetXmlAttribute(OlderXmlNode, "IPADDRESS")
            m_strSource = GetXmlAttribute(OlderXmlNode, "SOURCE")
            m_strUserName = GetXmlAttribute(OlderXmlNode, "USERNAME")
            ' A missing USERID attribute reads as "", and CInt("") raises, so a file containing
            ' such a node cannot be converted.
            m_nUserId = CInt(GetXmlAttribute(OlderXmlNode, "USERID"))
            m_strDateOfEvent = GetXmlAttribute(OlderXmlNode, "DATE")

            m_strVersion = UNKNOWN_VERSION

            ' Title and description fall back on each other, so an entry with only one of them
            ' still shows text in both.
            If m_strTitle = "" Then
                m_strTitle = m_strDescription
            End If

            If m_strDescription = "" Then
                m_strDescription = m_strTitle
            End If
        End Sub

        ''' <summary>
        ''' Returns "" for a missing attribute, so callers need no null checks.
        ''' </summary>
        Private Function GetXmlAttribute(ByVal XmlNode As XmlNode, ByVal AttributeName As String) As String
            If Not IsNothing(XmlNode.Attributes(AttributeName)) Then
                Return XmlNode.Attributes(AttributeName).Value
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Fills in the current IP address, user id and application version from AppContext
        ''' alongside the caller's text.
        ''' </summary>
        Public Sub New(ByVal Type As eType, ByVal Title As String, ByVal Description As String, ByVal Source As String)
            Me.m_strTitle = Title
            Me.m_nType = Type
            Me.m_strDescription = Description
            Me.m_strIpAddress = AppContext.GetIPAddress()
            Me.m_strSource = Source
            Me.m_strUserName = String.Empty
            Me.m_nUserId = AppContext.GetUserId()
            ' The user name is looked up only for a non-zero user id. Any failure of the lookup is
            ' ignored, leaving the name empty.
            If m_nUserId <> 0 Then
                Try
                    Dim oUser As User = AppContext.GetUser()
                    If Not IsNothing(oUser) Then
                        Me.m_strUserName = oUser.Name
                    End If
                Catch ex As Exception

                End Try
            End If
            ' With no user name found, the application name is used, so usrName is never left
            ' empty by this constructor.
            If m_strUserName = String.Empty Then
                m_strUserName = AppContext.ApplicationName
            End If
            ' Now.ToString follows the current culture, so the dt text differs between machines
            ' with different settings.
            Me.m_strDateOfEvent = Now.ToString
            Me.m_strVersion = AppContext.ApplicationVersion.ToString

            If Me.m_strTitle = String.Empty Then
                Me.m_strTitle = Me.m_strDescription
            End If
            If Me.m_strDescription = String.Empty Then
                Me.m_strDescription = Me.m_strTitle
            End If
        End Sub
        Public Property Id() As Integer
            Get
                Return Me.m_nId
            End Get
            Set(ByVal value As Integer)
                Me.m_nId = value
            End Set
        End Property
        Public Property DateOfEvent() As String
            Get
                Return Me.m_strDateOfEvent
            End Get
            Set(ByVal value As String)
                Me.m_strDateOfEvent = value
            End Set
        End Property
        Public Property UserId() As Integer
            Get
                Return Me.m_nUserId
            End Get
            Set(ByVal value As Integer)
                Me.m_nUserId = value
            End Set
        End Property
        Public Property UserName() As String
            Get
                Return Me.m_strUserName
            End Get
            Set(ByVal value As String)
                Me.m_strUserName = value
            End Set
        End Property
        Public Property IPAddress() As String
            Get
                Return Me.m_strIpAddress
            End Get
            Set(ByVal value As String)
                Me.m_strIpAddress = value
            End Set
        End Property
        Public Property Type() As eType
            Get
                Return Me.m_nType
            End Get
            Set(ByVal value As eType)
                Me.m_nType = value
            End Set
        End Property
        Public Property Title() As String
            Get
                Return Me.m_strTitle
            End Get
            Set(ByVal value As String)
                Me.m_strTitle = value
            End Set
        End Property
        Public Property Description() As String
            Get
                Return Me.m_strDescription
            End Get
            Set(ByVal value As String)
                Me.m_strDescription = value
            End Set
        End Property
        Public Property Source() As String
            Get
                Return Me.m_strSource
            End Get
            Set(ByVal value As String)
                Me.m_strSource = value
            End Set
        End Property
        Public Property Version() As String
            Get
                Return Me.m_strVersion
            End Get
            Set(ByVal value As String)
                Me.m_strVersion = value
            End Set
        End Property
        Private m_strDateOfEvent As String
        Private m_nUserId As Integer
        Private m_strUserName As String
        Private m_strIpAddress As String
        Private m_nType As eType
        Private m_strTitle As String
        Private m_strDescription As String
        Private m_strSource As String
        Private m_strVersion As String

        ''' <summary>
        ''' Text fields go through HtmlEncode before being placed inside double-quoted attributes.
        ''' The id, type number, user id, IP address and version are inserted as they are.
        ''' </summary>
        Public Function ToXmlString() As String
            Return "<" & XML_NAME_ITEM & " " & XML_ATT_ID & "=""" & m_nId & """" & _
                    " " & XML_ATT_TITLE & "=""" & HtmlEncode(m_strTitle) & """" & _
                    " " & XML_ATT_TYPE & "=""" & CInt(m_nType) & """" & _
                    " " & XML_ATT_DATE & "=""" & HtmlEncode(m_strDateOfEvent) & """" & _
                    " " & XML_ATT_USER_ID & "=""" & m_nUserId & """" & _
                    " " & XML_ATT_USER_NAME & "=""" & HtmlEncode(m_strUserName) & """" & _
                    " " & XML_ATT_DESCRIPTION & "=""" & HtmlEncode(m_strDescription) & """" & _
                    " " & XML_ATT_IP_ADDRESS & "=""" & m_strIpAddress & """" & _
                    " " & XML_ATT_SOURCE & "=""" & HtmlEncode(m_strSource) & """" & _
                    " " & XML_ATT_VERSION & "=""" & m_strVersion & """/>"
        End Function
    End Structure


#End Region

End Class
