Imports BrisaTec.Application
Imports SyvonixCommon
Imports SyvonixSettings
Imports SyvonixUsers
Imports SyvonixDAL
Imports SyvonixSurvey
Imports SyvonixSecurity
Imports SyvonixExchange
Imports System.Text
Imports System.Data
Imports System.Web.HttpUtility
Imports System.Web

Partial Public Class UserProperties
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each member is one more than the previous, so Load=0, Save=1, Delete=2, SendEmail=3,
    ''' SaveAdminEntities=4, SaveContacts=5 and SaveUIPreferences=6. Page_Load converts the posted
    ''' ActionId number straight to this enum, so reordering or inserting members changes what each
    ''' posted number does.
    ''' </summary>
    Enum eActionId
        Load = 0
        Save = Load + 1
        Delete = Save + 1
        SendEmail = Delete + 1
        SaveAdminEntities = SendEmail + 1
        SaveContacts = SaveAdminEntities + 1
        SaveUIPreferences = SaveContacts + 1
    End Enum

    'Common properties
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()
    ''' <summary>
    ''' Starts as Load. Page_Load replaces it only for a tree delete or a posted ActionId, and
    ''' LoadUser reads it again to tell whether a deletion just succeeded.
    ''' </summary>
    Protected m_nActionId As eActionId = eActionId.Load
    ''' <summary>
    ''' Set to 0 after a successful action and to -1 after a failed save, delete or e-mail. LoadUser
    ''' combines it with the action to choose which user to show.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    ''' <summary>
    ''' Holds the exception message after a failure. After an e-mail is sent it holds the translated
    ''' success text instead.
    ''' </summary>
    Protected m_strErrorDescription As String = String.Empty

    Protected m_strLanguageOption As String = String.Empty
    ''' <summary>
    ''' Holds one option tag for each right the current viewer may assign, built by LoadRightOfUser.
    ''' </summary>
    Protected m_strRightOption As String = String.Empty
    ''' <summary>
    ''' Receives disabled and readonly attributes when the edited user holds a right with visible
    ''' administration that the viewer is not allowed to hand out.
    ''' </summary>
    Protected m_strRightDisable As String = String.Empty
    Protected m_strProfileDefViewModeOptions As String = String.Empty
    Protected m_strSubPopModeOption As String = String.Empty
    ''' <summary>
    ''' Ends up as " checked" for a virtual user, as a hidden style when the option must not be
    ''' offered, or stays empty.
    ''' </summary>
    Protected m_strIsVirtualUser As String = String.Empty
    ''' <summary>
    ''' Holds " checked" for a disabled user. For a new or blank user it holds " checked disabled",
    ''' so the box is shown ticked and greyed out.
    ''' </summary>
    Protected m_strIsDisable As String = String.Empty
    Protected m_strAuthenticityToken As String = String.Empty
    Protected m_strSAMAccountName As String = String.Empty
    Protected m_MyTranslation As Translation = AppContext.GetTranslation()
    Protected m_strContextualMenu As String = String.Empty
    ''' <summary>
    ''' Both folder fields are URLs, not disk paths: the physical path is converted to a URL and
    ''' given the same four-level "../" prefix used for the control's root path.
    ''' </summary>
    Protected m_strFolderName As String = String.Empty
    ''' <summary>
    ''' Holds the URL of a temporary XML file that lists the user's current administration
    ''' selections. The contact pair below follows the same pattern.
    ''' </summary>
    Protected m_strSelectionFileName As String = String.Empty
    Protected m_strContactFolderName As String = String.Empty
    Protected m_strSelectionContactFileName As String = String.Empty
    Protected MyUserInfo As BrisaTec.UserAccountControl
    Protected m_MyUser As User = Nothing
    Protected m_strDefaultSurveyOptions As String = String.Empty
    ''' <summary>
    ''' Defaults to an empty JSON object, and LoadUIPreferences keeps that default when nothing is
    ''' stored, so the page never emits an empty value here.
    ''' </summary>
    Protected m_strUiPreferences As String = "{}"


