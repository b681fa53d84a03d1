' Represents one plug-in row of AV_PlugIns together with its parameters and its group/survey
' access rows. The Id constructor reads the main row and then calls LoadParameters and
' LoadGroupsAndSurveys, which both key their queries on the id just read. Save writes only the
' main row. SaveParameters and SaveGroupsAndSurveys each rewrite their own child table by deleting
' it and inserting again, so for a new plug-in they only make sense after Save has produced an id.
' Database failures are kept in m_MyError rather than thrown, and callers read them through
' GetError.
Imports SyvonixAnalysis
Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixSecurity.XSS
Imports System.Web.HttpContext

Public Class csPlugIn

    ' Definir le type d'accés
    Public Enum eAccessType
        ''' <summary>
        ''' Stored as its integer value in the AccessType column, and chosen by SaveGroupsAndSurveys
        ''' to decide which rows it writes; in AV_GroupSurveyPlugIn an "All" side is written as id
        ''' 0.
        ''' </summary>
        eAllGroups_AllSurveys = 1
        eAllGroups_SelSurveys = 2
        eSelGroups_AllSurveys = 3
        eSelGroups_SelSurveys = 4
    End Enum

    ' Définir le type de popup qui sera lancé
    Public Enum ePopupType
        ''' <summary>
        ''' Written to the PopupType column as its integer value by Save.
        ''' </summary>
        Standard = 0
        Modal = 1
        Modeless = 2
    End Enum

    ' Definir le type de view mode
    Public Enum eViewMode
        ''' <summary>
        ''' Written to the ViewMode column as its integer value by Save; a new object starts as
        ''' Popup.
        ''' </summary>
        Popup = 1
        RightFrame = 2
        MainFrame = 3
    End Enum

