' Serves the survey-settings grid for one group or one user, chosen by the "t" (target kind) and
' "iId" (item id) request values. A request carrying "asynch" takes a short path: it returns one
' small XML element of captions for a grid tooltip and ends the response. Any other request first
' runs the posted action (add, update, delete or state change) through the survey settings
' factories. It then serializes the target's current settings collection to XML and builds the
' context-menu script, storing both in protected fields the page can read. Save failures are
' stored as text in m_strErrorDescrption, not thrown, and the action must run before LoadSurveys
' so the list reflects it.
Imports SyvonixCommon
Imports Analysis.UserData
Imports SyvonixUsers

Public Class IFrameSurveySettings
    Inherits System.Web.UI.Page

#Region "Member area"
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance
    Protected m_MyTranslation As Translation

    ''' <summary>
    ''' Id of the group or user the page works on, read from "iId"; its meaning depends on
    ''' m_nApplyTo.
    ''' </summary>
    Protected m_nItemId As Integer
    Protected m_nApplyTo As eApplyTo
    Protected m_nAction As eAction
    ''' <summary>
    ''' Settings collection XML, already escaped for a single-quoted JavaScript string by
    ''' LoadSurveys.
    ''' </summary>
    Protected m_strXml As String
    ''' <summary>
    ''' JavaScript source that declares and fills the grid's context menu, built by
    ''' CreateContextualMenu.
    ''' </summary>
    Protected m_strContextualMenu As String
    ''' <summary>
    ''' Empty unless a Save call failed; holds the exception message, or "Unknown error" when no
    ''' exception was recorded.
    ''' </summary>
    Protected m_strErrorDescrption As String


#End Region

#Region "Constructor"
    ''' <summary>
    ''' Defaults describe a group target with no action, so a request that posts no action only
    ''' loads the list and builds the menu.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Init member
        m_MyTranslation = AppContext.GetTranslation()
        m_nItemId = 0
        m_nApplyTo = eApplyTo.Group
        m_nAction = eAction.None
        m_strXml = String.Empty
        m_strContextualMenu = String.Empty
        m_strErrorDescrption = String.Empty
    End Sub
#End Region

#Region "Enumeration"
    Enum eApplyTo
        ''' <summary>
        ''' Group must stay 0: "t" is sent as this number.
        ''' </summary>
        Group = 0
        ''' <summary>
        ''' Takes the value 1, so "t=1" selects a user and any other value that converts selects
        ''' neither branch's user path only where code tests for User.
        ''' </summary>
        User
    End Enum

    ''' <summary>
    ''' Posted in "action" as a number: 1 Add, 2 Update, 3 Delete, 4 setState; 0 means nothing to
    ''' do.
    ''' </summary>
    Enum eAction
        None = 0
        Add
        Update
        Delete
        setState
    End Enum