#Region " Code généré par le Concepteur Web Form "

    'REMARQUE : la déclaration de procédure suivante est requise par le Concepteur Web Form
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'REMARQUE : le code suivant est placé ici par le Concepteur Web Form
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : le code d'initialisation requis par le Concepteur Web Form
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Order matters: the action runs first and LoadUser always runs after it, even when the action
    ''' failed, so the page shows the state the action left behind. CreateContextualMenu runs last
    ''' because it only builds script and reads no user data.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'The tree deletes by POST, so with the anti-forgery token, and posts no ActionId; this page's form posts back to the same address with one
        If Request.QueryString("isDelete") <> "" And Request.HttpMethod = "POST" And Request.Params("ActionId") = "" Then
            m_nActionId = eActionId.Delete
        End If

        ' A posted ActionId is honoured only while the action is still Load, so a tree delete
        ' detected above is not overridden. Example: a POST with ActionId=1 becomes Save; a GET
        ' with ActionId=1 falls back to Load; a GET with ActionId=3 stays SendEmail.
        If m_nActionId = eActionId.Load And Request.Params("ActionId") <> "" Then
            ' The posted string is converted implicitly to the enum, so a non-numeric value raises
            ' a conversion exception here.
            m_nActionId = Request.Params("ActionId")
            'Changes come by POST; only the tree's e-mail sending comes by GET
            If Request.HttpMethod <> "POST" And m_nActionId <> eActionId.SendEmail Then m_nActionId = eActionId.Load
        End If

        'Do the action before load tables
        Select Case m_nActionId
            Case eActionId.Save
                SaveUser()
            Case eActionId.Delete
                DeleteUser()
            Case eActionId.SendEmail
                Me.SendEmail()
            Case eActionId.SaveAdminEntities
                SaveAdminEntities()
            Case eActionId.SaveContacts
                SaveContacts()
            Case eActionId.SaveUIPreferences
                SaveUIPrefences()
            Case eActionId.Load
                'Empty
        End Select

        ' Runs after every action, successful or not, and settles m_MyUser for everything below.
        LoadUser()

        ' The user-account control receives the settled user. Its root path climbs four folders,
        ' matching the prefix used for the XML URLs.
        MyUserInfo.User = m_MyUser
        MyUserInfo.RelUrlPathToRoot = "../../../../"

        CreateContextualMenu()

    End Sub


    ''' <summary>
    ''' The user id comes from several sources, and later ones win: the query-string UserId first,
    ''' then the posted nUserId, then the id of a user an action already placed in m_MyUser.
    ''' Example: after a save, a non-zero id left on m_MyUser is what gets reloaded, whatever was
    ''' posted.
    ''' </summary>
    Private Sub LoadUser()

        Dim nUserId As Integer = 0
        ' Right after a successful delete, the query-string id names the removed user, so it is
        ' ignored.
        If Request.QueryString("UserId") <> String.Empty And Not (m_nActionId = eActionId.Delete And m_nErrorId = 0) Then
            nUserId = CInt(Request.QueryString("UserId"))
        End If
        If Request.Params("nUserId") <> String.Empty Then
            nUserId = CInt(Request.Params("nUserId"))
        End If
        If IsNothing(m_MyUser) = False Then
            If m_MyUser.id <> 0 Then
                nUserId = m_MyUser.id
            End If
        End If

        ' DeleteUser left a blank user carrying the deleted user's group and company. That object
        ' is kept rather than reloaded, so the page shows an empty new-user form in the same
        ' group.
        If m_nActionId = eActionId.Delete And m_nErrorId = 0 And IsNothing(m_MyUser) = False Then
            'Keep the blank user prepared after the deletion
            m_strIsDisable = " checked disabled"
            ' At the limit of 3 virtual users the virtual option is hidden rather than unticked.
            If SyvonixUsers.User.GetVirtualUserCount() = 3 Then
                m_strIsVirtualUser = "style=""display:none"""
            End If
        ElseIf nUserId = 0 And Request.QueryString("GroupId") <> "" Then
            'New User
            Dim nGroupId As Integer = CInt(Request.QueryString("GroupId"))
            ' The group named in the query string supplies both the group and its company for the
            ' new user.
            Dim oGroup As New Group(nGroupId)

            ' A user already set by an action keeps its posted fields, for example after a failed
            ' save of a new user. Otherwise a fresh user is named with the translated "new" text.
            If IsNothing(m_MyUser) Then
                m_MyUser = New User()
                m_MyUser.Name = m_MyTranslation("txtNew")
            End If
            m_MyUser.GroupId = oGroup.id
            m_MyUser.CompanyId = oGroup.CompanyId
            m_strIsDisable = " checked disabled"

            'If already have 3 virtual user so cannot add others
            If SyvonixUsers.User.GetVirtualUserCount() = 3 Then
                m_strIsVirtualUser = "style=""display:none"""
            End If
        Else
            ' This branch is the existing-user path. It is also reached with id 0 when no GroupId
            ' is given.
            m_MyUser = New User(nUserId)
            If m_MyUser.IsVirtual Then
                m_strIsVirtualUser = " checked"
            Else
                ' User 1 is never offered the virtual option. SaveUser likewise forces user 1 to
                ' right 1.
                If m_MyUser.id = 1 Or SyvonixUsers.User.GetVirtualUserCount() = 3 Then
                    m_strIsVirtualUser = "style=""display:none"""
                End If
            End If
            If m_MyUser.IsDisabled Then
                m_strIsDisable = " checked"
            End If
        End If
        ' Read after all three branches so that every path exposes the token and account name of
        ' whichever user was settled.
        m_strAuthenticityToken = m_MyUser.AuthenticityToken
        m_strSAMAccountName = m_MyUser.SAMAccountName

        ' Each loader below reads m_MyUser, so they must stay after the user is settled.
        LoadRightOfUser()

        LoadDefaultSubPopMode()

        LoadAdminEntity()

        LoadContactList()

        LoadProfileDefinitionViewMode()

        LoadUIPreferences()
    End Sub

    ''' <summary>
    ''' A right is listed when the viewer holds right 1, when it is the edited user's current right,
    ''' or when its Administration section is not visible. Example: a viewer with right 5 editing a
    ''' user on right 3, whose administration is visible, sees right 3 listed and the select
    ''' disabled. Browsers do not post a disabled select, so SaveUser then receives no cmbRight and
    ''' keeps the right.
    ''' </summary>
    Private Sub LoadRightOfUser()
        Dim oRightList As New RightCollection()
        Dim MyRight As Right = AppContext.GetRight
        Dim nIndex As Integer = 0

        For nIndex = 0 To oRightList.Count - 1
            Dim oRight As Right = oRightList(nIndex)
            If MyRight.id = 1 Or m_MyUser.RightId = oRight.id Or oRight.Administration("Administration").Visible = False Then
                ' The values carry their own double quotes so they can be dropped straight into
                ' the attribute text.
                Dim strAdmin As String = """0"""
                Dim strSurveyDir As String = """0"""
                ' showEntity is "0" only for right 1; showSurveyDir is "1" only when Surveys is
                ' visible at level each. Example result: ' showEntity="1" showSurveyDir="0"'.
                If oRight.id <> 1 Then
                    strAdmin = """1"""
                End If
                If oRight.Administration("Surveys").Visible And oRight.Administration("Surveys").Level = Right.eLevel.each Then
                    strSurveyDir = """1"""
                End If
                Dim strSubOpt As String = String.Format(" showEntity={0} showSurveyDir={1}", strAdmin, strSurveyDir)
                ' SaveUser applies the same test on the server, so disabling the select here is
                ' not the only guard.
                If MyRight.id <> 1 And m_MyUser.RightId = oRight.id And oRight.Administration("Administration").Visible = True Then
                    m_strRightDisable = " disabled=""disabled"" readonly=""readonly"""
                End If
                ' The right name is HTML-encoded, and the user's current right is passed as the
                ' selected one.
                m_strRightOption &= csFormatting.GetSelectOption(oRight.id, HttpUtility.HtmlEncode(oRight.Name), oRight.id = m_MyUser.RightId, strSubOpt)
            End If

        Next
    End Sub

    ''' <summary>
    ''' The option values are the enum numbers that SaveUser casts back with CType.
    ''' </summary>
    Private Sub LoadDefaultSubPopMode()
        m_strSubPopModeOption = ""
        m_strSubPopModeOption &= csFormatting.GetSelectOption(eLoadSubPopMode.GUI, m_MyTranslation("rdSubPopByGUI"), m_MyUser.LastSubPopulationMode = eLoadSubPopMode.GUI, "")
        m_strSubPopModeOption &= csFormatting.GetSelectOption(eLoadSubPopMode.Script, m_MyTranslation("rdSubPopByScript"), m_MyUser.LastSubPopulationMode = eLoadSubPopMode.Script, "")
    End Sub

    ''' <summary>
    ''' Same pattern as the sub-population select: two options, the selected one matching the user's
    ''' stored view mode.
    ''' </summary>
    Private Sub LoadProfileDefinitionViewMode()
        m_strProfileDefViewModeOptions = csFormatting.GetSelectOption(CInt(eProfileDefinitionViewMode.FullScreen), m_MyTranslation("optDefaultProfDefViewMode"), CInt(m_MyUser.ProfileDefinitionViewMode) = eProfileDefinitionViewMode.FullScreen, "")
        m_strProfileDefViewModeOptions &= csFormatting.GetSelectOption(CInt(eProfileDefinitionViewMode.MergingEachRowAndColumn), m_MyTranslation("optMergingRowColProfDefViewMode"), CInt(m_MyUser.ProfileDefinitionViewMode) = eProfileDefinitionViewMode.MergingEachRowAndColumn, "")
    End Sub

    ''' <summary>
    ''' Rows are keyed as a type prefix plus ItemId, and duplicate keys are kept once. The keys are
    ''' then turned into an XML list that is written to a temporary file, whose URL the page uses.
    ''' </summary>
    Private Sub LoadAdminEntity()
        m_strFolderName = "../../../.." & AppContext.GetPathAsUrl(WriteXmlsOfCompanies("manageUserLst\", "", True))

        Dim strSQL As String = "SELECT * FROM AV_USERS_ADMIN WHERE UserId=" & m_MyUser.Id & " ORDER BY ItemType"
        Dim MyReader As IDataReader = QueryFactory.GetQuery.GetReader(strSQL)
        Dim oExistingAdmin As New HashList
        While MyReader.Read()
            Dim Type As AdministrateEntity.eEntityType = MyReader("ItemType")
            Dim key As String = GetPrefixAdminEntity(Type) & MyReader("ItemId")
            If oExistingAdmin.ContainsKey(key) = False Then
                oExistingAdmin.Add(key, Type)
            End If
        End While
        MyReader.Close()

        ' An "every" row with id 0 (key a0) collapses the list to a single "Every body" node of
        ' type -1. Otherwise companies are written with type "0", groups with "1" and users with
        ' "2".
        Dim strInput As String = "<ROOT>"
        If oExistingAdmin.ContainsKey("a0") Then
            strInput &= GetXmlNodeListAsString("a0", "Every body", CStr(-1), "")
        Else
            Dim oCompanyList As New CompanyCollection
            Dim oGroupList As New GroupCollection
            Dim oUserList As New UserCollection
            Dim nIndex As Integer = 0
            For nIndex = 0 To oExistingAdmin.Count - 1
                Dim nType As AdministrateEntity.eEntityType = CInt(oExistingAdmin.V(nIndex))
                ' The type prefix is removed to recover the numeric id, for example "g12" becomes
                ' "12".
                Dim strId As String = GetAdminEntityIdWithoutPrefix(oExistingAdmin.GetKey(nIndex))
                Select Case nType
                    Case AdministrateEntity.eEntityType.Company
                        ' The lookup result is tested for Nothing, so entities that no longer
                        ' exist are skipped.
                        Dim oComp As IDbObject = oCompanyList.GetObjectById(CInt(strId))
                        'Same Company when it is deleted
                        If IsNothing(oComp) Then Continue For
                        strInput &= GetXmlNodeListAsString(oExistingAdmin.GetKey(nIndex), oComp.Name, "0", "")
                    Case AdministrateEntity.eEntityType.Group
                        Dim oGrp As Group = oGroupList.GetObjectById(strId)
                        If IsNothing(oGrp) Then Continue For
                        ' Only the topmost selected entity is written: a group is dropped when its
                        ' company is selected, and a user when its group or company is. Example:
                        ' with keys c4 and g9, and group 9 in company 4, only c4 goes into the
                        ' XML.
                        If oExistingAdmin.ContainsKey(GetPrefixAdminEntity(AdministrateEntity.eEntityType.Company) & oGrp.CompanyId) Then Continue For
                        strInput &= GetXmlNodeListAsString(oExistingAdmin.GetKey(nIndex), oGrp.Name, "1", "")
                    Case AdministrateEntity.eEntityType.User
                        Dim oUsr As User = oUserList.GetObjectById(strId)
                        If IsNothing(oUsr) Then Continue For
                        If oExistingAdmin.ContainsKey(GetPrefixAdminEntity(AdministrateEntity.eEntityType.Group) & oUsr.GroupId) Then Continue For
                        If oExistingAdmin.ContainsKey(GetPrefixAdminEntity(AdministrateEntity.eEntityType.Company) & oUsr.CompanyId) Then Continue For
                        strInput &= GetXmlNodeListAsString(oExistingAdmin.GetKey(nIndex), oUsr.Name, "2", "")
                End Select
            Next
        End If
        strInput &= "</ROOT>"
        ' The file is overwritten as UTF-8. The field then switches from the physical path to its
        ' URL, so callers after this point see a URL.
        m_strSelectionFileName = AppContext.GetTempFile(".xml")
        Dim myWriter As New System.IO.StreamWriter(m_strSelectionFileName, False, Encoding.UTF8)
        myWriter.Write(strInput)
        myWriter.Close()
        m_strSelectionFileName = "../../../.." & AppContext.GetPathAsUrl(m_strSelectionFileName)
    End Sub

    ''' <summary>
    ''' Types not listed return an empty prefix, which would leave the key as the bare id.
    ''' </summary>
    Private Function GetPrefixAdminEntity(ByVal Type As AdministrateEntity.eEntityType) As String
        Select Case Type
            Case AdministrateEntity.eEntityType.Every
                Return "a"
            Case AdministrateEntity.eEntityType.Company
                Return "c"
            Case AdministrateEntity.eEntityType.Group
                Return "g"
            Case AdministrateEntity.eEntityType.User
                Return "u"
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes every occurrence of the four letters, which equals removing the prefix only because
    ''' the ids contain no letters.
    ''' </summary>
    Private Function GetAdminEntityIdWithoutPrefix(ByVal Id As String) As String
        Return Id.Replace("a", String.Empty).Replace("c", String.Empty).Replace("g", String.Empty).Replace("u", String.Empty)
    End Function

    ''' <summary>
    ''' Mirrors LoadAdminEntity for contacts. Rows match either the user or the user's group, so
    ''' contacts set at group level appear too, and a contact present at both levels is kept once.
    ''' </summary>
    Private Sub LoadContactList()
        m_strContactFolderName = "../../../.." & AppContext.GetPathAsUrl(WriteXmlsOfCompanies("contactLst\", "c", True))

        ' Contact type codes run 4 for every, 3 for company, 2 for group and 1 for user;
        ' SaveContacts writes the same codes.
        Dim strSQL As String = "SELECT * FROM AV_Users_Contacts WHERE UserId=" & m_MyUser.Id & " OR GroupId=" & m_MyUser.GroupId & " ORDER BY ContactType desc"
        Dim MyReader As IDataReader = QueryFactory.GetQuery.GetReader(strSQL)
        Dim oExistingAdmin As New HashList
        While MyReader.Read()

            Dim Type As Integer = MyReader("ContactType")
            Dim key As String = GetPrefixContact(Type) & MyReader("ContactId")
            If oExistingAdmin.ContainsKey(key) = False Then
                oExistingAdmin.Add(key, Type)
            End If
        End While
        MyReader.Close()

        Dim strInput As String = "<ROOT>"
        ' SaveContacts stores "every" as type 4 with ContactId 0, which produces this key.
        If oExistingAdmin.ContainsKey("ca0") Then
            strInput &= GetXmlNodeListAsString("ca0", "Every body", CStr(-1), "")
        Else
            Dim oCompanyList As New CompanyCollection
            Dim oGroupList As New GroupCollection
            Dim oUserList As New UserCollection
            Dim nIndex As Integer = 0
            For nIndex = 0 To oExistingAdmin.Count - 1
                Dim nType As Integer = CInt(oExistingAdmin.V(nIndex))
                Dim strId As String = GetContactIdWithoutPrefix(oExistingAdmin.GetKey(nIndex))
                Select Case nType
                    Case 3
                        Dim oComp As IDbObject = oCompanyList.GetObjectById(CInt(strId))
                        'Same Company when it is deleted
                        If IsNothing(oComp) Then Continue For
                        strInput &= GetXmlNodeListAsString(oExistingAdmin.GetKey(nIndex), oComp.Name, "0", "")
                    Case 2
                        Dim oGrp As Group = oGroupList.GetObjectById(strId)
                        If IsNothing(oGrp) Then Continue For
                        ' Same pruning as for administration: a group under a selected company, or
                        ' a user under a selected group or company, is not written.
                        If oExistingAdmin.ContainsKey(GetPrefixContact(3) & oGrp.CompanyId) Then Continue For
                        strInput &= GetXmlNodeListAsString(oExistingAdmin.GetKey(nIndex), oGrp.Name, "1", "")
                    Case 1
                        Dim oUsr As User = oUserList.GetObjectById(strId)
                        If IsNothing(oUsr) Then Continue For
                        If oExistingAdmin.ContainsKey(GetPrefixContact(2) & oUsr.GroupId) Then Continue For
                        If oExistingAdmin.ContainsKey(GetPrefixContact(3) & oUsr.CompanyId) Then Continue For
                        strInput &= GetXmlNodeListAsString(oExistingAdmin.GetKey(nIndex), oUsr.Name, "2", "")
                End Select
            Next
        End If
        strInput &= "</ROOT>"
        m_strSelectionContactFileName = AppContext.GetTempFile(".xml")
        Dim myWriter As New System.IO.StreamWriter(m_strSelectionContactFileName, False, Encoding.UTF8)
        myWriter.Write(strInput)
        myWriter.Close()
        m_strSelectionContactFileName = "../../../.." & AppContext.GetPathAsUrl(m_strSelectionContactFileName)
    End Sub

    ''' <summary>
    ''' The two-letter prefixes all start with "c", keeping contact keys such as "cc4" apart from
    ''' administration keys such as "c4".
    ''' </summary>
    Private Function GetPrefixContact(ByVal Type As Integer) As String
        Select Case Type
            Case 4
                Return "ca" '"Every body"
            Case 3
                Return "cc" '"Company"
            Case 2
                Return "cg" '"Group"
            Case 1
                Return "cu" '"User"
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' Strips the two-letter prefix, for example "cg12" becomes "12". As above, this relies on ids
    ''' being digits only.
    ''' </summary>
    Private Function GetContactIdWithoutPrefix(ByVal Id As String) As String
        Return Id.Replace("ca", String.Empty).Replace("cc", String.Empty).Replace("cg", String.Empty).Replace("cu", String.Empty)
    End Function


    ''' <summary>
    ''' Two fixed choices come first: 0 for the last survey opened and -1 for no survey. They are
    ''' followed by one option for each survey in the user's collection, and the option matching
    ''' DefaultSurveyId is marked selected.
    ''' </summary>
    Private Sub LoadUIPreferences()
        Dim selected As String = ""
        selected = CType(IIf(m_MyUser.DefaultSurveyId = 0, " selected=""selected""", ""), String)
        m_strDefaultSurveyOptions = "<option value=""0""" & selected & ">" & m_MyTranslation("optLastSurveyOpen") & "</option>"
        selected = CType(IIf(m_MyUser.DefaultSurveyId = -1, " selected=""selected""", ""), String)
        m_strDefaultSurveyOptions &= "<option value=""-1""" & selected & ">" & m_MyTranslation("optDontOpenSurvey") & "</option>"

        Dim oList As ISurveyCollection = SurveyFactory.GetCollection(m_MyUser)
        For Each oSurvey As ISurvey In oList
            selected = CType(IIf(m_MyUser.DefaultSurveyId = oSurvey.id, " selected=""selected""", ""), String)
            ' Survey names are HTML-encoded; the numeric ids are not.
            m_strDefaultSurveyOptions &= "<option value=""" & oSurvey.id.ToString & """" & selected & ">" & HttpUtility.HtmlEncode(oSurvey.Name) & "</option>"
        Next

        ' Stored preferences are passed through as they are; an empty value becomes "{}".
        m_strUiPreferences = m_MyUser.UIPreferences
        If m_strUiPreferences = "" Then
            m_strUiPreferences = "{}"
        End If

    End Sub

    ''' <summary>
    ''' Only the preferences text and the default survey are changed before saving. Because the user
    ''' now has a non-zero id, LoadUser reloads this same user afterwards.
    ''' </summary>
    Private Sub SaveUIPrefences()
        m_MyUser = New User(CInt(Request.Params("nUserId")))
        With m_MyUser
            .UIPreferences = Request.Params("uiPreferences")
            ' The posted value must be numeric; 0 and -1 select the two fixed options built in
            ' LoadUIPreferences.
            .DefaultSurveyId = CInt(Request.Params("defaultSurvey"))
            If .Save() Then
                csLog.Trace(csLog.eType.Infos, "Update UI preferences of user (for vista 6) '" & .Name & _
                      "'", "Update UI preferences of user (for vista 6) '" & .Name & _
                      "'", "BrisaTec.UserProperties.aspx.vb.SaveUIPreferences()")

                ' Recorded with the same report event type as a full user save.
                TraceInReport(csReportEvent.eEventType.SaveUser, 0, .Id, 0, 0)
                m_nErrorId = 0
                m_strErrorDescription = String.Empty
            Else
                m_nErrorId = -1
                m_strErrorDescription = .LastException.Message
            End If
        End With
    End Sub

    ''' <summary>
    ''' The user is loaded by the posted nUserId, which is 0 for a new account, and then overwritten
    ''' with the posted form fields. The result is reported through the error fields that LoadUser
    ''' and the page read.
    ''' </summary>
    Private Sub SaveUser()

        m_MyUser = New User(CInt(Request.Params("nUserId")))
        With m_MyUser
            .Name = Request.Params("txtName")
            .Email = Request.Params("txtEmail")
            .Login = Request.Params("txtLogin")
            .SAMAccountName = Request.Params("txtSAMAccountName")
            .LanguageId = CInt(Request.Params("cmbLanguage"))
            ' User 1 always keeps right 1, whatever is posted.
            If .Id = 1 Then
                .RightId = 1
            ElseIf Not String.IsNullOrEmpty(Request.Params("cmbRight")) Then
                Dim nNewRightId As Integer = CInt(Request.Params("cmbRight"))
                Dim oNewRight As New Right(nNewRightId)
                ' Same rule as LoadRightOfUser. Example: a viewer with right 5 posting right 2,
                ' whose administration is visible, is ignored while the user is on another right.
                If AppContext.GetRight.id = 1 Or nNewRightId = .RightId Or oNewRight.Administration("Administration").Visible = False Then
                    .RightId = nNewRightId
                End If
            End If

            ' The posted strings are cast to the enums; a non-numeric value raises a conversion
            ' exception.
            .LastSubPopulationMode = CType(Request.Params("cmbDefaultSubPopMode"), eLoadSubPopMode)
            .ProfileDefinitionViewMode = CType(Request.Params("cmbProfileDefViewMode"), eProfileDefinitionViewMode)

            ' Only a new account takes its group and company from the posted nGroupId and receives
            ' a generated password.
            If .Id = 0 Then
                Dim oGroup As New Group(CInt(Request.Params("nGroupId")))
                .GroupId = oGroup.id
                .CompanyId = oGroup.CompanyId
                .Password = PasswordPolicy.Generate()
            End If
            ' A checkbox counts as ticked whenever its field is present at all.
            If Request.Params("chkIsVirtual") <> String.Empty Then
                .IsVirtual = True
            Else
                .IsVirtual = False
            End If
            If Request.Params("chkIsDisable") <> String.Empty Then
                .IsDisabled = True
            Else
                .IsDisabled = False
            End If
            ' The directory is cleared first so that only rights with Surveys at level each keep
            ' one. Right 1 never does.
            .SurveyDirectory = String.Empty
            If .RightId <> 1 Then
                Dim oRight As New Right(.RightId)
                If oRight.Administration("Surveys").Level = Right.eLevel.each Then
                    .SurveyDirectory = Request.Params("txtSurveyDir")
                End If
            End If

            ' Captured before Save so the log can tell an addition from an update.
            Dim bIsNew As Boolean = (.Id = 0)
            If .Save() = True Then
                If bIsNew = True Then
                    csLog.Trace(csLog.eType.Infos, "Add new user '" & .Name & "'", "Add new user '" & .Name & "'", "BrisaTec.UserProperties.aspx.vb.SaveUser()")
                Else
                    csLog.Trace(csLog.eType.Infos, "Update user '" & .Name & "'", "Update user '" & .Name & "'", "BrisaTec.UserProperties.aspx.vb.SaveUser()")
                End If
                TraceInReport(csReportEvent.eEventType.SaveUser, 0, .Id, 0, 0)

                ' A new token is generated only after a successful save and only when regentoken
                ' is "1"; LoadUser then reads the token from the reloaded user.
                If Request.Params("regentoken") = "1" Then
                    .GenerateNewAuthenticityToken()
                End If

                m_nErrorId = 0
                m_strErrorDescription = String.Empty
                ' The shared user information is reloaded only after a successful save.
                UserCollection.ReloadUsersInformations()
            Else
                m_nErrorId = -1
                m_strErrorDescription = .LastException.Message
            End If
        End With

    End Sub

    ''' <summary>
    ''' The administration set is cleared, then refilled either with everything or from three
    ''' semicolon lists of ids. Empty pieces are skipped, so "3;;7;" adds 3 and 7, and empty lists
    ''' leave nothing to save.
    ''' </summary>
    Private Sub SaveAdminEntities()
        m_MyUser = New User(CInt(Request.Params("nUserId")))
        Dim oAdmin As New AdministrateEntity(m_MyUser.Id)
        oAdmin.Clear()
        If Request.Params("administrateAll") = "1" Then
            oAdmin.AddAll()
        Else
            Dim nIndex As Integer = 0
            Dim strSplitTab() As String = Request.Params("administrateComp").Split(";"c)
            For nIndex = 0 To strSplitTab.Length - 1
                If strSplitTab(nIndex) <> String.Empty Then
                    ' Any non-empty piece goes through CInt, so a non-numeric entry raises an
                    ' exception. SaveContacts instead filters with IsNumber.
                    oAdmin.Add(CInt(strSplitTab(nIndex)), AdministrateEntity.eEntityType.Company)
                End If
            Next

            strSplitTab = Request.Params("administrateGroup").Split(";"c)
            For nIndex = 0 To strSplitTab.Length - 1
                If strSplitTab(nIndex) <> String.Empty Then
                    oAdmin.Add(CInt(strSplitTab(nIndex)), AdministrateEntity.eEntityType.Group)
                End If
            Next

            strSplitTab = Request.Params("administrateUser").Split(";"c)
            For nIndex = 0 To strSplitTab.Length - 1
                If strSplitTab(nIndex) <> String.Empty Then
                    oAdmin.Add(CInt(strSplitTab(nIndex)), AdministrateEntity.eEntityType.User)
                End If
            Next
        End If
        oAdmin.Save()
    End Sub

    ''' <summary>
    ''' All user-level contact rows are deleted and the posted ones inserted. GroupId is always
    ''' written as 0, so group-level contacts are left untouched. Example: contactComp "4;x;" yields
    ''' one insert of type 3 for id 4; "x" fails IsNumber and the empty piece is skipped.
    ''' </summary>
    Private Sub SaveContacts()
        m_MyUser = New User(CInt(Request.Params("nUserId")))
        Dim strInsertSQL As String = "INSERT INTO AV_Users_Contacts (GroupId,UserId,ContactType,ContactId) VALUES (0," & m_MyUser.Id & ",{0},{1})"
        Dim oQueryTransaction As New QueryTransaction()
        ' Queued first so the old rows are removed before the new ones are inserted.
        oQueryTransaction.Add("DELETE FROM AV_Users_Contacts WHERE UserId=" & m_MyUser.Id)
        If Request.Params("contactAll") = "1" Then
            ' Type 4 with id 0 is what LoadContactList reads back as key "ca0".
            oQueryTransaction.Add(String.Format(strInsertSQL, 4, 0))
        Else
            Dim nIndex As Integer = 0
            Dim strSplitTab() As String = Request.Params("contactComp").Split(";"c)
            For nIndex = 0 To strSplitTab.Length - 1
                If strSplitTab(nIndex) <> String.Empty And MathUsefull.IsNumber(strSplitTab(nIndex)) Then
                    oQueryTransaction.Add(String.Format(strInsertSQL, 3, CInt(strSplitTab(nIndex))))
                End If
            Next

            strSplitTab = Request.Params("contactGroup").Split(";"c)
            For nIndex = 0 To strSplitTab.Length - 1
                If strSplitTab(nIndex) <> String.Empty And MathUsefull.IsNumber(strSplitTab(nIndex)) Then
                    oQueryTransaction.Add(String.Format(strInsertSQL, 2, CInt(strSplitTab(nIndex))))
                End If
            Next

            strSplitTab = Request.Params("contactUser").Split(";"c)
            For nIndex = 0 To strSplitTab.Length - 1
                If strSplitTab(nIndex) <> String.Empty And MathUsefull.IsNumber(strSplitTab(nIndex)) Then
                    oQueryTransaction.Add(String.Format(strInsertSQL, 1, CInt(strSplitTab(nIndex))))
                End If
            Next
        End If
        ' Nothing reaches the database until this call; every queued statement is handed over
        ' together.
        QueryFactory.GetQuery.Execute(oQueryTransaction)
    End Sub

    ''' <summary>
    ''' The id comes from the query string, unlike the other actions, which read the posted nUserId.
    ''' On success, m_MyUser becomes a blank user in the same group and company, which LoadUser
    ''' keeps.
    ''' </summary>
    Private Sub DeleteUser()
        Dim MyUser As New User(CInt(Request.QueryString("UserId")))
        If MyUser.Delete Then
            csLog.Trace(csLog.eType.Infos, "Delete user '" & MyUser.Name & "'", "Delete user '" & MyUser.Name & "'", "BrisaTec.UserProperties.aspx.vb.SaveUser()")
            TraceInReport(csReportEvent.eEventType.DeleteUser, 0, MyUser.Id, 0, 0)
            m_MyUser = New User(0)
            m_MyUser.GroupId = MyUser.GroupId
            m_MyUser.CompanyId = MyUser.CompanyId
            m_strErrorDescription = String.Empty
            m_nErrorId = 0
        Else
            m_nErrorId = -1
            m_strErrorDescription = MyUser.LastException.Message
        End If

    End Sub

    ''' <summary>
    ''' Sends the new-account template to the user named by nUserId, without touching m_MyUser, so
    ''' LoadUser loads that user afterwards. On failure the sender's exception message is used when
    ''' there is one, otherwise "Unknown error".
    ''' </summary>
    Private Sub SendEmail()

        Dim MyUser As New User(CInt(Request.Params("nUserId")))
        Dim oMailTemplate As IMailTemplate = MailFactory.GetMailTemplate(eTemplateId.EmailNewUserAccount)
        Dim oMailSender As IMailSender = MailFactory.GetMailSender()
        If oMailSender.Send(oMailTemplate, MyUser) Then
            m_strErrorDescription = m_MyTranslation("MsgEmailSuccessSent")
            m_nErrorId = 0
        Else
            m_strErrorDescription = "Unknown error"
            If IsNothing(oMailSender.LastException) = False Then
                m_strErrorDescription = oMailSender.LastException.Message
            End If
            m_nErrorId = -1
        End If

    End Sub

    ''' <summary>
    ''' Builds the script for the tab context menu. It first sets the menu stylesheet and creates
    ''' the MyContextMenu bar, then adds open-all and close-all items and a separator. Four tab
    ''' toggles follow, all starting checked and all calling ManageTabWithMenu. The page emits the
    ''' finished string.
    ''' </summary>
    Private Sub CreateContextualMenu()
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        Dim mnuTab As csJSMenu
        mnuTab = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")
        mnuTab.MenuBarName = "MyContextMenu"

        'Add the item that open or close all tabs
        mnuTab.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabOpen", m_MyTranslation("mnuOpenAllTabs")))
        mnuTab.Item("mnuTabOpen").Action = "OpenAllTab"
        mnuTab.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabClose", m_MyTranslation("mnuCloseAllTabs")))
        mnuTab.Item("mnuTabClose").Action = "CloseAllTab"
        mnuTab.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))


        ' The toggles are numbered mnuTab0 to mnuTab3, in the same order as they are added.
        mnuTab.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab0", m_MyTranslation("tabGeneral")))
        mnuTab.Item("mnuTab0").Checked = True
        mnuTab.Item("mnuTab0").Action = "ManageTabWithMenu"
        mnuTab.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab1", m_MyTranslation("tabSurveysOfUser")))
        mnuTab.Item("mnuTab1").Checked = True
        mnuTab.Item("mnuTab1").Action = "ManageTabWithMenu"

        mnuTab.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab2", "Manageable users (Visible users in V6 activities)"))
        mnuTab.Item("mnuTab2").Checked = True
        mnuTab.Item("mnuTab2").Action = "ManageTabWithMenu"
        mnuTab.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab3", "Contacts of the user for the BrisaTec Version 6 sharing"))
        mnuTab.Item("mnuTab3").Checked = True
        mnuTab.Item("mnuTab3").Action = "ManageTabWithMenu"

        m_strContextualMenu &= mnuTab.GetJSMenu(False)
    End Sub

End Class