#Region "Variables locales"
    Private m_nId As Integer = 0
    Private m_nOrder As Integer = 0
    Private m_strName As String = ""
    Private m_strDescription As String = ""
    Private m_strUrl As String = ""
    Private m_nAccessType As eAccessType = eAccessType.eAllGroups_AllSurveys
    Private m_strDisplayOnMenuName As String = ""
    Private m_IsInToolBar As Boolean = False
    Private m_strIconSrc As String = ""
    Private m_isAlwaysReload As Boolean = False
    Private m_isLoadOnBackground As Boolean = False
    Private m_nViewMode As eViewMode = eViewMode.Popup
    Private m_nPopupType As ePopupType = ePopupType.Standard
    Private m_nWidth As Integer = 0
    Private m_nHeight As Integer = 0
    Private m_nTop As Integer = 0
    Private m_nLeft As Integer = 0
    Private m_strPopupProperties As String = ""

    ' Paramètre
    Private m_nParamCount As Integer = -1
    ''' <summary>
    ''' Only allocated by LoadParameters, which grows it with ReDim Preserve. m_nParamCount stays -1
    ''' until a catalog parameter row is read, so an empty catalog leaves ParametersCount at -1 and
    ''' the SaveParameters loop runs zero times.
    ''' </summary>
    Private m_arrParams As csPlugInParameter()

#End Region

#Region "Variables internes"
    Private m_MyPlugTranslation As New csPlugInTranslation
    ''' <summary>
    ''' Keys are GroupId values read by LoadGroupsAndSurveys; the Boolean value is never read, only
    ''' key presence matters.
    ''' </summary>
    Private m_MyGroupCollection As New Hashtable
    Private m_MySurveyCollection As New Hashtable
    ''' <summary>
    ''' A new object starts disabled, and Save's insert writes isDisabled as True whatever this
    ''' field holds; only an update writes the field's value.
    ''' </summary>
    Private m_isDisabled As Boolean = True
    Private m_isDeleted As Boolean = False
    ''' <summary>
    ''' The deletion time as an OLE Automation date number, left at 0 when the row was never sent to
    ''' the bin.
    ''' </summary>
    Private m_nDeletionDate As Double = 0
    ''' <summary>
    ''' Used by LoadParameters to turn each catalog TranslationKey into the parameter's caption.
    ''' </summary>
    Private m_MyTranslation As Translation
    ''' <summary>
    ''' Stays Nothing until a save or delete fails; GetError hides that Nothing from callers.
    ''' </summary>
    Private m_MyError As csError
    Private m_MyQuery As Query
#End Region

#Region "Header"
    ' Constructeur par défaut
    Public Sub New()
        ' The id stays 0 here, which is what makes Save insert a new row instead of updating one.
        m_MyTranslation = AppContext.GetTranslation
        m_MyQuery = QueryFactory.GetQuery
    End Sub

    ' Constructeur qui charge automatiquement le PlugIn
    Public Sub New(ByVal PlugInId As Integer)
        m_MyTranslation = AppContext.GetTranslation
        m_MyQuery = QueryFactory.GetQuery

        Dim SQL As String
        Dim rs As IDataReader

        ' If no row matches, every field keeps its default and m_nId stays 0, so the loads that
        ' follow query child rows for PlugInId=0.
        SQL = "Select * from AV_PlugIns where PlugInId=" & PlugInId
        rs = m_MyQuery.GetReader(SQL)
        If Not IsNothing(rs) Then
            If rs.Read Then
                m_nId = rs("PlugInId")
                m_nOrder = rs("Order")
                ' Appending an empty string turns a DBNull column into "" instead of failing the
                ' String assignment.
                m_strName = rs("Name") & ""
                m_strDescription = rs("Description") & ""
                m_strUrl = rs("Url") & ""
                m_nAccessType = rs("AccessType")
                m_isAlwaysReload = GetBoolean(rs("AlwaysReload"))
                m_isLoadOnBackground = GetBoolean(rs("LoadOnBackground"))
                m_nViewMode = rs("ViewMode")
                m_nPopupType = rs("PopupType")
                m_strDisplayOnMenuName = rs("DisplayOnMenu") & ""
                m_IsInToolBar = GetBoolean(rs("IsInToolBar"))
                m_strIconSrc = rs("IconSrc") & ""
                m_nWidth = rs("WidthOfPopup")
                m_nHeight = rs("HeightOfPopup")
                m_nTop = rs("TopOfPopup")
                m_nLeft = rs("LeftOfPopup")
                m_strPopupProperties = rs("PopupProperties") & ""
                m_isDisabled = GetBoolean(rs("isDisabled"))
                m_isDeleted = GetBoolean(rs("isDeleted"))
                m_nDeletionDate = rs("deletionDate")
            End If
            rs.Close()
        End If

        ' Both loads must run after m_nId is filled from the row, since each filters its child
        ' table on it.
        LoadParameters()
        LoadGroupsAndSurveys()
    End Sub
#End Region

#Region "Propriétés"
    Public ReadOnly Property Id() As Integer
        Get
            Return m_nId
        End Get
    End Property

    Public Property Order() As Integer
        Get
            Return m_nOrder
        End Get
        Set(ByVal value As Integer)
            m_nOrder = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal value As String)
            ' Only the name goes through RequestCleaner.Clean; every other string setter stores
            ' its value as given.
            m_strName = RequestCleaner.Clean(value)
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_strDescription
        End Get
        Set(ByVal value As String)
            m_strDescription = value
        End Set
    End Property

    Public Property Url() As String
        Get
            Return m_strUrl
        End Get
        Set(ByVal value As String)
            m_strUrl = value
        End Set
    End Property

    Public Property AlwaysReload() As Boolean
        Get
            Return m_isAlwaysReload
        End Get
        Set(ByVal value As Boolean)
            m_isAlwaysReload = value
        End Set
    End Property

    Public Property LoadOnBackground() As Boolean
        Get
            Return m_isLoadOnBackground
        End Get
        Set(ByVal value As Boolean)
            m_isLoadOnBackground = value
        End Set
    End Property

    Public Property ViewMode() As eViewMode
        Get
            Return m_nViewMode
        End Get
        Set(ByVal value As eViewMode)
            m_nViewMode = value
        End Set
    End Property

    Public Property PopupType() As ePopupType
        Get
            Return m_nPopupType
        End Get
        Set(ByVal value As ePopupType)
            m_nPopupType = value
        End Set
    End Property

    Public Property PopupProperties() As String
        Get
            Return m_strPopupProperties
        End Get
        Set(ByVal value As String)
            m_strPopupProperties = value
        End Set
    End Property

    ' Accès autorisé
    Public Property AccessType() As eAccessType
        Get
            Return m_nAccessType
        End Get
        Set(ByVal value As eAccessType)
            m_nAccessType = value
        End Set
    End Property

    ' Adresse de l'image pour l'icône
    Public Property IconSrc() As String
        Get
            Return m_strIconSrc
        End Get
        Set(ByVal value As String)
            m_strIconSrc = value
        End Set
    End Property

    Public Property DisplayOnMenu() As String
        Get
            Return m_strDisplayOnMenuName
        End Get
        Set(ByVal value As String)
            m_strDisplayOnMenuName = value
        End Set
    End Property

    ' Plug-in affichable dans la barre d'icônes ?
    Public Property isInToolBar() As Boolean
        Get
            Return m_IsInToolBar
        End Get
        Set(ByVal value As Boolean)
            m_IsInToolBar = value
        End Set
    End Property

    ' Largeur du popup
    Public Property Width() As Integer
        Get
            Return m_nWidth
        End Get
        Set(ByVal value As Integer)
            m_nWidth = value
        End Set
    End Property

    ' Hauteur du popup
    Public Property Height() As Integer
        Get
            Return m_nHeight
        End Get
        Set(ByVal value As Integer)
            m_nHeight = value
        End Set
    End Property

    ' Top du popup
    Public Property Top() As Integer
        Get
            Return m_nTop
        End Get
        Set(ByVal value As Integer)
            m_nTop = value
        End Set
    End Property

    ' Left du popup
    Public Property Left() As Integer
        Get
            Return m_nLeft
        End Get
        Set(ByVal value As Integer)
            m_nLeft = value
        End Set
    End Property

    ' PlugIn disabled ?
    Public Property isDisabled() As Boolean
        Get
            Return m_isDisabled
        End Get
        Set(ByVal value As Boolean)
            m_isDisabled = value
        End Set
    End Property

    ' PlugIn deleted (but always set in the Bin) ?
    Public Property isDeleted() As Boolean
        Get
            Return m_isDeleted
        End Get
        Set(ByVal value As Boolean)
            m_isDeleted = value
        End Set
    End Property

    ' Date de suppressions
    Public ReadOnly Property DeletionDate() As Double
        Get
            Return m_nDeletionDate
        End Get
    End Property

    ' Obtenir un paramètre
    Default Public Property Parameters(ByVal Index As Integer) As csPlugInParameter
        Get
            ' Valid indexes run from 0 to ParametersCount - 1: catalog parameters first in
            ' ParameterId order, then the plug-in's custom ones.
            Return m_arrParams(Index)
        End Get
        Set(ByVal value As csPlugInParameter)
            m_arrParams(Index) = value
        End Set
    End Property

    ' Nombre total de paramètres
    Public ReadOnly Property ParametersCount() As Integer
        Get
            Return m_nParamCount
        End Get
    End Property

    ' Translations
    Public ReadOnly Property Translation() As csPlugInTranslation
        Get
            Return m_MyPlugTranslation
        End Get
    End Property

    ' Error
    Public ReadOnly Property GetError() As csError
        Get
            ' A fresh no-error object is returned when nothing has failed, so callers can always
            ' read the result without a Nothing check.
            If IsNothing(m_MyError) Then Return New csError(csError.eCustomError.e_No_Error, "", "")
            Return m_MyError
        End Get
    End Property

#End Region

#Region "Méthodes"
    ' Save an object
    Public Function Save() As Boolean
        Dim SQL As String
        Dim rs As IDataReader

        ' Vérifier si le nom en Update n'existe pas pour un autre plug-in
        SQL = "Select [Name] from AV_PlugIns where [Name]='" & Query.FormatString(m_strName) & "' and PlugInId<>" & m_nId
        rs = m_MyQuery.GetReader(SQL)
        If Not IsNothing(rs) Then
            If rs.Read Then
                m_MyError = New csError(csError.eCustomError.eAdmin_DUPLICATE_PLUGIN_NAME, "", "")
                rs.Close()
                Return False
            End If
            rs.Close()
        End If


        ' An id of 0 means the object was never stored: insert, otherwise update.
        If m_nId = 0 Then
            SQL = "Select count(PlugInId) as CountOfPlugIns from AV_PlugIns"
            rs = m_MyQuery.GetReader(SQL)
            If Not IsNothing(rs) Then
                If rs.Read Then
                    ' The new plug-in is ordered after the existing ones by using the current row
                    ' count: with 3 rows already present it gets Order 3, which follows rows
                    ' numbered 0 to 2.
                    m_nOrder = rs("CountOfPlugIns")
                End If
                rs.Close()
            End If
            ' The insert fixes isDisabled to True and both isDeleted and deletionDate to 0, so a
            ' freshly created plug-in is disabled and out of the bin.
            SQL = "Insert into AV_PlugIns ([Order],[Name],Description,Url,AccessType,ViewMode,PopupType,DisplayOnMenu,isInToolBar,IconSrc,AlwaysReload,LoadOnBackground,WidthOfPopup,HeightOfPopup,LeftOfPopup,TopOfPopup,PopupProperties,isDisabled,isDeleted,deletionDate) " & _
                  " values (" & m_nOrder & ",'" & Query.FormatString(m_strName) & "','" & Query.FormatString(m_strDescription) & "','" & Query.FormatString(m_strUrl) & "'," & CInt(m_nAccessType) & "," & CInt(m_nViewMode) & "," & CInt(m_nPopupType) & ",'" & Query.FormatString(m_strDisplayOnMenuName) & "'," & Query.FormatBoolean(m_IsInToolBar) & ",'" & Query.FormatString(m_strIconSrc) & "'," & Query.FormatBoolean(m_isAlwaysReload) & "," & Query.FormatBoolean(m_isLoadOnBackground) & "," & m_nWidth & "," & m_nHeight & "," & m_nLeft & "," & m_nTop & ",'" & Query.FormatString(m_strPopupProperties) & "'," & Query.FormatBoolean(True) & ",0,0)"
            ' m_nId is passed to Execute together with the table and key column names, and the log
            ' line that follows reports m_nId as the new plug-in's id.
            If m_MyQuery.Execute(SQL, m_nId, "AV_PlugIns", "PlugInId") Then
                csLog.Trace(csLog.eType.Infos, "Add new plug-in", "Creation of Plug-In " & m_strName & " [" & m_nId & "]", "BrisaTec.csPlugIn.Save()")
                Return True
            Else
                ' The failure is taken from the query object's last exception, so it must be read
                ' before another query runs.
                m_MyError = New csError(m_MyQuery.LastException, "", "", "", csError.eCustomError.e_No_Error)
                Return False
            End If
        Else
            ' The update leaves isDeleted and deletionDate untouched; only Delete changes them.
            SQL = "Update AV_PlugIns set [Order]=" & m_nOrder & _
            ",[Name]='" & Query.FormatString(m_strName) & "'" & _
            ",Description='" & Query.FormatString(m_strDescription) & "'" & _
            ",Url='" & Query.FormatString(m_strUrl) & "'" & _
            ",AccessType=" & CInt(m_nAccessType) & _
            ",ViewMode=" & CInt(m_nViewMode) & _
            ",PopupType=" & CInt(m_nPopupType) & _
            ",DisplayOnMenu='" & Query.FormatString(m_strDisplayOnMenuName) & "'" & _
            ",isInToolBar=" & Query.FormatBoolean(m_IsInToolBar) & _
            ",IconSrc='" & Query.FormatString(m_strIconSrc) & "'" & _
            ",AlwaysReload=" & Query.FormatBoolean(m_isAlwaysReload) & _
            ",LoadOnBackground=" & Query.FormatBoolean(m_isLoadOnBackground) & _
            ",WidthOfPopup=" & m_nWidth & _
            ",HeightOfPopup=" & m_nHeight & _
            ",LeftOfPopup=" & m_nLeft & _
            ",TopOfPopup=" & m_nTop & _
            ",PopupProperties='" & Query.FormatString(m_strPopupProperties) & "'" & _
            ",isDisabled=" & Query.FormatBoolean(m_isDisabled) & _
            " Where PlugInId=" & m_nId

            ' On failure the error is stored and False is returned; no exception reaches the
            ' caller.
            Dim isOk As Boolean = m_MyQuery.Execute(SQL)
            If Not isOk Then m_MyError = New csError(m_MyQuery.LastException, "", "", "", csError.eCustomError.e_No_Error)
            Return isOk
        End If
    End Function

    ' Delete an object
    Public Function Delete(Optional ByVal SendToBin As Boolean = True) As Boolean
        Dim SQL As String = ""
        If SendToBin Then
            ' Soft delete: the row stays and is only flagged and stamped. Replace turns a comma
            ' decimal separator into a dot so the number remains a valid SQL literal under
            ' cultures such as French, e.g. 12345,75 becomes 12345.75. The in-memory m_isDeleted
            ' and m_nDeletionDate are not changed.
            SQL = "Update AV_PlugIns set isDeleted=-1,deletionDate=" & Replace(Date.Now.ToOADate, ",", ".") & " where PlugInId=" & m_nId
            If m_MyQuery.Execute(SQL) Then
                csLog.Trace(csLog.eType.Infos, "Send the plug-in to the recycle bin", "Send the plug-in '" & m_strName & "' into the recycle bin", "BrisaTec.csPlugIn.Delete()")
                Return True
            Else
                m_MyError = New csError(m_MyQuery.LastException, "", "", "", csError.eCustomError.e_No_Error)
                Return False
            End If
        Else
            ' Deletes for good. The translation, parameter and group/survey rows are removed
            ' before the plug-in row itself. Only the result of the plug-in row delete is checked.
            SQL = "Delete from AV_PlugIn_Translation where PlugInId=" & m_nId
            m_MyQuery.Execute(SQL)

            SQL = "Delete from AV_PlugIn_Parameters where PlugInId=" & m_nId
            m_MyQuery.Execute(SQL)

            SQL = "Delete from AV_GroupSurveyPlugIn where PlugInId=" & m_nId
            m_MyQuery.Execute(SQL)

            SQL = "Delete from AV_PlugIns where PlugInId=" & m_nId
            If Not m_MyQuery.Execute(SQL) Then
                m_MyError = New csError(m_MyQuery.LastException, "", "", "", csError.eCustomError.e_No_Error)
                Return False
            End If

            ' Reached only when the plug-in row itself was deleted; failures in the earlier child
            ' deletes go unreported.
            csLog.Trace(csLog.eType.Infos, "Deletion of plug-in", "Deletion of Plug-In " & m_strName & " [" & m_nId & "]", "BrisaTec.csPlugIn.Delete()")
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds the parameter array in two passes. The first takes every catalog parameter and gives
    ''' it a slot. The second marks the ones this plug-in uses and appends its custom ones. With
    ''' catalog ids 1, 2 and 5 in slots 0 to 2, a plug-in row with ParameterId 5 flags slot 2, and a
    ''' custom row becomes slot 3, giving a count of 4.
    ''' </summary>
    Public Sub LoadParameters()
        Dim SQL As String
        Dim rs As IDataReader

        ' Créer la collection de paramètre source
        m_nParamCount = -1
        ' ParameterId -1 is excluded from the catalog because that id marks custom parameters in
        ' the plug-in table.
        SQL = "SELECT * from AV_Parameters where ParameterId<>-1 order by ParameterId"
        rs = m_MyQuery.GetReader(SQL)
        If Not IsNothing(rs) Then
            Dim ParamsIndex As New Hashtable
            Do While rs.Read
                ' The first row switches the count from its "not loaded" value of -1 to a real
                ' index of 0.
                If m_nParamCount = -1 Then m_nParamCount = 0

                ' Charger les informations
                ReDim Preserve m_arrParams(m_nParamCount)
                m_arrParams(m_nParamCount) = New csPlugInParameter

                With m_arrParams(m_nParamCount)
                    .ParamId = rs("ParameterId")
                    .Type = rs("Type")
                    .Name = rs("ParameterName") & ""
                    .Value = rs("ParameterValue") & ""
                    .Caption = m_MyTranslation(rs("TranslationKey") & "")
                    ' Maps ParameterId to its array slot so the second pass can find a catalog
                    ' entry without scanning.
                    ParamsIndex.Add(.ParamId, m_nParamCount)
                End With

                m_nParamCount += 1
            Loop
            rs.Close()

            ' Charger les informations
            SQL = "SELECT * from AV_PlugIn_Parameters where PlugInId=" & m_nId
            rs = m_MyQuery.GetReader(SQL)
            If Not IsNothing(rs) Then
                Do While rs.Read
                    ' A row with a real ParameterId only flags the matching catalog entry; its
                    ' stored Name and Value are not read back here.
                    If rs("ParameterId") <> -1 Then
                        ' Marquer ce paramètre comme étant activé
                        m_arrParams(ParamsIndex(rs("ParameterId"))).isOnPlugIn = True
                    Else
                        ' Ajouter ce paramètre
                        ReDim Preserve m_arrParams(m_nParamCount)
                        ' Custom parameters have no catalog entry, so the row's Name is used both
                        ' where the catalog supplies the name and where it supplies the caption.
                        m_arrParams(m_nParamCount) = New csPlugInParameter(-1, csPlugInParameter.eParamType.Custom, rs("Name") & "", rs("Name") & "", rs("Value") & "", True)
                        m_nParamCount += 1
                    End If
                Loop
                rs.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rewrites the plug-in's parameter rows from the current flags rather than updating them. Only
    ''' entries with isOnPlugIn set are stored, and custom ones are written with ParamId -1 so that
    ''' LoadParameters treats them as custom again.
    ''' </summary>
    Public Sub SaveParameters()
        Dim SQL As String

        ' Enlever tous les paramètres
        SQL = "Delete * from AV_PlugIn_Parameters where PlugInId=" & m_nId
        ' Everything is cleared first, so an entry that is no longer flagged simply has no row
        ' after the inserts.
        m_MyQuery.Execute(SQL)

        Dim i As Integer = 0
        With Me
            For i = 0 To m_nParamCount - 1
                With m_arrParams(i)
                    If .isOnPlugIn Then
                        SQL = "Insert into AV_PlugIn_Parameters (PlugInId,ParameterId,[Name],[Value]) values (" & m_nId & "," & .ParamId & ",'" & Query.FormatString(.Name) & "','" & Query.FormatString(.Value) & "')"
                        m_MyQuery.Execute(SQL)
                    End If
                End With
            Next
        End With
    End Sub

    Public Sub LoadTranslation(ByVal LanguageId As Integer)
        ' Replaces the previous translation object outright for the requested language.
        m_MyPlugTranslation = New csPlugInTranslation(m_nId, LanguageId)
        ' When the language has no menu text, the plug-in's name is used in its place.
        If m_MyPlugTranslation.Menu = "" Then m_MyPlugTranslation.Menu = m_strName
    End Sub

    Public Sub LoadGroupsAndSurveys()
        ' New tables on each call, so access removed in the database disappears from memory too.
        m_MyGroupCollection = New Hashtable
        m_MySurveyCollection = New Hashtable

        Dim SQL As String = "Select * from AV_GroupSurveyPlugIn where PlugInId=" & m_nId
        Dim rs As IDataReader = m_MyQuery.GetReader(SQL)
        If Not IsNothing(rs) Then
            Do While rs.Read
                ' Id 0 is the "all" marker and is never added. A plug-in with all groups therefore
                ' has an empty group table and isAccessAllowForGroup returns False for every
                ' group, so AccessType has to be checked first.
                If rs("GroupId") <> 0 Then
                    If Not m_MyGroupCollection.ContainsKey(rs("GroupId")) Then m_MyGroupCollection.Add(rs("GroupId"), True)
                End If
                If rs("SurveyId") <> 0 Then
                    If Not m_MySurveyCollection.ContainsKey(rs("SurveyId")) Then m_MySurveyCollection.Add(rs("SurveyId"), True)
                End If
            Loop
            rs.Close()
        End If
    End Sub

    ''' <summary>
    ''' GroupIds and SurveyIds are semicolon-separated id lists such as "3;7". Which list is used
    ''' depends on AccessType, and the list that does not apply is ignored.
    ''' </summary>
    Public Sub SaveGroupsAndSurveys(Optional ByVal GroupIds As String = "", Optional ByVal SurveyIds As String = "")
        Dim SQL As String

        ' Enlever tous les enregistrements
        SQL = "Delete from AV_GroupSurveyPlugIn where PlugInId=" & m_nId
        ' Old rows are deleted before the inserts, so a call with empty lists on a selective
        ' access type leaves the plug-in with no access rows.
        m_MyQuery.Execute(SQL)

        With Me
            Select Case m_nAccessType
                Case eAccessType.eAllGroups_AllSurveys
                    ' Tout pour tous
                    SQL = "Insert into AV_GroupSurveyPlugIn (PlugInId,GroupId,SurveyId) values (" & m_nId & ",0,0)"
                    ' A single row with group 0 and survey 0 grants everything.
                    m_MyQuery.Execute(SQL)

                Case eAccessType.eAllGroups_SelSurveys
                    ' Quelques questionnaires pour tous
                    If SurveyIds <> "" Then
                        Dim i As Integer
                        Dim SurveysArr() As String = SurveyIds.Split(";")
                        For i = 0 To SurveysArr.Length - 1
                            Dim nSurveyId As Integer
                            ' Pieces that do not parse are skipped, such as the empty piece after
                            ' the trailing semicolon in "3;7;".
                            If Integer.TryParse(SurveysArr(i), nSurveyId) Then
                                SQL = "Insert into AV_GroupSurveyPlugIn (PlugInId,GroupId,SurveyId) values (" & m_nId & ",0," & nSurveyId & ")"
                                m_MyQuery.Execute(SQL)
                            End If
                        Next
                    End If


                Case eAccessType.eSelGroups_AllSurveys
                    ' Tous les questionnaires pour certains groupes
                    If GroupIds <> "" Then
                        Dim i As Integer
                        Dim GroupsArr() As String = GroupIds.Split(";")
                        For i = 0 To GroupsArr.Length - 1
                            Dim nGroupId As Integer
                            If Integer.TryParse(GroupsArr(i), nGroupId) Then
                                SQL = "Insert into AV_GroupSurveyPlugIn (PlugInId,GroupId,SurveyId) values (" & m_nId & "," & nGroupId & ",0)"
                                m_MyQuery.Execute(SQL)
                            End If
                        Next
                    End If

                Case eAccessType.eSelGroups_SelSurveys
                    ' Certains questionnaires pour certains groupes
                    If GroupIds <> "" And SurveyIds <> "" Then
                        Dim i, j As Integer
                        Dim GroupsArr() As String = GroupIds.Split(";")
                        Dim SurveysArr() As String = SurveyIds.Split(";")
                        For i = 0 To GroupsArr.Length - 1
                            For j = 0 To SurveysArr.Length - 1
                                Dim nGroupId, nSurveyId As Integer
                                If Integer.TryParse(GroupsArr(i), nGroupId) AndAlso Integer.TryParse(SurveysArr(j), nSurveyId) Then
                                    SQL = "Insert into AV_GroupSurveyPlugIn (PlugInId,GroupId,SurveyId) values (" & m_nId & "," & nGroupId & "," & nSurveyId & ")"
                                    m_MyQuery.Execute(SQL)
                                End If
                            Next
                        Next
                    End If
            End Select
        End With

        ' Reload
        LoadGroupsAndSurveys()
    End Sub

    ''' <summary>
    ''' A plain lookup in the table filled by LoadGroupsAndSurveys; see its handling of id 0 for the
    ''' "all" case.
    ''' </summary>
    Public Function isAccessAllowForGroup(ByVal GroupId As Integer) As Boolean
        Return m_MyGroupCollection.ContainsKey(GroupId)
    End Function

    ''' <summary>
    ''' Same lookup for surveys; a plug-in for all surveys stores survey 0 only, so this returns
    ''' False for any survey.
    ''' </summary>
    Public Function isAccessAllowForSurvey(ByVal SurveyId As Integer) As Boolean
        Return m_MySurveyCollection.ContainsKey(SurveyId)
    End Function
#End Region

End Class
