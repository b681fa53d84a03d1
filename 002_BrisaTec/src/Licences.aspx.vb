' Page that shows the server licence, replaces it from an uploaded file and chooses when
' licence-expiry alert emails are sent. Page_Load first builds the contextual menu script. It then
' runs any handler named by nAction, and only after that formats the licence figures into the
' m_str fields, so a rejected upload still shows the current licence. A saved upgrade ends the
' response early with a reconnect script and asks for the application domain to unload. Alert days
' are kept in one application setting as a semicolon-separated list, which SaveAlertEmail writes
' and LoadAlertEmail reads back into m_MyAlertDays.
Imports System.IO
Imports System.Web.HttpFileCollection

Public Class LicencesManagement
    Inherits System.Web.UI.Page

    Public Enum eAction
        eNone = 0
        eUpgradeLicence = 1
        eAlertEmail = 2
    End Enum

    Protected m_strLicenceExtension As String = ".avlic"
    Protected m_strZipExtension As String = ".zip"
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strContextualMenu As String = String.Empty

    Protected m_strKeyFileName As String = String.Empty
    Protected m_strCompanyName As String = String.Empty
    ''' <summary>
    ''' Keys are day counts from the alert setting, each mapped to the text " checked " so the
    ''' markup can tick the matching checkbox.
    ''' </summary>
    Protected m_MyAlertDays As New Hashtable
    Protected m_strCreationDate As String = String.Empty
    Protected m_strExpirationDate As String = String.Empty
    Protected m_strTimeDuration As String = String.Empty
    Protected m_strTimeBeforeExpiration As String = String.Empty
    Protected m_strAvailableUserCount As String = String.Empty
    Protected m_strCurrentUserCount As String = String.Empty
    Protected m_strSimultaneousUserCount As String = String.Empty

    Protected m_strAvailableSurveyCount As String = String.Empty
    Protected m_strCurrentSurveyCount As String = String.Empty
    Protected m_strAvailableServerCount As String = String.Empty
    Protected m_strCurrentServerCount As String = String.Empty
    Protected m_strIsDundas As String = String.Empty

    Protected m_nActionId As eAction = eAction.eNone
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()

    ''' <summary>
    ''' Fetched when the page object is created; ImportLicenceInformation queries and saves this
    ''' same instance after calling UpdateLicense.
    ''' </summary>
    Private m_MyLicence As SyvonixCommon.ILicense = SyvonixCommon.LicenseFactory.GetLicense

