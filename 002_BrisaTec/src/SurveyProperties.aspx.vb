' A web page that edits one survey's display, language, server and storage settings. Page_Load
' first builds the contextual menu script, then fetches the survey named by SurveyId. On a POST
' with Action=1 it calls SaveSurvey before building anything else, so every string produced
' afterwards reflects m_MySurvey as it stands after the save attempt. Each property is turned into
' a ready-to-render string: option tags for select lists, " checked" for checkboxes, style values
' that show or hide sections, a state label, and a temporary XML file listing the languages.
' CreateServerList and CreateCCAServerList fill the two server lists and decide whether their
' selectors are shown.
Imports SyvonixCommon
Imports SyvonixAnalysis
Imports SyvonixExchange
Imports SyvonixSurvey
Imports SyvonixDAL
Imports SyvonixUsers


Public Class SurveyProperties
    Inherits System.Web.UI.Page
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()
    Protected m_MyTranslation As Translation = AppContext.GetTranslation()
    Protected m_strContextualMenu As String = ""
    ''' <summary>
    ''' m_nActionId becomes eSave whenever SaveSurvey runs, whether or not the save succeeds.
    ''' </summary>
    Enum eAction
        eNone
        eSave
    End Enum
    Protected m_nActionId As eAction = eAction.eNone
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_MySurvey As ISurvey = Nothing
    Protected m_SurveyState As ISurveyState = Nothing

    Protected m_strCaptionInTree As String = String.Empty
    Protected m_strCaptionInProfile As String = String.Empty
    Protected m_strShowCompletedOnly As String = String.Empty
    Protected m_strUseInvertData As String = String.Empty
    Protected m_strIsShowDK As String = String.Empty
    Protected m_strSelectDKByDefault As String = String.Empty
    Protected m_strIsShowNA As String = String.Empty
    Protected m_strSelectNAByDefault As String = String.Empty
    Protected m_strXmlLgs As String = String.Empty
    ''' <summary>
    ''' The style strings start hidden ("display:none") and are changed to "display:block" or
    ''' cleared only when their section has something to show.
    ''' </summary>
    Protected m_strIsCategories As String = "display:none"

    Protected m_nDefaultLanguageId As Integer = 0

    Protected m_strServersList As String = String.Empty
    ''' <summary>
    ''' Cleared only when CreateServerList lists more than one server.
    ''' </summary>
    Protected m_strIsServersSelection As String = "display:none"
    ''' <summary>
    ''' Cleared only when CreateCCAServerList finds at least one CCA server.
    ''' </summary>
    Protected m_strIsCCAServer As String = "display:none"
    Protected m_strCCAServersList As String = String.Empty
    Protected m_nCCASurveyId As Integer = 0

    Protected m_strDataStorage As String = String.Empty


    Protected m_strGeneralSurveyState As String = String.Empty
    ''' <summary>
    ''' The surveyHaveCategory setting from this object is checked twice: in Page_Load for the
    ''' categories section and in CreateContextualMenu for the categories tab.
    ''' </summary>
    Private m_MySettings As AppSettings = AppSettings.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.CreateContextualMenu()

        Dim nSurveyId As Integer = CInt(Request.Params("SurveyId"))
        m_MySurvey = SurveyFactory.GetSurvey(nSurveyId)

        ' Saving first means the form shows values reloaded from storage after a successful save,
        ' or the posted values still held in m_MySurvey after a failed one.
        If Request.HttpMethod = "POST" And Request.Params("Action") = "1" Then
            Me.SaveSurvey()
        End If

        ' Each GetSelectOption call yields one option, and its third argument marks it selected,
        ' so at most one of the three caption options is selected per list.
        m_strCaptionInTree = csFormatting.GetSelectOption(eCaptionType.eShortCaption, m_MyTranslation("optShortCaption"), m_MySurvey.CaptionInTree = eCaptionType.eShortCaption, "")
        m_strCaptionInTree &= csFormatting.GetSelectOption(eCaptionType.eQuestionShortcut, m_MyTranslation("optQuestionShortcut"), m_MySurvey.CaptionInTree = eCaptionType.eQuestionShortcut, "")
        m_strCaptionInTree &= csFormatting.GetSelectOption(eCaptionType.eLongCaption, m_MyTranslation("optLongCaption"), m_MySurvey.CaptionInTree = eCaptionType.eLongCaption, "")
        m_strCaptionInProfile = csFormatting.GetSelectOption(eCaptionType.eShortCaption, m_MyTranslation("optShortCaption"), m_MySurvey.CaptionInProfile = eCaptionType.eShortCaption, "")
        m_strCaptionInProfile &= csFormatting.GetSelectOption(eCaptionType.eQuestionShortcut, m_MyTranslation("optQuestionShortcut"), m_MySurvey.CaptionInProfile = eCaptionType.eQuestionShortcut, "")
        m_strCaptionInProfile &= csFormatting.GetSelectOption(eCaptionType.eLongCaption, m_MyTranslation("optLongCaption"), m_MySurvey.CaptionInProfile = eCaptionType.eLongCaption, "")

        ' Checkbox fields hold the attribute fragment " checked" when the property is True and
        ' stay empty otherwise.
        If m_MySurvey.IsShowDK = True Then m_strIsShowDK = " checked"
        If m_MySurvey.IsShowNA = True Then m_strIsShowNA = " checked"
        If m_MySurvey.SelectDKByDefault = True Then m_strSelectDKByDefault = " checked"
        If m_MySurvey.SelectNAByDefault = True Then m_strSelectNAByDefault = " checked"

        If m_MySurvey.ShowCompletedOnly = True Then m_strShowCompletedOnly = " checked"
        If m_MySurvey.UseInvertData = True Then m_strUseInvertData = " checked"

        m_nDefaultLanguageId = m_MySurvey.DefaultLanguageId

        m_nCCASurveyId = m_MySurvey.CCASurveyId

        m_SurveyState = m_MySurvey.GetSurveyState()
        ' The labels are fixed English text rather than translations, and a state not listed here
        ' leaves the label empty.
        Select Case m_SurveyState.State
            Case eSurveyGlobalState.eLoadingInError
                m_strGeneralSurveyState = "Error during the load"
            Case eSurveyGlobalState.eLoaded
                m_strGeneralSurveyState = "Loaded"
            Case eSurveyGlobalState.eLoadingInProgress
                m_strGeneralSurveyState = "Loading"
            Case eSurveyGlobalState.eNotLoaded
                m_strGeneralSurveyState = "Not loaded"
            Case eSurveyGlobalState.eToBeDeleted
                m_strGeneralSurveyState = "To be deleted"
        End Select

        ' Each language becomes one XML list item carrying two extra properties. isC is "1" for a
        ' visible language, and isD is the translated default marker in parentheses for the
        ' survey's default language; both are empty otherwise.
        Dim oEnum As IEnumerator(Of ISurveyLanguage) = SurveyFactory.GetLanguages(AppContext.GetBrisaTecCtrl(m_MySurvey.Id), m_MySurvey).GetEnumerator
        Dim oMyDropDownLgs As New XmlList()
        Dim oLng As ISurveyLanguage
        Dim strIsC, strIsD As String

        While oEnum.MoveNext
            oLng = oEnum.Current
            strIsC = IIf(oLng.Visible = True, "1", String.Empty)
            strIsD = IIf(m_MySurvey.DefaultLanguageId = oLng.Id, "(" & m_MyTranslation("optDefault") & ")", String.Empty)

            Dim item As XmlListItem = New XmlListItem(oLng.Id, , oLng.Name)
            item.AdditionalProps.Add("isC", strIsC)
            item.AdditionalProps.Add("isD", strIsD)
            oMyDropDownLgs.Add(item)
            oLng = Nothing
        End While
        ' The list is written to a temporary file, and the path is then turned into a URL with
        ' ../../../../ prepended so the link climbs four folders from the page.
        m_strXmlLgs = AppContext.GetTempFile(".xml")
        oMyDropDownLgs.Write(m_strXmlLgs)
        m_strXmlLgs = "../../../../" & AppContext.GetPathAsUrl(m_strXmlLgs)

        ' The categories section is shown only when this setting is true, the same test that adds
        ' the categories tab to the menu.
        If Converter.ToBoolean(m_MySettings(AppSettings.eKey.surveyHaveCategory)) Then
            m_strIsCategories = "display:block"
        End If

        CreateServerList()
        CreateCCAServerList()

        ' Three fixed storage choices are appended, with the option matching the survey's current
        ' DataStorageType selected.
        m_strDataStorage &= csFormatting.GetSelectOption(eDataStorageType.eQesFiles, "QES", m_MySurvey.DataStorageType = eDataStorageType.eQesFiles, "")

        m_strDataStorage &= csFormatting.GetSelectOption(eDataStorageType.eODBC, "SQL Server (Legacy format)", m_MySurvey.DataStorageType = eDataStorageType.eODBC, "")

        m_strDataStorage &= csFormatting.GetSelectOption(eDataStorageType.eODBC_Native, "SQL Server", m_MySurvey.DataStorageType = eDataStorageType.eODBC_Native, "")

    End Sub

    ''' <summary>
    ''' Every posted value is read first, then copied onto m_MySurvey, and Save is called once at
    ''' the end.
    ''' </summary>
    Private Sub SaveSurvey()
        m_nActionId = eAction.eSave

        'post infos
        Dim isShowDK As Boolean = Not (Request.Params("isShowDK") = String.Empty)
        Dim isShowNA As Boolean = Not (Request.Params("isShowNA") = String.Empty)
        Dim selectDKByDefault As Boolean = Not (Request.Params("selectDKByDefault") = String.Empty)
        Dim selectNAByDefault As Boolean = Not (Request.Params("selectNAByDefault") = String.Empty)
        Dim showCompletedOnly As Boolean = Not (Request.Params("showCompletedOnly") = String.Empty)
        Dim useInvertData As Boolean = Not (Request.Params("useInvertData") = String.Empty)
        ' The two server combos and cmbDataStorage go through CInt and must hold numbers.
        Dim server As Integer = CInt(Request.Params("cmbServer"))
        Dim nCCAServer As Integer = CInt(Request.Params("cmbCCAServer"))
        ' The CCA survey id keeps its current value unless txtCCASurveyId is a non-empty number.
        Dim nCCASurvey As Integer = m_MySurvey.CCASurveyId
        If Request.Params("txtCCASurveyId") <> String.Empty AndAlso MathUsefull.IsNumber(Request.Params("txtCCASurveyId")) Then
            nCCASurvey = CInt(Request.Params("txtCCASurveyId"))
        End If
        Dim nDataStorage As Integer = CInt(Request.Params("cmbDataStorage"))

        'begin to save information
        With m_MySurvey
            .Description = Request.Params("txtDescription")
            .CaptionInTree = Request.Params("cmbCaptionInTree")
            .CaptionInProfile = Request.Params("cmbCaptionInProfile")
            .IsShowDK = isShowDK
            .IsShowNA = isShowNA
            .SelectDKByDefault = selectDKByDefault
            .SelectNAByDefault = selectNAByDefault
            .ShowCompletedOnly = showCompletedOnly
            .UseInvertData = useInvertData
            ' The default language changes only when a value is posted, so an empty field keeps
            ' the previous default.
            If Request.Params("defaultLanguageId") <> String.Empty Then
                .DefaultLanguageId = CInt(Request.Params("defaultLanguageId"))
            End If
            .ServerId = server
            .CCAServerId = nCCAServer
            .CCASurveyId = nCCASurvey
            .DataStorageType = CType(nDataStorage, eDataStorageType)
        End With

        ' On failure the error id is -1 and the message comes from LastException, or is "Unknown
        ' error" when there is none; the removed-language rows are left untouched.
        If m_MySurvey.Save = False Then
            m_nErrorId = -1

            If Not IsNothing(m_MySurvey.LastException) Then
                m_strErrorDescription = m_MySurvey.LastException.Message
            Else
                m_strErrorDescription = "Unknown error"
            End If
            Exit Sub
        Else
            ' On success this survey's removed-language rows are replaced as a whole: every row is
            ' deleted, then one row is inserted for each id in the list. Any language left out of
            ' the list is therefore no longer marked as removed.
            Dim strSql As String = "DELETE FROM AV_Survey_RemovedLanguages WHERE SurveyId=" & m_MySurvey.Id
            Dim objQuery As Query = QueryFactory.GetQuery()

            objQuery.Execute(strSql)

            ' The list is semicolon-separated, and empty or non-integer pieces are skipped. For
            ' example, "3;;7;x" inserts rows for languages 3 and 7 only. The removedLanguages
            ' field must be posted, because Split is called on it directly.
            Dim strRemoveLangs As String() = Request.Params("removedLanguages").Split(";")
            Dim i As Integer = 0
            For i = 0 To strRemoveLangs.Length - 1
                If strRemoveLangs(i) <> String.Empty Then
                    Dim nLanguageId As Integer
                    If Integer.TryParse(strRemoveLangs(i), nLanguageId) Then
                        strSql = String.Format("INSERT INTO AV_Survey_RemovedLanguages (SurveyId,LanguageId) VALUES ({0},{1})", m_MySurvey.Id, nLanguageId)
                        objQuery.Execute(strSql)
                    End If
                End If
            Next

            ' Reloading makes the strings built next in Page_Load come from the stored survey
            ' rather than from the in-memory assignments.
            Me.m_MySurvey.Reload()
        End If


    End Sub

    ''' <summary>
    ''' Only root servers whose loading mode is neither NotLoad nor Obsolete are listed, with the
    ''' survey's current server selected. Each double quote in a name becomes \", so a"b is shown as
    ''' a\"b.
    ''' </summary>
    Private Sub CreateServerList()

        Dim oListOfServers As IEnumerator(Of IServer) = ServerFactory.GetRootServerCollection.GetEnumerator
        Dim oServer As IServer

        m_strServersList = String.Empty
        Dim nCount As Integer = 0
        While oListOfServers.MoveNext
            oServer = oListOfServers.Current
            If oServer.BrisaTecServer.LoadingMode <> eComponentLoadingMode.eLoadingMode_NotLoad AndAlso oServer.BrisaTecServer.LoadingMode <> eComponentLoadingMode.eLoadingMode_Obsolete Then
                Dim strName As String = oServer.Name
                strName = strName.Replace("""", "\""")
                m_strServersList &= csFormatting.GetSelectOption(oServer.Id, strName, oServer.Id = Me.m_MySurvey.ServerId, "")
                nCount = nCount + 1
                oServer = Nothing
            End If
        End While
        ' With one listed server or none, the selector stays hidden.
        If nCount > 1 Then
            Me.m_strIsServersSelection = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Unlike the server list, every CCA server is listed with no filter, and the one matching the
    ''' survey's CCAServerId is selected.
    ''' </summary>
    Private Sub CreateCCAServerList()
        Dim oListOfccaServers As IEnumerator(Of ICCAServer) = CCAServerFactory.GetCollection.GetEnumerator

        m_strCCAServersList = String.Empty
        Dim nCount As Integer = 0
        While oListOfccaServers.MoveNext
            Dim objccaServer As ICCAServer = oListOfccaServers.Current
            Dim strName As String = objccaServer.Name
            strName = strName.Replace("""", "\""")
            m_strCCAServersList &= csFormatting.GetSelectOption(objccaServer.Id, strName, objccaServer.Id = Me.m_MySurvey.CCAServerId, "")
            nCount = nCount + 1
            objccaServer = Nothing
        End While
        If nCount > 0 Then
            Me.m_strIsCCAServer = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Builds client script in a fixed order: style and hover settings on Menu.prototype, a MenuBar
    ''' named MyContextMenu, then the script of two menus that both attach to that bar through
    ''' MenuBarName. The Status, General and Tasks tab items start checked and the others start
    ''' unchecked.
    ''' </summary>
    Private Sub CreateContextualMenu()
        Dim oMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")
        oMenu.MenuBarName = "MyContextMenu"

        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabOpen", m_MyTranslation("mnuOpenAllTabs")))
        oMenu("mnuTabOpen").Action = "OpenAllTab"

        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabClose", m_MyTranslation("mnuCloseAllTabs")))
        oMenu("mnuTabClose").Action = "CloseAllTab"

        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab6", "Status"))
        oMenu("mnuTab6").Checked = True
        oMenu("mnuTab6").Action = "ManageTabWithMenu"

        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab0", m_MyTranslation("tabGeneral")))
        oMenu("mnuTab0").Checked = True 'default
        oMenu("mnuTab0").Action = "ManageTabWithMenu"

        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab1", m_MyTranslation("tabSurveyTasks")))
        oMenu("mnuTab1").Checked = True 'default
        oMenu("mnuTab1").Action = "ManageTabWithMenu"

        ' The categories tab item mnuTab2 exists only when surveyHaveCategory is true, matching
        ' the categories section shown in Page_Load.
        If Converter.ToBoolean(m_MySettings(AppSettings.eKey.surveyHaveCategory)) Then
            oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab2", m_MyTranslation("tabCategoriesOfSurvey")))
            oMenu("mnuTab2").Action = "ManageTabWithMenu"
        End If
        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab3", m_MyTranslation("tabPackagesOfSurvey")))
        oMenu("mnuTab3").Action = "ManageTabWithMenu"

        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab5", m_MyTranslation("tabWeightingsOfSurvey")))
        oMenu("mnuTab5").Action = "ManageTabWithMenu"

        m_strContextualMenu &= oMenu.GetJSMenu(False)

        ' The variable is reused for a second menu holding a single item, which calls
        ' setLangByDefault.
        oMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuLang", "mnuLang")
        oMenu.MenuBarName = "MyContextMenu"
        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuByDefault", m_MyTranslation("mnuSetAsDefault")))
        oMenu("mnuByDefault").Action = "setLangByDefault"

        m_strContextualMenu &= oMenu.GetJSMenu(False)
    End Sub

End Class
