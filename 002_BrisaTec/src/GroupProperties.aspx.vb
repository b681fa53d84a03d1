#Region "Imports"

Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixUsers
Imports SyvonixCommon.AppContext

#End Region

''' -----------------------------------------------------------------------------
''' <summary>
''' Group Management - This page allow to manage a new group
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Partial Public Class GroupProperties
    Inherits System.Web.UI.Page

    #Region "Declaration"
    ''' <summary>
    ''' Chosen in Page_Load and used to pick exactly one of LoadGroup, SaveGroup or DeleteGroup. A
    ''' delete request wins over a posted ActionId, and Load is the default when nothing is posted.
    ''' </summary>
    Protected m_nActionId As eActionId = eActionId.Load
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

    ' Group management
    Protected m_MyGroup As SyvonixUsers.Group = Nothing
    Private m_MyRight As SyvonixUsers.Right = Nothing
    Protected m_strRightOption As String = String.Empty
    Protected m_strDateOfExpiration As String = String.Empty
    Protected m_strTabStyleOption As String = String.Empty
    Protected m_strPlugInOption As String = String.Empty
    Protected m_strEmailsOfLicenceOption As String = String.Empty
    ''' <summary>
    ''' Set to " checked" only when the loaded group has a non-zero LicenceExpiration. The leading
    ''' space suggests it is written straight into the markup of the expiration checkbox.
    ''' </summary>
    Protected m_isLienceExpiration As String = String.Empty
    Protected m_isHiddenAnalysisMode As String = String.Empty
    ''' <summary>
    ''' Both disable flags stay empty except after a delete, when they become " disabled" and
    ''' "return false;" so the form fields and script handlers stop working on the deleted group.
    ''' </summary>
    Protected m_strIsDisabled As String = String.Empty
    Protected m_strJSIsDisabled As String = String.Empty
    ''' <summary>
    ''' Holds "true" or "false" in lower case, the form script expects, taken from the
    ''' SurveysOfGroup administration right.
    ''' </summary>
    Protected m_strIsSurveysOfGroup As String = String.Empty

    Protected m_strContextualMenu As String = String.Empty

    Protected m_strXmlSurveys As String = String.Empty
    Protected m_strSendAlertToXmlFileName As String = String.Empty

    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_MyTranslation As Translation = AppContext.GetTranslation()

	''' <summary>
	''' -9999 is kept for any group whose Id is 0, i.e. a new group or the blank form shown after a
	''' delete. Otherwise it holds the group's stored DisableConcurrentUsers value.
	''' </summary>
	Protected m_DisableConcurrentUsers As Integer = -9999
    #Region "Values"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Action Id
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
	Public Enum eActionId As Integer
		Load = 0
		SaveGroup = 1
        DeleteGroup = 2
    End Enum
    #End Region

    Private AppSettings As AppSettings = AppSettings.GetInstance()

    #End Region
    #Region "Constructor & destructor"


    #Region " Web Form Designer Generated Code "

    'Cet appel est requis par le Concepteur Web Form ASP.NET.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : Une déclaration requise par le Concepteur Web Form ASP.NET.
        'Ne la modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

    #End Region

    #End Region
    #Region "Main program"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Return the choosed action to do
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'The tree deletes by POST, so with the anti-forgery token
        If Request.QueryString("isDelete") <> "" And Request.HttpMethod = "POST" Then
            m_nActionId = eActionId.DeleteGroup
        End If

        ' ActionId is only read on a POST that is not already a delete. For example, a post with
        ' ActionId=1 runs SaveGroup. The value is converted straight to the enum, so a non-numeric
        ' value raises an error here.
        If m_nActionId = eActionId.Load And Request.HttpMethod = "POST" And Request.Params("ActionId") <> String.Empty Then m_nActionId = CType(Request.Params("ActionId"), eActionId)

        Select Case m_nActionId
            Case eActionId.Load
                LoadGroup()
            Case eActionId.SaveGroup
                SaveGroup()
            Case eActionId.DeleteGroup
                DeleteGroup()
        End Select
        ' The right must be fetched before CreateContextualMenu and the SurveysOfGroup check
        ' below, both of which read m_MyRight.
        m_MyRight = GetRight()

        ' Builds a per-group URL such as ".../usrLst/Group_12.xml" under the temp directory, with
        ' the "../../../.." prefix added in front. For a new group the name ends in Group_0.
        m_strSendAlertToXmlFileName = "../../../.." & _
                AppContext.GetPathAsUrl(AppContext.GetTempDirectory() & "usrLst\Group_" & m_MyGroup.Id & ".xml")

        m_strIsSurveysOfGroup = m_MyRight.Administration("SurveysOfGroup").Visible.ToString.ToLower()


		' Only a saved group carries a real DisableConcurrentUsers value; Id 0 keeps the -9999
		' default.
		If (m_MyGroup.Id <> 0) Then
			m_DisableConcurrentUsers = m_MyGroup.DisableConcurrentUsers
		End If

		' After a delete, the page shows the blank group that DeleteGroup put in place, so editing
		' is switched off and the surveys tab is hidden whatever the right says.
		If (m_nActionId = eActionId.DeleteGroup) Then
			m_strIsDisabled = " disabled"
			m_strJSIsDisabled = "return false;"
			m_strIsSurveysOfGroup = "false"
		End If

        ' These builders run after the action, so their selected options reflect the group as
        ' saved, loaded or replaced.
        Call CreateContextualMenu()
        Call CreateEmailList()
        Call CreateTabStyleList()
        Call CreatePlugInList()

    End Sub
    #End Region
    #Region "Group management"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Load group
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub LoadGroup()
        ' Load Group
        Dim nId As Integer = 0
        ' A posted nGroupId overrides the query-string GroupId. For example, GroupId=5 with
        ' nGroupId=7 loads group 7. Either value must be numeric or the conversion fails.
        If Request.QueryString("GroupId") <> "" Then nId = CType(Request.QueryString("GroupId"), Integer)
        If Request.Params("nGroupId") <> "" Then nId = CType(Request.Params("nGroupId"), Integer)
        ' With no group Id but a CompanyId, an unsaved group is prepared for that company.
        ' LoadPropertiesOfGroup is not called in this branch, so m_strDateOfExpiration stays
        ' empty.
        If nId = 0 And Request.QueryString("CompanyId") <> "" Then
            Dim nCompanyId As Integer = CType(Request.QueryString("CompanyId"), Integer)
            m_MyGroup = New SyvonixUsers.Group
            m_MyGroup.Name = m_MyTranslation("txtNew")
            m_MyGroup.CompanyId = nCompanyId
        Else
            m_MyGroup = New SyvonixUsers.Group(nId)
            Call LoadPropertiesOfGroup()
        End If
    End Sub

    ''' <summary>
    ''' LicenceExpiration is stored as an OLE Automation date number, with 0 meaning no expiration.
    ''' When it is 0, today's date is shown as the default so the date field is never blank.
    ''' </summary>
    Private Sub LoadPropertiesOfGroup()
        ' Load Group
        If m_MyGroup.LicenceExpiration <> 0 Then
            m_isLienceExpiration = " checked"
            m_strDateOfExpiration = TransformDateToString(m_MyGroup.LicenceExpiration, "dd/MM/yyyy")
        Else
            m_strDateOfExpiration = TransformDateToString(System.DateTime.Now, "dd/MM/yyyy")
        End If
    End Sub

	''' <summary>
	''' Rebuilds the group from the posted form fields and saves it, then sets the error fields that
	''' the page reports back.
	''' </summary>
	Private Sub SaveGroup()
        ' Get Group
        m_MyGroup = New SyvonixUsers.Group(CType(Request.Params("nGroupId"), Integer))

        ' Set group property
        With m_MyGroup
            .Name = Request.Params("txtName")
            .DefaultTabStyle = CType(Request.Params("cmbTabStyle"), Integer)
			.DisableConcurrentUsers = CType(Request.Params("cmbDisableConcurrentUsers"), Integer)
			' An expiration is kept only when a date was posted and the group Id is not 1. Group
			' 1, or an empty date, always ends up with LicenceExpiration 0.
			If (Request.Params("DateOfExpiration") <> "" And .Id <> 1) Then
				' Add verification if during of javascript control the date was good
				.LicenceExpiration = mdUsefull.ToDate(Request.Params("DateOfExpiration")).ToOADate()
				' With no alert template chosen, LicenceEmail is reset to 0 and LicenceSendAlertTo
				' keeps its previous value.
				If Request.Params("cmbAlertEmail") <> "" Then
					.LicenceEmail = CType(Request.Params("cmbAlertEmail"), Integer)
					.LicenceSendAlertTo = CType(Request.Params("SendAlertTo"), String)
				Else
					.LicenceEmail = 0
				End If
			Else
				.LicenceExpiration = 0
			End If
			' The company is taken from the form only for a new group, so an existing group's
			' company cannot be changed here.
			If .Id = 0 Then
				.CompanyId = CType(Request.Params("nCompanyId"), Integer)
			End If
			.DefaultPlugIn = CType(Request.Params("cmbDefaultPlugIn"), Integer)
			.DefaultSurvey = CType(Request.Params("cmbDefaultSurvey"), Integer)
		End With

		Dim nNewGroup As Integer = 0
		' Captured before Save so the log line can tell an addition from an update.
		If m_MyGroup.Id = 0 Then nNewGroup = -1

		' Save group
		If m_MyGroup.Save() Then
			If nNewGroup Then
				Call csLog.Trace(csLog.eType.Infos, "Add new group '" & m_MyGroup.Name & "'", "Add new group '" & m_MyGroup.Name & "'", "BrisaTec.GroupProperties.SaveGroup()")
			Else
				Call csLog.Trace(csLog.eType.Infos, "Update group '" & m_MyGroup.Name & "'", "Update group '" & m_MyGroup.Name & "'", "BrisaTec.GroupProperties.SaveGroup()")
			End If
            m_nErrorId = 0
            m_strErrorDescription = ""
            ' The Id passed here is read after Save has run.
            Call TraceInReport(csReportEvent.eEventType.SaveGroup, 0, m_MyGroup.Id, 0, 0)
        Else
            m_nErrorId = -1
            m_strErrorDescription = m_MyGroup.LastException.Message
            Dim myError As New csError(m_MyGroup.LastException, "", "", "", csError.eCustomError.e_No_Error)
            myError.TreatError(csLog.eType.Errors)
        End If
        ' Refreshes the expiration strings from the values just set, whether or not the save
        ' succeeded, so the redisplayed form shows what was posted.
        LoadPropertiesOfGroup()
    End Sub

    Private Sub DeleteGroup()
        ' Unlike LoadGroup, the Id comes only from the query string, and CInt fails if it is
        ' missing or non-numeric.
        Dim group As New SyvonixUsers.Group(CInt(Request.QueryString("GroupId")))
        If group.Delete() Then
            ' On success the page switches to an empty group of the same company, so the form can
            ' be reused to create a new group there.
            m_MyGroup = New SyvonixUsers.Group(0)
            m_MyGroup.CompanyId = group.CompanyId
            m_strErrorDescription = ""
            m_nErrorId = 0
            ' The report and the log use the deleted object, which still holds the old Id and
            ' Name.
            Call TraceInReport(csReportEvent.eEventType.DeleteGroup, 0, group.Id, 0, 0)
            Call csLog.Trace(csLog.eType.Infos, "Delete group '" & group.Name & "'", "Delete group '" & group.Name & "'", "BrisaTec.GroupProperties.DeleteGroup()")
        Else
            m_nErrorId = -1
            ' On failure the group that could not be deleted stays displayed, with its error
            ' message.
            m_MyGroup = group
            m_strErrorDescription = m_MyGroup.LastException.Message
        End If
    End Sub
    #End Region

    #Region "Contextual menu"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Build contextual menu
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub CreateContextualMenu()
        Dim itemMenu As csJSMenu
        ' This first menu object is replaced below before GetJSMenu is called, so only the tab
        ' menu is written to the script.
        itemMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuSurvey", "mnuSurvey")
        itemMenu.MenuBarName = "MyContextMenu"
        ' The script first sets the Menu prototype style and creates the MyContextMenu bar, which
        ' both menu items name as their MenuBarName.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        itemMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")
        itemMenu.MenuBarName = "MyContextMenu"
        itemMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabOpen", m_MyTranslation("mnuOpenAllTabs")))
        itemMenu("mnuTabOpen").Action = "OpenAllTab"
        itemMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabClose", m_MyTranslation("mnuCloseAllTabs")))
        itemMenu("mnuTabClose").Action = "CloseAllTab"
        itemMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        ' The General tab entry is always present and checked. The surveys tab entry is added only
        ' when the SurveysOfGroup right is visible, matching m_strIsSurveysOfGroup.
        itemMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab0", m_MyTranslation("tabGeneral")))
        itemMenu("mnuTab0").Checked = True
        itemMenu("mnuTab0").Action = "ManageTabWithMenu"
        If m_MyRight.Administration("SurveysOfGroup").Visible Then
            itemMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab1", m_MyTranslation("tabSurveysOfGroup")))
            itemMenu("mnuTab1").Checked = True
            itemMenu("mnuTab1").Action = "ManageTabWithMenu"
        End If

        m_strContextualMenu &= itemMenu.GetJSMenu(False)
    End Sub

    #End Region

    #Region "Alert email list"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Alert email list - List of mail model
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub CreateEmailList()
        Dim My_mailtemplateColl As SyvonixExchange.IMailTemplateCollection = SyvonixExchange.MailFactory.GetMailTemplateCollection()
        For Each mailtemplate As SyvonixExchange.IMailTemplate In My_mailtemplateColl
            ' Builds one option per mail template and marks as selected the one whose Id equals
            ' the group's LicenceEmail. When LicenceEmail is 0, a template is selected only if its
            ' Id is also 0.
            m_strEmailsOfLicenceOption &= csFormatting.GetSelectOption(mailtemplate.Id, mailtemplate.Name, (m_MyGroup.LicenceEmail = mailtemplate.Id), "")
        Next
    End Sub

	#End Region

    Private Sub CreateTabStyleList()
        m_strTabStyleOption = String.Empty
        ' The style collection is fetched for this group, and the option whose Id equals
        ' DefaultTabStyle is marked selected.
        Dim oCollection As SyvonixStyleSheet.ITabStyleCollection = SyvonixStyleSheet.TabStyleFactory.GetCollection(m_MyGroup)
        For Each oTabStyle As SyvonixStyleSheet.ITabStyle In oCollection
            m_strTabStyleOption &= csFormatting.GetSelectOption(oTabStyle.Id, oTabStyle.Name, m_MyGroup.DefaultTabStyle = oTabStyle.Id, "")
        Next
    End Sub

    Private Sub CreatePlugInList()
        Dim oPlugIn As csPlugIn
        ' The "no plug-in" option with value 0 always comes first and is never marked selected.
        m_strPlugInOption = csFormatting.GetSelectOption(0, m_MyTranslation("optNoPlugIn"), False, "")
        Dim oPlugInCollection As New csPlugInCollection(csPlugInCollection.eInitType.ByGroup, m_MyGroup.Id)
        Dim i As Integer = 0
        For i = 0 To oPlugInCollection.Count - 1
            Dim bAddIt As Boolean = False
            oPlugIn = oPlugInCollection(i)
            ' When bAddIt is True the plug-in is left out of the list. That is the case for
            ' deleted, disabled or popup plug-ins, so only active non-popup plug-ins can become
            ' the group's default.
            If oPlugIn.isDeleted Then bAddIt = True
            If oPlugIn.isDisabled Then bAddIt = True
            If oPlugIn.ViewMode = csPlugIn.eViewMode.Popup Then bAddIt = True
            If Not bAddIt Then
                m_strPlugInOption &= csFormatting.GetSelectOption(oPlugIn.Id, oPlugIn.Name, m_MyGroup.DefaultPlugIn = oPlugIn.Id, "")
            End If
            oPlugIn = Nothing
        Next
    End Sub


End Class