#Region " Code généré par le Concepteur Web Form "

    '''<summary>
    ''' Méthode requise pour le support du Concepteur - ne modifiez pas
    ''' le contenu de cette méthode avec l'éditeur de code.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : requis par le Concepteur Web Form
        'Ne la modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()

        Dim dtNow As Date
        ' Any request method with a non-empty nAction runs a handler; values other than 1 and 2 do
        ' nothing.
        If Request.Params.Item("nAction") <> "" Then
            Select Case CType(Request.Params.Item("nAction"), eAction)
                Case eAction.eUpgradeLicence
                    ImportLicenceInformation()
                Case eAction.eAlertEmail
                    SaveAlertEmail()
            End Select
        End If

        ' GenerateLicenceKey returns a file path, which is turned into a URL four folders up for
        ' the page to reference.
        m_strKeyFileName = ".." & "/../../.." & SyvonixCommon.AppContext.GetPathAsUrl(m_MyLicence.GenerateLicenceKey)

        m_strCompanyName = String.Format(m_MyTranslation.Item("lblLicenseGrantedAt"), m_MyLicence.CompanyName)
        m_strTimeDuration = CStr(m_MyLicence.Duration) & " " & m_MyTranslation.Item("lblDays")
        m_strTimeBeforeExpiration = CStr(m_MyLicence.RemainDays) & " " & m_MyTranslation.Item("lblDays")

        m_strAvailableUserCount = CStr(m_MyLicence.MaxUsers) & " " & m_MyTranslation.Item("lblUsers")
        m_strCurrentUserCount = CStr(mdUsefull.GetUserCount()) & " " & m_MyTranslation.Item("lblUsers")
        ' A value of -1 means no limit on simultaneous users, so the translated unlimited text is
        ' shown in place of a count.
        If m_MyLicence.MaxSimultaneousUsers = -1 Then
            m_strSimultaneousUserCount = m_MyTranslation.Item("lblUnlimitedSimultaneousUser")
        Else
            m_strSimultaneousUserCount = CStr(m_MyLicence.MaxSimultaneousUsers) & " " & m_MyTranslation.Item("lblUsers")
        End If

        m_strAvailableSurveyCount = CStr(m_MyLicence.MaxSurveys) & " " & m_MyTranslation.Item("lblSurveys")
        m_strCurrentSurveyCount = CStr(SyvonixSurvey.SurveyFactory.GetSurveyCount) & " " & m_MyTranslation.Item("lblSurveys")
        ' The translated label is a format string whose placeholder takes the live-server count;
        ' for example, 5 servers with 2 live gives "5 " followed by the label filled with 2.
        m_strAvailableServerCount = CStr(m_MyLicence.MaxServers) & " " & String.Format(m_MyTranslation.Item("lblServersWithXLiveServers"), m_MyLicence.MaxLiveServers)
        m_strCurrentServerCount = CStr(SyvonixExchange.ServerFactory.GetServerCount) & " " & String.Format(m_MyTranslation.Item("lblServersWithXLiveServers"), SyvonixExchange.ServerFactory.GetLiveServerCount)

        m_strCreationDate = m_MyLicence.DateCreation.ToShortDateString
        m_strExpirationDate = m_MyLicence.DateExpiration.ToShortDateString()

        ' The licence item is converted to text and then to a boolean, which picks the translated
        ' Yes or No.
        m_strIsDundas = IIf(mdUsefull.GetBoolean(CStr(m_MyLicence.Item(SyvonixCommon.eLicenceInfo.eCanBuildWithDundas))), m_MyTranslation.Item("cmdYes"), m_MyTranslation.Item("cmdNo"))

        ' Run last so that alert days saved earlier in this request are already read back for the
        ' checkboxes.
        LoadAlertEmail()
    End Sub

    Private Sub ImportLicenceInformation()

        Dim l_Error As csError = Nothing
        ' Set first so the page knows which action ran, even when an early exit reports an error.
        m_nActionId = eAction.eUpgradeLicence

        Dim fileCollection As System.Web.HttpFileCollection = Request.Files

        ' When no file was uploaded, this is reported as a save failure with m_nErrorId set to -1.
        If fileCollection.Count = 0 Then
            l_Error = New csError(csError.eCustomError.eSystem_CANNOT_SAVE_UPLOADED_FILE, "", "")
            m_nErrorId = -1
            m_strErrorDescription = l_Error.MessageForJS
            Exit Sub
        End If

        'Upload le fichier en temporaire
        Dim strFilePath As String = SyvonixCommon.AppContext.GetTempDirectory()
        Dim i As New System.IO.FileInfo(fileCollection(0).FileName)
        strFilePath &= i.Name


        Try
            fileCollection(0).SaveAs(strFilePath)
        Catch ex As Exception
            l_Error = New csError(csError.eCustomError.eSystem_CANNOT_SAVE_UPLOADED_FILE, "", "")
            m_nErrorId = -1
            m_strErrorDescription = l_Error.MessageForJS
            Exit Sub
        End Try
        'Uncompress et update la licence du serveur
        Try
            ' Any exception raised while applying the saved file becomes the error text shown on
            ' the page.
            SyvonixCommon.LicenseFactory.UpdateLicense(strFilePath)
        Catch ex As Exception
            m_nErrorId = -1
            m_strErrorDescription = ex.Message
            Exit Sub
        End Try

        ' A licence that is not in the valid state is reported with its last exception message and
        ' is not saved.
        If m_MyLicence.GetState <> SyvonixCommon.eLicenceState.eValide Then
            m_nErrorId = -1
            m_strErrorDescription = m_MyLicence.LastException.Message
        Else
            If m_MyLicence.Save() Then
                l_Error = Nothing

                mdUsefull.TraceInReport(csReportEvent.eEventType.ChangeLicence, 0, 0, 0, 0)

                ' After a successful save, the response is replaced by a script that calls
                ' reconnection on the parent window's p_wndMain, then flushed and closed before
                ' the unload request.
                Response.Clear()
                Response.Write("<script language=""javascript"">window.parent.p_wndMain.reconnection()</script>")
                Response.Flush()
                Response.Close()

                csLog.Trace(csLog.eType.Infos, "Unload the application", "Unload the application", "LicencesManagement.ImportLicenceInformation()")

                System.Web.HttpRuntime.UnloadAppDomain()
            End If
        End If
    End Sub
    Private Sub LoadAlertEmail()
        Dim i As Integer
        Dim Days() As String

        Days = Split(SyvonixCommon.AppSettings.GetInstance().Item(SyvonixCommon.AppSettings.eKey.LicenceAlertDelay), ";")


        ' Hashtable.Add throws on a repeated key, so the catch stops loading at the first
        ' duplicate and keeps the days already added.
        Try
            For i = 0 To UBound(Days)
                m_MyAlertDays.Add(Days(i), " checked ")
            Next
        Catch e As Exception

        End Try

    End Sub
    Private Sub SaveAlertEmail()
        Dim i As Integer
        Dim strAlertDays As String = ""
        Dim l_AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
        Dim aCheckbox() As String
        m_nActionId = eAction.eAlertEmail
        ' Each checkbox name carries its day count, and the order of this list sets the order of
        ' the saved value.
        aCheckbox = Split("chkDays60;chkDays45;chkDays30;chkDays15;chkDays8;chkDays3;chkDays1;chkDays0", ";")

        'On boucle sur chaque jour possible
        For i = 0 To UBound(aCheckbox)
            ' A checkbox counts as ticked when its field is posted with a value; unticked boxes
            ' post nothing.
            If Request.Params.Item(aCheckbox(i)) <> "" Then
                strAlertDays &= aCheckbox(i).Replace("chkDays", "") & ";"
            End If
        Next
        If strAlertDays <> "" Then
            ' Drops the trailing separator, so "30;8;0;" becomes "30;8;0"; with nothing ticked, an
            ' empty string is saved.
            strAlertDays = Mid(strAlertDays, 1, strAlertDays.Length - 1)
        End If

        ' Stored under the same key that LoadAlertEmail reads later in the same Page_Load.
        l_AppSettings.Item(SyvonixCommon.AppSettings.eKey.LicenceAlertDelay) = strAlertDays
        l_AppSettings.Save()

    End Sub

    Private Sub GetContextualMenu()
        Dim nsJsMenuRoot As csJSMenu
        Dim nsJsMenuItem As csJSMenu

        nsJsMenuRoot = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")
        nsJsMenuRoot.MenuBarName = "MyContextMenu"

        'tabs
        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabOpen", m_MyTranslation.Item("mnuOpenAllTabs"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuTabOpen").Action = "OpenAllTab"

        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabClose", m_MyTranslation.Item("mnuCloseAllTabs"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuTabClose").Action = "CloseAllTab"

        nsJsMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        ' The checkbox items mnuTab0 to mnuTab2 match the three tabs and all share the
        ' ManageTabWithMenu action; only the licence information tab starts checked.
        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab0", m_MyTranslation.Item("tabInformationOfLicence"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuTab0").Checked = True
        nsJsMenuRoot.Item("mnuTab0").Action = "ManageTabWithMenu"



        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab1", m_MyTranslation.Item("tabLicenceUpgrade"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuTab1").Checked = False
        nsJsMenuRoot.Item("mnuTab1").Action = "ManageTabWithMenu"


        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab2", m_MyTranslation.Item("tabAlertLicence"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuTab2").Checked = False
        nsJsMenuRoot.Item("mnuTab2").Action = "ManageTabWithMenu"


        ' Appended to the prefix set in Page_Load to finish the menu script.
        m_strContextualMenu &= nsJsMenuRoot.GetJSMenu(False)

    End Sub

End Class