#End Region
#Region "Web Form Designer Generated Code"

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The tooltip request needs none of the target fields, so it returns before "t" and "iId"
        ' are read and before the list or menu is built.
        If Request.Params("asynch") <> String.Empty Then
            LoadCaptions()
            Return
        End If
        'Attacher les différents éléments i.e: id et type
        m_nApplyTo = CType(Request.Params("t"), eApplyTo)
        m_nItemId = CInt(Request.Params("iId"))

        'Récupération de l'action
        If Request.HttpMethod = "POST" And Request.Params("action") <> String.Empty Then
            m_nAction = CType(Request.Params("action"), eAction)
        End If

        'Si l'utilisateur à coché des cases, alors il faut mettre à jour la listes des questionnaires
        Select Case m_nAction
            Case eAction.Add
                AddSurveys()

            Case eAction.Update
                SaveSurveySettings()

            Case eAction.Delete
                DeleteSurvey()

            Case eAction.setState
                SetSurveyState()
        End Select

        'Récupération des questionnaires
        LoadSurveys()

        CreateContextualMenu()
    End Sub

    ''' <summary>
    ''' Reads the survey id from "id" and the setting ids from "s", "w", "u", "p" and "lg", then
    ''' writes e.g. &lt;r id="12" s="..." w="..." u="..." p="..." lg="..."/&gt;. Each caption is
    ''' HTML-encoded so a quote in a name cannot end its attribute early.
    ''' </summary>
    Private Sub LoadCaptions()
        Dim SurveyId As Integer = CInt(Request.Params("id"))
        Dim MySurvey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(SurveyId)

        Dim strReturn As String = String.Format("<r id=""{0}"" s=""{1}"" w=""{2}"" u=""{3}"" p=""{4}"" lg=""{5}""/>", _
                                                        MySurvey.Id, Converter.HTMLEncode(GetSubPopulationCaption()), _
                                                        Converter.HTMLEncode(GetWeightingCaption()), Converter.HTMLEncode(GetUniverseCaption()), _
                                                        Converter.HTMLEncode(GetPackageCaption()), Converter.HTMLEncode(GetLanguageCaption(MySurvey)))

        ' Clearing first and ending afterwards leaves the XML element as the whole response body.
        Response.Clear()
        Response.Write(strReturn)
        Response.End()
    End Sub

    ''' <summary>
    ''' Gets SubPopulation caption used in settings tooltip for surveys grid.
    ''' </summary>
    ''' <returns>SubPopulation caption</returns>
    ''' <remarks></remarks>
    Private Function GetSubPopulationCaption() As String
        Dim sCaption As String

        Dim nSubPopId As Integer = CInt(Request.Params("s"))
        ' Ids below 1 mean "no specific sub-population": s=0 or s=-1 yields the translated
        ' all-interviews caption without any factory lookup.
        If nSubPopId < 1 Then
            sCaption = m_MyTranslation("txtAllInterviews")

        Else
            sCaption = SyvonixSurvey.SubPopulationFactory.GetSubPopulation(nSubPopId, False).Name

        End If

        Return sCaption
    End Function

    ''' <summary>
    ''' Gets weighting caption used in settings tooltip for surveys grid.
    ''' </summary>
    ''' <returns>weighting caption</returns>
    ''' <remarks></remarks>
    Private Function GetWeightingCaption() As String
        Dim sCaption As String

        Dim nWeightingId As Integer = CInt(Request.Params("w"))
        ' As with sub-populations, an id below 1 yields the translated default caption instead of
        ' a lookup.
        If nWeightingId < 1 Then
            sCaption = m_MyTranslation("txtWeightingDefault")

        Else
            sCaption = SyvonixSurvey.WeightingFactory.GetWeighting(nWeightingId).Name

        End If

        Return sCaption
    End Function

    ''' <summary>
    ''' Gets Universes caption used in settings tooltip for surveys grid.
    ''' </summary>
    ''' <returns>Universe caption</returns>
    ''' <remarks></remarks>
    Private Function GetUniverseCaption() As String
        Dim sCaption As String

        Dim nUniversId As Integer = CInt(Request.Params("u"))
        ' Unlike the other captions there is no default branch; the id is always passed to the
        ' factory.
        sCaption = SyvonixSurvey.UniverseFactoty.GetUniverse(nUniversId).Name

        Return sCaption
    End Function

    ''' <summary>
    ''' Gets the survey package caption used in settings tooltip for surveys grid.
    ''' </summary>
    ''' <returns>Package caption</returns>
    ''' <remarks></remarks>
    Private Function GetPackageCaption() As String
        Dim sCaption As String

        Dim nPackageId As Integer = CInt(Request.Params("p"))
        ' An id below 1 yields the translated default package caption.
        If nPackageId < 1 Then
            sCaption = m_MyTranslation("txtPackageDefault")

        Else
            sCaption = SyvonixSurvey.SurveyPackageFactory.GetPackage(nPackageId).Name

        End If

        Return sCaption
    End Function

    ''' <summary>
    ''' Gets language caption used in settings tooltip for surveys grid.
    ''' </summary>
    ''' <param name="MySurvey">Surveys</param>
    ''' <returns>Language caption</returns>
    ''' <remarks></remarks>
    Private Function GetLanguageCaption(ByVal MySurvey As SyvonixSurvey.ISurvey) As String
        Dim nLanguageId As Integer = CInt(Request.Params("lg"))
        Dim MyLanguage = MySurvey.Languages.GetById(nLanguageId)
        ' When the survey has no language with the requested id, the default language from the
        ' survey factory names the caption instead.
        If IsNothing(MyLanguage) Then
            MyLanguage = SyvonixSurvey.SurveyFactory.GetDefaultLanguage()
        End If
        Return MyLanguage.Name
    End Function

    ''' <summary>
    ''' Charge la liste des questionnaires dans le menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadSurveys()
        Dim MySettings As SyvonixSurvey.ISurveySettingsCollection = Nothing

        ' The settings collection comes from a Group or a User object built from the same item id,
        ' according to the target kind.
        If m_nApplyTo = eApplyTo.Group Then
            MySettings = SyvonixSurvey.SurveySettingsFactory.GetCollection(New Group(m_nItemId))
        Else
            MySettings = SyvonixSurvey.SurveySettingsFactory.GetCollection(New User(m_nItemId))
        End If

        m_strXml = MySettings.ToXml()
        ' Escaped as a single-quoted JavaScript string needs.
        m_strXml = HttpUtility.JavaScriptStringEncode(m_strXml)
    End Sub

    ''' <summary>
    ''' Ajout les questionnaires sélectionnés à une site ou par à un utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddSurveys()
        ' "sry" is a semicolon-separated list of survey ids; "12;;15;" adds surveys 12 and 15,
        ' since the empty pieces are skipped.
        Dim strListSry As String = Request.Params("sry")
        Dim strTabSrys() As String = strListSry.Split(";"c)

        If strListSry <> String.Empty Then
            For nSry As Integer = 0 To strTabSrys.Length - 1
                If strTabSrys(nSry) <> String.Empty Then
                    ' Only the survey id and item id are passed, whatever the target kind.
                    SyvonixSurvey.SurveySettingsFactory.AddSurvey(CInt(strTabSrys(nSry)), m_nItemId)
                End If
            Next
            ' The report trace is written only when the list was non-empty, while the user reload
            ' below runs in every case.
            mdUsefull.TraceInReport(csReportEvent.eEventType.SaveSurveyOfGroup, 0, m_nItemId, 0, 0)
        End If

        'Ask for reload information
        SyvonixUsers.UserCollection.ReloadUsersInformations()
    End Sub

    ''' <summary>
    ''' Loads the target's settings for survey "sry", stores "v" as its offline state and saves,
    ''' recording any failure message.
    ''' </summary>
    Private Sub SetSurveyState()
        Dim mySurveySettings As SyvonixSurvey.ISurveySettings = GetSettings()
        Dim nVal As Integer = CInt(Request.Params("v"))
        mySurveySettings.IsOffLine = nVal
        If Not mySurveySettings.Save() Then
            m_strErrorDescrption = "Unknown error"
            If Not IsNothing(mySurveySettings.LastException()) Then
                m_strErrorDescrption = mySurveySettings.LastException().Message
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves surveys' settings
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveSurveySettings()
        ' "v" holds an XML document whose child elements each carry a key in "k" and a value in
        ' "v". External resources are not resolved while parsing because the resolver is cleared.
        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(Request.Params("v"))

        Dim mySurveySettings As SyvonixSurvey.ISurveySettings = GetSettings()

        ' Loading options start from the factory defaults and are replaced by the stored ones
        ' unless the stored string is the "-9999" marker.
        Dim MyLoadingOptions As IPortfolioItemLoadingOptions = PortfolioFactory.GetPortfolioItemLoadingOptions()
        If mySurveySettings.LoadingOptions <> (-9999).ToString() Then
            MyLoadingOptions = PortfolioFactory.GetPortfolioItemLoadingOptions(mySurveySettings.LoadingOptions)
        End If

        With mySurveySettings
            ' Unknown keys are ignored, and a key that appears twice leaves the later value in
            ' place.
            For Each node As Xml.XmlNode In xmlDoc.DocumentElement.ChildNodes
                Select Case node.Attributes("k").Value
                    Case "offLine"
                        .IsOffLine = CInt(node.Attributes("v").Value)
                    Case "language"
                        .LanguageId = CInt(node.Attributes("v").Value)
                    Case "tabStyle"
                        .TabStyleId = CInt(node.Attributes("v").Value)
                    Case "chartTemplate"
                        .ChartTemplateId = CInt(node.Attributes("v").Value)
                    Case "defaultSubPopulation"
                        .SubPopulationId = CInt(node.Attributes("v").Value)
                    Case "allInterviews"
                        .AllInterviewsSubPopulationId = CInt(node.Attributes("v").Value)
                    Case "universe"
                        .UniverseId = CInt(node.Attributes("v").Value)
                    Case "weighting"
                        ' The value is "id|allowed", e.g. "7|7,8" gives WeightingId 7 and
                        ' AllowedWeightingIds "7,8". The "-9999" marker instead sets both to
                        ' -9999.
                        If node.Attributes("v").Value <> (-9999).ToString() Then
                            Dim AttributeValues As String() = node.Attributes("v").Value.Split("|"c)
                            .WeightingId = CInt(AttributeValues(0))
                            .AllowedWeightingIds = AttributeValues(1)
                        Else
                            .WeightingId = -9999
                            .AllowedWeightingIds = (-9999).ToString()
                        End If
                    Case "level"
                        .LevelId = CInt(node.Attributes("v").Value)
                    Case "waves"
                        ' Same "first|second" split as weighting, but both parts stay strings:
                        ' "2|2,3" gives WaveIds "2" and AllowedWaveIds "2,3".
                        If node.Attributes("v").Value <> (-9999).ToString() Then
                            Dim AttributeValues As String() = node.Attributes("v").Value.Split("|"c)
                            .WaveIds = AttributeValues(0)
                            .AllowedWaveIds = AttributeValues(1)
                        Else
                            .WaveIds = (-9999).ToString()
                            .AllowedWaveIds = (-9999).ToString()
                        End If
                    Case "settings"
                        .SettingsId = CInt(node.Attributes("v").Value)
                    Case "pck"
                        .PackageId = CInt(node.Attributes("v").Value)
                    Case "scenarios"
                        .Scenarios = node.Attributes("v").Value

                    Case "notAllowedQInRow"
                        .FiltredQuestionsInRow = CInt(node.Attributes("v").Value)
                    Case "notAllowedQInRowMode"
                        ' Each mode arrives as an integer and is cast to the filtered-questions
                        ' mode enum.
                        .FiltredQuestionsInRowMode = CType(CInt(node.Attributes("v").Value), SyvonixSurvey.eFiltredQuestionsMode)

                    Case "notAllowedQInCol"
                        .FiltredQuestionsInColumn = CInt(node.Attributes("v").Value)
                    Case "notAllowedQInColMode"
                        .FiltredQuestionsInColMode = CType(CInt(node.Attributes("v").Value), SyvonixSurvey.eFiltredQuestionsMode)

                    Case "notAllowedQInEdge"
                        .FiltredQuestionsInEdge = CInt(node.Attributes("v").Value)
                    Case "notAllowedQInEdgeMode"
                        .FiltredQuestionsInEdgeMode = CType(CInt(node.Attributes("v").Value), SyvonixSurvey.eFiltredQuestionsMode)

                    Case "defaultQInRow"
                        .DefaultQuestionsInRow = CInt(node.Attributes("v").Value)
                    Case "defaultQInCol"
                        .DefaultQuestionsInColumn = CInt(node.Attributes("v").Value)
                    Case "defaultQInEdge"
                        .DefaultQuestionsInEdge = CInt(node.Attributes("v").Value)

                    Case "loadingOptionsSettings"
                        If node.Attributes("v").Value <> (-9999).ToString() Then
                            ' Only the XTabSettings entry is changed on the options object, which
                            ' is then serialized back into the settings. The "-9999" marker is
                            ' stored verbatim so the check before this loop recognises it on the
                            ' next save.
                            MyLoadingOptions("XTabSettings") = CType(CInt(node.Attributes("v").Value), ePortfolioItemLoadingType)
                            .LoadingOptions = MyLoadingOptions.ToXml
                        Else
                            .LoadingOptions = node.Attributes("v").Value
                        End If

                    Case "captionInTree"
                        .CaptionInTree = CInt(node.Attributes("v").Value)
                    Case "captionInProfile"
                        .CaptionInProfile = CInt(node.Attributes("v").Value)

                    Case "hierarchyScript"
                        ' The script is URL-decoded and saved on its own path, not through this
                        ' settings object's Save.
                        SaveHierarchyScript(Server.UrlDecode(node.Attributes("v").Value))
                End Select
            Next
        End With

        ' A failed save is recorded as text, but the trace and the user reload below still run.
        If Not mySurveySettings.Save() Then
            m_strErrorDescrption = "Unknown error"
            If Not IsNothing(mySurveySettings.LastException()) Then
                m_strErrorDescrption = mySurveySettings.LastException().Message
            End If
        End If

        mdUsefull.TraceInReport(csReportEvent.eEventType.SaveDefaultSettingsOfSurvey, mySurveySettings.SurveyId, mySurveySettings.GroupId, 0, 0)

        SyvonixUsers.UserCollection.ReloadUsersInformations()
    End Sub

    ''' <summary>
    ''' Saves hierarchy script
    ''' </summary>
    ''' <param name="Script"></param>
    ''' <remarks></remarks>
    Private Sub SaveHierarchyScript(ByVal Script As String)
        ' Applies only to user targets: the survey from "sry" is opened in the application
        ' context, and the level script is written for the item id only when that survey is a
        ' hierarchy file.
        If (m_nApplyTo = eApplyTo.User) Then
            AppContext.OpenSurvey(CInt(Request.Params("sry")))
            Dim MySurvey As SyvonixSurvey.ISurvey = AppContext.GetSurvey()
            If Not IsNothing(MySurvey) AndAlso MySurvey.IsHierarchyFile() Then
                SyvonixSurvey.HierarchicalLevelFactory.SetLevelScript(m_nItemId, Script)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fetches the settings of survey "sry" for the current target. For a user it returns the
    ''' UserSettings part of the factory result, so updates apply to that user's own settings.
    ''' </summary>
    Private Function GetSettings() As SyvonixSurvey.ISurveySettings
        Dim mySurveySettings As SyvonixSurvey.ISurveySettings = Nothing
        Dim nSurveyId As Integer = CInt(Request.Params("sry"))

        If m_nApplyTo = eApplyTo.Group Then
            Dim MyGroup As SyvonixUsers.Group = New SyvonixUsers.Group(m_nItemId)

            'récupération du questionnaire
            'Return du readonly (affichage des settings des questionnaires sur l'interface user)
            mySurveySettings = SyvonixSurvey.SurveySettingsFactory.GetByGroup(nSurveyId, MyGroup)
        Else
            Dim MyUser As SyvonixUsers.User = New SyvonixUsers.User(m_nItemId)
            mySurveySettings = SyvonixSurvey.SurveySettingsFactory.GetByUser(nSurveyId, MyUser).UserSettings
        End If

        Return mySurveySettings
    End Function

    Private Sub DeleteSurvey()
        Dim nSurveyId As Integer = CInt(Request.Params("sry"))

        ' Removes the link between survey "sry" and the item id, traces the deletion and asks for
        ' user information to be reloaded.
        SyvonixSurvey.SurveySettingsFactory.RemoveSurvey(nSurveyId, m_nItemId)
        mdUsefull.TraceInReport(csReportEvent.eEventType.DeleteSurveyOfGroup, 0, m_nItemId, 0, 0)

        'Ask for reload information
        SyvonixUsers.UserCollection.ReloadUsersInformations()
    End Sub


    ''' <summary>
    ''' Builds the script as global Menu prototype settings, then the MyContextMenu declaration,
    ''' then the generated items. MenuBarName must match that declared variable name. Add and remove
    ''' items appear only for groups, reset-offline only for users, and online/offline, refresh and
    ''' properties for both.
    ''' </summary>
    Private Sub CreateContextualMenu()
        Dim ContextMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuSurvey", "mnuSurvey")
        ContextMenu.MenuBarName = "MyContextMenu"

        '***************************************************************************************************************
        'Gestion du menu contextuel de la table de paramétrage des questionnaires associés au groupes ou utilisateurs
        '***************************************************************************************************************
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu += "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu += "var MyContextMenu = new MenuBar;"

        If m_nApplyTo = eApplyTo.Group Then
            ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddSurvey", m_MyTranslation("mnuAddSurvey")))
            ContextMenu("mnuAddSurvey").Action = "addSurvey"
            ContextMenu("mnuAddSurvey").IconSrc = "../../../../Styles/Images/Icon16x/QesFile.png"

            'Return du readonly (affichage des settings des questionnaires sur l'interface user)
            ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        End If

        ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSetSurveyOnLine", m_MyTranslation("mnuSurveyOnLine")))
        ContextMenu("mnuSetSurveyOnLine").Action = "setSurveyOnLine"

        ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSetSurveyOffLine", m_MyTranslation("mnuSurveyOffLine")))
        ContextMenu("mnuSetSurveyOffLine").Action = "setSurveyOffLine"

        If m_nApplyTo = eApplyTo.User Then 'only user can reset offline state.
            ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuResetOffLineState", "Reset offline state"))
            ContextMenu("mnuResetOffLineState").Action = "resetOfflineState"
        End If

        '110906 : Re add survey to group
        If m_nApplyTo = eApplyTo.Group Then
            ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
            ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDeleteSurvey", m_MyTranslation("mnuRemove")))
            ContextMenu("mnuDeleteSurvey").Action = "deleteSurvey"
            ContextMenu("mnuDeleteSurvey").IconSrc = "../../../../Styles/Images/Icon16x/Delete.png"
        End If

        ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRefresh", m_MyTranslation("mnuRegenerateSurveysXMLList")))
        ContextMenu("mnuRefresh").Action = "refresh"
        ContextMenu("mnuRefresh").IconSrc = "../../../../Styles/Images/Icon16x/Refresh.png"

        ContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSurveyProperties", m_MyTranslation("mnuProperties")))
        ContextMenu("mnuSurveyProperties").IconSrc = "../../../../Styles/Images/Icon16x/Settings.png"
        ContextMenu("mnuSurveyProperties").Action = "showSurveySettings"

        ' Appended last so the prototype settings and the MyContextMenu variable exist before the
        ' generated menu code runs.
        m_strContextualMenu += ContextMenu.GetJSMenu(False)

    End Sub
End Class
