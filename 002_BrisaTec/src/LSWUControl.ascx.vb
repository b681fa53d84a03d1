' Builds the rows of a settings form and hands them to a repeater. Each private Load method
' creates one or more LSWUItem objects and appends them to m_arrItems. A row carries either an
' HTML option list or the URL of a temporary XML file used for a checkbox list. The public Load
' entry points first set m_MySurvey, m_MySettings and m_MyRight, which every Load method reads,
' and then call the Load methods in a fixed order; that order is the order of the rows. Page_Load
' binds the repeater to whatever m_arrItems holds at that moment, so an entry point must run
' before this control's Load event.
Imports System.Text
Imports SyvonixCommon
Imports SyvonixSurvey
Imports Analysis.XTab
Imports SyvonixChart
Imports SyvonixUsers
Imports SyvonixDAL
Imports System.IO
Imports SyvonixStyleSheet
Imports Analysis

''' <summary>
''' The control keeps no state between requests. Every request must call one public entry point
''' again to rebuild m_arrItems before binding.
''' </summary>
Public Class LSWUControl

    Inherits System.Web.UI.UserControl

#Region "Properties key"

    ''' <summary>
    ''' These keys become LSWUItem.Id values. ToHTML puts the Id into the client-side handler
    ''' lookups (LSWUCtrl['key']) and into container element ids, so renaming a key also changes
    ''' what the client script has to look up.
    ''' </summary>
    Public Const OFFLINE_KEY As String = "offLine"
    Public Const LANGUAGE_KEY As String = "language"
    Public Const TAB_STYLE_KEY As String = "tabStyle"
    Public Const CHARTTEMPLATE_KEY As String = "chartTemplate"
    Public Const SUBPOPULATION_KEY As String = "subPopulation"
    Public Const ALL_INTERVIEWS_SUBPOPULATION_KEY As String = "allInterviews"
    Public Const DEFAULT_SUBPOPULATION_KEY As String = "defaultSubPopulation"
    Public Const LEVEL_KEY As String = "level"
    Public Const WEIGHTING_KEY As String = "weighting"
    Public Const UNIVERSE_KEY As String = "universe"
    Public Const WAVES_KEY As String = "waves"
    Public Const SCENARIOS_KEY As String = "scenarios"
    Public Const PACKAGE_KEY As String = "pck"
    Public Const SETTINGS_KEY As String = "settings"

    ''' <summary>
    ''' The six filtered-question keys form three pairs, each a mode row followed by a profile row,
    ''' for rows, columns and edge. LoadNotAllowedQuestions fills all six together.
    ''' </summary>
    Public Const FILTRED_QUESTION_IN_ROW_MODE_KEY As String = "notAllowedQInRowMode"
    Public Const FILTRED_QUESTION_IN_ROW_KEY As String = "notAllowedQInRow"
    Public Const FILTRED_QUESTION_IN_COL_MODE_KEY As String = "notAllowedQInColMode"
    Public Const FILTRED_QUESTION_IN_COL_KEY As String = "notAllowedQInCol"
    Public Const FILTRED_QUESTION_IN_EDGE_MODE_KEY As String = "notAllowedQInEdgeMode"
    Public Const FILTRED_QUESTION_IN_EDGE_KEY As String = "notAllowedQInEdge"

    ''' <summary>
    ''' Id of the single row built by LoadLoadingOptions, which reflects only the "XTabSettings"
    ''' entry of the stored loading options.
    ''' </summary>
    Public Const LOADING_OPTIONS_SETTINGS As String = "loadingOptionsSettings"

    ''' <summary>
    ''' Ids for the three default-question rows built by LoadDefaultQuestions, one each for rows,
    ''' columns and edge.
    ''' </summary>
    Public Const DEFAULT_QUESTION_IN_ROW_KEY As String = "defaultQInRow"
    Public Const DEFAULT_QUESTION_IN_COLUMN_KEY As String = "defaultQInCol"
    Public Const DEFAULT_QUESTION_IN_EDGE_KEY As String = "defaultQInEdge"

    ''' <summary>
    ''' Ids of the two rows built by LoadCaptionInTreeAndProfile. Each offers the values -1, 1 and
    ''' 0.
    ''' </summary>
    Public Const CAPTION_IN_TREE_KEY As String = "captionInTree"
    Public Const CAPTION_IN_PROFILE_KEY As String = "captionInProfile"


#End Region

#Region "Properties"
    ''' <summary>
    ''' Ordered list of LSWUItem rows. Items appear in the order the Load methods add them, and
    ''' Page_Load binds the repeater directly to this list.
    ''' </summary>
    Private m_arrItems As New ArrayList
    ''' <summary>
    ''' The translation lookup is taken once, when the control is constructed, and is used for every
    ''' label and option text built below.
    ''' </summary>
    Private m_MyTranslation As Translation = AppContext.GetTranslation
    ''' <summary>
    ''' m_MySurvey may stay Nothing for some entry points. Several Load methods guard against that,
    ''' but LoadAllInterviewSubPopulation, LoadDefaultSubPopulation, LoadPackages, LoadScenarios,
    ''' LoadLanguages and the two question loaders read m_MySurvey.Id or m_MySurvey.Languages
    ''' without a check.
    ''' </summary>
    Private m_MySurvey As ISurvey = Nothing
    ''' <summary>
    ''' Every Load method reads m_MySettings without a null check. An entry point must therefore set
    ''' it, either from the caller or through InitDefaultSettings, before any Load method runs.
    ''' </summary>
    Private m_MySettings As ISurveySettings = Nothing
    ''' <summary>
    ''' m_MyRight is read through Analyse(...) to decide whether each row is shown. It is set by
    ''' each entry point before the Load calls.
    ''' </summary>
    Private m_MyRight As Right = Nothing
    ''' <summary>
    ''' Set to True only by the user overload of LoadLSWUForSurveySettings. When it is True, each
    ''' Load method may clear its row's IsInherits flag by comparing the matching UserSettings value
    ''' against -9999.
    ''' </summary>
    Protected m_AddInheritsCheckBox As Boolean = False
#End Region

    Protected WithEvents rptLSWUItem As System.Web.UI.WebControls.Repeater

    ''' <summary>
    ''' DataBind walks m_arrItems as it stands during this event. Rows added after this handler has
    ''' run are not rendered on the same request unless the repeater is bound again.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        rptLSWUItem.DataSource = m_arrItems
        rptLSWUItem.DataBind()
    End Sub

    ''' <summary>
    ''' Group-level entry point. m_AddInheritsCheckBox keeps its default of False, so every row
    ''' keeps IsInherits = True.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub LoadLSWUForSurveySettings(ByVal Survey As ISurvey, ByVal Settings As ISurveySettings, ByVal MyGroup As Group)
        Call InitSurveySettings(Survey, Settings, MyGroup)
    End Sub

    ''' <summary>
    ''' User-level entry point. It turns on the inherits comparison and builds a Group from the
    ''' user's GroupId, so the group-based lists show what the user's group offers, while IsInherits
    ''' reflects the user's own overrides in Settings.UserSettings.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub LoadLSWUForSurveySettings(ByVal Survey As ISurvey, ByVal Settings As ISurveySettings, ByVal MyUser As User)
        m_AddInheritsCheckBox = True
        Dim MyGroup = New Group(MyUser.GroupId)
        Call InitSurveySettings(Survey, Settings, MyGroup)
    End Sub

    ''' <summary>
    ''' Profile entry point. It uses the current user's right and passes AddDefault = False, so no
    ''' -10 "default" option is added, and it calls LoadSettings with ForProfileWindow = True so the
    ''' settings row is wrapped in the toolbar table.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub LoadLSWUForProfile(ByVal Survey As ISurvey, ByVal Settings As ISurveySettings)
        m_MySurvey = Survey
        m_MySettings = Settings
        m_MyRight = AppContext.GetRight

        Call LoadTabStyle()
        Call LoadChartTemplate()
        Call LoadSubPopulation(False)
        Call LoadUniverse(False)
        Call LoadWeighting(False)
        Call LoadLevel(False)

        ' The waves row is built only when a survey is present and its data source has the type
        ' tested here. For any other data source no waves row exists at all.
        If Not IsNothing(m_MySurvey) Then
            If m_MySurvey.DataSource.Type = eDataSourceType.VistaDB Then
                Call LoadWaves(False)
            End If
        End If

        Call LoadSettings(True)
    End Sub

    ''' <summary>
    ''' Entry point for building a calculation. InitDefaultSettings sets every id to -10 before the
    ''' lists are built, and AddDefault = True makes each list begin with the -10 "optDefault"
    ''' option, so that option is preselected and becomes the item Value.
    ''' </summary>
    Public Sub LoadLSWUForCalculation(Survey As ISurvey, _
                                      CalculationType As Analysis.XTab.eCalculationType, _
                                      AddDefault As Boolean, _
                                      IsTotalInList As Boolean)
        m_MySurvey = Survey
        ' InitDefaultSettings must run before LoadSubPopulation and the other loaders, because
        ' they read m_MySettings to choose the preselected option.
        Call InitDefaultSettings()
        m_MyRight = AppContext.GetRight

        Call LoadCalculations(CalculationType, AddDefault, IsTotalInList)
        Call LoadSubPopulation(True)
        Call LoadUniverse(True)
        Call LoadWeighting(True)
        Call LoadLevel(True)
    End Sub

    ''' <summary>
    ''' General entry point. With Settings = Nothing it falls back to InitDefaultSettings, so all
    ''' lists start on the -10 default entry. With Settings given, the caller's values decide which
    ''' option is preselected.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub LoadLSWU(ByVal Survey As ISurvey, ByVal Settings As ISurveySettings)
        m_MySurvey = Survey

        If IsNothing(Settings) Then
            Call InitDefaultSettings()
        Else
            m_MySettings = Settings
        End If
        m_MyRight = AppContext.GetRight


        Call LoadSubPopulation(True)
        Call LoadUniverse(True)
        Call LoadWeighting(True)
        Call LoadLevel(True)
    End Sub

    ''' <summary>
    ''' Shared body of both survey-settings overloads. The right is fixed at ADD_MODIFY instead of
    ''' being read from AppContext, so every right-gated row is built whatever the current user's
    ''' own right is. Most loaders receive MyGroup, but LoadSettings is called without it, so its
    ''' list comes from the current user.
    ''' </summary>
    Private Sub InitSurveySettings(ByVal Survey As ISurvey, ByVal Settings As ISurveySettings, ByVal MyGroup As Group)
        m_MyRight = New Right(Right.eLevel.ADD_MODIFY)
        m_MySurvey = Survey
        m_MySettings = Settings
        Call LoadOffLine()
        Call LoadLanguages()
        Call LoadTabStyle(MyGroup)
        Call LoadChartTemplate(MyGroup)
        ' Two sub-population rows are built here, both from the group's collection: one bound to
        ' AllInterviewsSubPopulationId and one bound to SubPopulationId.
        Call LoadAllInterviewSubPopulation(False, MyGroup)
        Call LoadDefaultSubPopulation(False, MyGroup)
        Call LoadUniverse(False, MyGroup)
        Call LoadWeighting(False, MyGroup)
        Call LoadLevel(False)

        If Not IsNothing(m_MySurvey) Then
            If m_MySurvey.DataSource.Type = eDataSourceType.VistaDB Then
                Call LoadWaves(False, MyGroup)
            End If
        End If

        Call LoadPackages()
        Call LoadScenarios()

        Call LoadSettings(False)

        Call LoadCaptionInTreeAndProfile(MyGroup)

        Call LoadDefaultQuestions(MyGroup)
        Call LoadNotAllowedQuestions(MyGroup)
        Call LoadLoadingOptions()
    End Sub

    ''' <summary>
    ''' -10 is exactly the value of the "optDefault" option that the loaders add when AddDefault is
    ''' True, so those options come out selected. ChartTemplateId = 0 matches the "optNoneM" entry
    ''' that LoadChartTemplate always places first.
    ''' </summary>
    Private Sub InitDefaultSettings()
        m_MySettings = SurveySettingsFactory.GetDefault
        m_MySettings.LevelId = -10
        m_MySettings.SubPopulationId = -10
        m_MySettings.WeightingId = -10
        m_MySettings.UniverseId = -10
        m_MySettings.WaveIds = String.Empty
        m_MySettings.TabStyleId = 1
        m_MySettings.ChartTemplateId = 0
    End Sub


#Region "Offlline"

    ''' <summary>
    ''' Two fixed options. The row is selected as Offline (-1) for any non-zero IsOffLine and as
    ''' Online (0) only for exactly zero. For example, IsOffLine = 5 preselects Offline even though
    ''' 5 is not one of the option values.
    ''' </summary>
    Private Sub LoadOffLine()

        Dim MyItem As New LSWUItem(OFFLINE_KEY, "Status:", "cmbOffline")
        MyItem.IsDisplaying = True
        MyItem.Value = m_MySettings.IsOffLine
        'Load children
        Dim ValueList As New Text.StringBuilder
        ValueList.Append(csFormatting.GetSelectOption(-1, "Offline", (MyItem.Value <> 0)))
        ValueList.Append(csFormatting.GetSelectOption(0, "Online", (MyItem.Value = 0)))

        ' IsInherits starts True, and GetInheritsHTMLValue then renders " checked". It is cleared
        ' only on the user path, when UserSettings exists and its value for this setting is
        ' anything other than -9999. The same test recurs in every loader, applied to that
        ' loader's own property.
        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
          If m_MySettings.UserSettings.IsOffLine <> -9999 Then MyItem.IsInherits = False
        End If


        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)

    End Sub

#End Region

#Region "Calculations"
    ''' <summary>
    ''' Value starts as the marker "dmy" so that the first allowed calculation code replaces it.
    ''' With AddDefault set, Value is already "-1", the marker never matches, and the blank -1 entry
    ''' stays the value. If nothing is allowed and AddDefault is False, Value is left as "dmy".
    ''' </summary>
    Private Sub LoadCalculations(CalculationType As Analysis.XTab.eCalculationType, _
                                 AddDefault As Boolean, _
                                 IsTotalInList As Boolean)

        Dim MyItem As New LSWUItem("calculations", m_MyTranslation("lblCalculationType") & ":", "cmbCalcType")
        MyItem.Value = "dmy"
        MyItem.IsDisplaying = True
        'Load children
        Dim ValueList As New Text.StringBuilder

        ' The candidates are the standard calculation collection, filtered one by one through
        ' IsAllowedCalculation.
        Dim calculations As ICalculationCollection = CalculationFactory.GetStandardCollection()

        If AddDefault Then
            MyItem.Value = -1
            ValueList.Append(csFormatting.GetSelectOption(-1, String.Empty, False))
        End If

        Dim enuMe As IEnumerator(Of ICalculation) = calculations.GetEnumerator
        While enuMe.MoveNext

            If IsAllowedCalculation(enuMe.Current, CalculationType, IsTotalInList) Then
                ' The option value is the code of the CALC sub-calculation, which is also the code
                ' that IsAllowedCalculation tests. For example, allowed codes 3 and 7 with
                ' AddDefault False give Value "3" and two options.
                Dim code As Integer = enuMe.Current(eSubCalculationIndex.CALC).CalculationCode
                If MyItem.Value = "dmy" Then MyItem.Value = code
                ValueList.Append(csFormatting.GetSelectOption(code, enuMe.Current.Name, False))
            End If

        End While

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)

    End Sub

    ''' <summary>
    ''' Three checks, in order. Codes 400 to 499 are rejected when the CalcScript sub-right of
    ''' CustomCalculations is not visible. Code 9 is rejected unless IsTotalInList is set. Anything
    ''' left is accepted only if its GetCalculationType equals the requested type, so a code of 450
    ''' with the sub-right hidden is rejected before its type is looked at.
    ''' </summary>
    Private Function IsAllowedCalculation(Calculation As ICalculation, CalculationType As Analysis.XTab.eCalculationType, IsTotalInList As Boolean) As Boolean

        If Calculation(eSubCalculationIndex.CALC).CalculationCode >= 400 And
           Calculation(eSubCalculationIndex.CALC).CalculationCode < 500 And
           m_MyRight.Analyse("CustomCalculations")("CalcScript").Visible = False Then Return False

        ' Example: a calculation with code 9 is dropped whenever IsTotalInList is False, even when
        ' its type matches.
        If Calculation(eSubCalculationIndex.CALC).CalculationCode = 9 And Not IsTotalInList Then Return False

        Dim calType As eCalculationType = Calculation.GetCalculationType

        If CalculationType = calType Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Caption in Tree and Profile"

    ''' <summary>
    ''' Builds two rows from the same three values (-1, 1, 0). The selected flag compares each value
    ''' directly with the stored CaptionInTree or CaptionInProfile, so a stored value outside those
    ''' three preselects nothing. The group parameter is accepted but not read.
    ''' </summary>
    Private Sub LoadCaptionInTreeAndProfile(Optional ByVal group As Group = Nothing)
        Dim MyItem As New LSWUItem(CAPTION_IN_TREE_KEY, "Caption in treeview (For Vista6)", "cmbCaptionInTree")
        MyItem.IsDisplaying = True
        MyItem.Value = m_MySettings.CaptionInTree

        'Load children
        Dim ValueList As New Text.StringBuilder
        ValueList.Append(csFormatting.GetSelectOption(-1, "Default", (m_MySettings.CaptionInTree = -1)))
        ValueList.Append(csFormatting.GetSelectOption(1, "Shortcut", (m_MySettings.CaptionInTree = 1)))
        ValueList.Append(csFormatting.GetSelectOption(0, "Caption", (m_MySettings.CaptionInTree = 0)))

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
          If m_MySettings.UserSettings.CaptionInTree <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)

        ' Second row, built the same way but bound to CaptionInProfile, with its own inherits
        ' check against UserSettings.CaptionInProfile.
        Dim item2 As New LSWUItem(CAPTION_IN_PROFILE_KEY, "Caption in dimension (For Vista6)", "cmbCaptionInProfile")
        item2.IsDisplaying = True
        item2.Value = m_MySettings.CaptionInProfile

        'Load children
        Dim labelList As New Text.StringBuilder
        labelList.Append(csFormatting.GetSelectOption(-1, "Default", (m_MySettings.CaptionInProfile = -1)))
        labelList.Append(csFormatting.GetSelectOption(1, "Shortcut", (m_MySettings.CaptionInProfile = 1)))
        labelList.Append(csFormatting.GetSelectOption(0, "Caption", (m_MySettings.CaptionInProfile = 0)))

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
            If m_MySettings.UserSettings.CaptionInProfile <> -9999 Then item2.IsInherits = False
        End If

        item2.HtmlList = labelList.ToString
        m_arrItems.Add(item2)
    End Sub

#End Region

#Region "Tab Style"

    ''' <summary>
    ''' Without a group the styles come from the current user and the row is editable. With a group
    ''' the group's styles are listed and CanEdit stays False, which makes Edit render
    ''' "display:none".
    ''' </summary>
    Private Sub LoadTabStyle(Optional ByVal MyGroup As Group = Nothing)

        Dim MyItem As New LSWUItem(TAB_STYLE_KEY, m_MyTranslation("lblTabStyle"), "cmbProfileStyle")
        ' Visibility only sets IsDisplaying. The row is still built and added when hidden, so its
        ' Value still reaches the page.
        MyItem.IsDisplaying = m_MyRight.Analyse("TabStyle").Visible
        MyItem.Value = m_MySettings.TabStyleId
        If IsNothing(MyGroup) Then MyItem.CanEdit = True

        Dim MyStyles As ITabStyleCollection = Nothing
        If IsNothing(MyGroup) Then
            MyStyles = TabStyleFactory.GetCollection(AppContext.GetUser)
        Else
            MyStyles = TabStyleFactory.GetCollection(MyGroup)

        End If

        Dim enuMe As IEnumerator(Of ITabStyle) = MyStyles.GetEnumerator
        Dim ValueList As New Text.StringBuilder
        While enuMe.MoveNext
            ' An option is marked selected when its Id equals TabStyleId. If no style matches, no
            ' option carries the selected flag.
            ValueList.Append(csFormatting.GetSelectOption(enuMe.Current.Id, enuMe.Current.Name, (enuMe.Current.Id = m_MySettings.TabStyleId)))
        End While
        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
          If m_MySettings.UserSettings.TabStyleId <> -9999 Then MyItem.IsInherits = False
        End If
        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)
    End Sub

#End Region

#Region "ChartTemplate"

    ''' <summary>
    ''' The "none" option with value 0 always comes first. Templates are always read for the current
    ''' user, even when a group is passed; the group only controls CanEdit. Each option also carries
    ''' saveLevel and userId attributes taken from ApplyTo and CreatedBy.
    ''' </summary>
    Private Sub LoadChartTemplate(Optional ByVal MyGroup As Group = Nothing)

        Dim MyItem As New LSWUItem(CHARTTEMPLATE_KEY, m_MyTranslation("lblChartTemplate"), "cmbChartTemplates")
        MyItem.IsDisplaying = m_MyRight.Analyse("Chart").Visible
        MyItem.Value = m_MySettings.ChartTemplateId

        If IsNothing(MyGroup) Then MyItem.CanEdit = True

        Dim ValueList As New Text.StringBuilder
        ValueList.Append(csFormatting.GetSelectOption(0, m_MyTranslation("optNoneM"), (m_MySettings.ChartTemplateId = 0)))
        Dim MyTemplates As IChartTemplateCollection = ChartTemplateFactory.GetChartTemplateCollection(AppContext.GetUser)
        Dim Index As Integer = 0
        For Index = 0 To MyTemplates.Count - 1
            Dim MyTemplate As IChartTemplate = MyTemplates(Index)

            Dim strAttr As String = " saveLevel=""" & MyTemplate.ApplyTo & """ userId=""" & MyTemplate.CreatedBy & """"
            ValueList.Append(csFormatting.GetSelectOption(MyTemplate.Id, MyTemplate.Name, (MyTemplate.Id = m_MySettings.ChartTemplateId), strAttr))

            MyTemplate = Nothing
        Next

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
          If m_MySettings.UserSettings.ChartTemplateId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)
    End Sub

#End Region

#Region "SubPop"

    ''' <summary>
    ''' With AddDefault set, the -10 default option comes first, Value is forced to -10 and editing
    ''' is turned off. With a group, the group's collection is used, the label is replaced by the
    ''' lblAllInterviewEqual text and editing is also turned off.
    ''' </summary>
    Private Sub LoadSubPopulation(ByVal AddDefault As Boolean, Optional ByVal MyGroup As Group = Nothing)
        Dim MyItem As New LSWUItem(SUBPOPULATION_KEY, m_MyTranslation("lblSubPop") & ":", "cmbProfileSubPop")
        MyItem.IsDisplaying = m_MyRight.Analyse("SubPopulation").Visible
        MyItem.Value = m_MySettings.SubPopulationId
        MyItem.CanEdit = True

        'specific to calculation creation
        Dim ValueList As New Text.StringBuilder
        If AddDefault Then
            ValueList.Append(csFormatting.GetSelectOption(-10, m_MyTranslation("optDefault"), (m_MySettings.SubPopulationId = -10)))
            MyItem.Value = -10
            MyItem.CanEdit = False
        End If

        ' With no survey, the list holds only the default option (if one was added) or nothing at
        ' all, while Value still keeps whatever was set above.
        If Not IsNothing(m_MySurvey) Then
            Dim subpops As ISubPopulationCollection

            If IsNothing(MyGroup) Then
                subpops = SubPopulationFactory.GetCollection(m_MySurvey.Id, AppContext.GetUser, True)
            Else
                subpops = SubPopulationFactory.GetCollection(m_MySurvey.Id, MyGroup, True)
                MyItem.Name = m_MyTranslation("lblAllInterviewEqual")
                MyItem.CanEdit = False
            End If

            Dim MyPops As IEnumerator(Of ISubPopulation) = subpops.GetEnumerator
            While MyPops.MoveNext
                ' Sub-population names are passed through HtmlEncode before being placed as option
                ' text, because ToHTML inserts HtmlList into the page unchanged.
                ValueList.Append(csFormatting.GetSelectOption(MyPops.Current.Id, HttpUtility.HtmlEncode(MyPops.Current.Name), (MyPops.Current.Id = m_MySettings.SubPopulationId)))
            End While

        End If

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
          If m_MySettings.UserSettings.SubPopulationId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)
    End Sub

    ''' <summary>
    ''' Always group-based and always reads m_MySurvey.Id, so a survey must be set. The row is bound
    ''' to AllInterviewsSubPopulationId and has its own inherits check on the same property.
    ''' </summary>
    Private Sub LoadAllInterviewSubPopulation(ByVal AddDefault As Boolean, ByVal MyGroup As Group)
        Dim MyItem As New LSWUItem(ALL_INTERVIEWS_SUBPOPULATION_KEY, m_MyTranslation("lblAllInterviewEqual"), "cmbAllInterviews")
        MyItem.IsDisplaying = m_MyRight.Analyse("SubPopulation").Visible
        MyItem.Value = m_MySettings.AllInterviewsSubPopulationId

        'specific to calculation creation
        Dim ValueList As New Text.StringBuilder
        If AddDefault Then
            ValueList.Append(csFormatting.GetSelectOption(-10, m_MyTranslation("optDefault"), (m_MySettings.AllInterviewsSubPopulationId = -10)))
            MyItem.Value = -10
        End If

        Dim MyPops As IEnumerator(Of ISubPopulation) = SubPopulationFactory.GetCollection(m_MySurvey.Id, MyGroup, True).GetEnumerator
        While MyPops.MoveNext
            ValueList.Append(csFormatting.GetSelectOption(MyPops.Current.Id, HttpUtility.HtmlEncode(MyPops.Current.Name), (MyPops.Current.Id = m_MySettings.AllInterviewsSubPopulationId)))
        End While

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
           If m_MySettings.UserSettings.AllInterviewsSubPopulationId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)
    End Sub

    ''' <summary>
    ''' Lists the same group sub-populations as the row above but is bound to SubPopulationId under
    ''' the defaultSubPopulation key. The two rows can therefore select different entries from the
    ''' same list.
    ''' </summary>
    Private Sub LoadDefaultSubPopulation(ByVal AddDefault As Boolean, ByVal MyGroup As Group)
        Dim MyItem As New LSWUItem(DEFAULT_SUBPOPULATION_KEY, m_MyTranslation("lblSubPop") & ":", "cmbDefaultSubPop")
        MyItem.IsDisplaying = m_MyRight.Analyse("SubPopulation").Visible
        MyItem.Value = m_MySettings.SubPopulationId

        'specific to calculation creation
        Dim ValueList As New Text.StringBuilder
        If AddDefault Then
            ValueList.Append(csFormatting.GetSelectOption(-10, m_MyTranslation("optDefault"), (m_MySettings.SubPopulationId = -10)))
            MyItem.Value = -10
        End If

        Dim MyPops As IEnumerator(Of ISubPopulation) = SubPopulationFactory.GetCollection(m_MySurvey.Id, MyGroup, True).GetEnumerator
        While MyPops.MoveNext
            ValueList.Append(csFormatting.GetSelectOption(MyPops.Current.Id, HttpUtility.HtmlEncode(MyPops.Current.Name), (MyPops.Current.Id = m_MySettings.SubPopulationId)))
        End While

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
          If m_MySettings.UserSettings.SubPopulationId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)
    End Sub

#End Region

#Region "Weighting"

    ''' <summary>
    ''' Two output forms. Without a group it is a select list from the user's weightings, with the
    ''' matching WeightingId preselected. With a group, every weighting of the survey is written as
    ''' XML nodes into a temp file, the row becomes a checkbox list, and Value becomes
    ''' AllowedWeightingIds instead of WeightingId.
    ''' </summary>
    Private Sub LoadWeighting(ByVal AddDefault As Boolean, Optional ByVal MyGroup As Group = Nothing)
        Dim MyItem As New LSWUItem(WEIGHTING_KEY, m_MyTranslation("lblWeighting") & ":", "cmbProfileWeighting")
        MyItem.IsDisplaying = m_MyRight.Analyse("Weighting").Visible
        MyItem.Value = m_MySettings.WeightingId

        'specific to calculation creation
        Dim ValueList As New Text.StringBuilder

        If AddDefault Then
            MyItem.Value = -10
            ValueList.Append(csFormatting.GetSelectOption(-10, m_MyTranslation("optDefault"), (m_MySettings.WeightingId = -10)))
        End If

        If Not IsNothing(m_MySurvey) Then
            Dim weights As IWeightingCollection

            If IsNothing(MyGroup) Then
                weights = WeightingFactory.GetCollection(m_MySurvey.Id, AppContext.GetUser)
            Else
                weights = WeightingFactory.GetCollection(m_MySurvey.Id)
                ' The XML text is collected in the same StringBuilder that the plain option list
                ' would use. "<root>" is opened here and closed after the loop, only in the group
                ' form.
                ValueList.Append("<root>")
                MyItem.IsCheckBoxList = True
            End If

            Dim enuMe As IEnumerator(Of IWeighting) = weights.GetEnumerator
            While enuMe.MoveNext
                Dim MyWeight As IWeighting = enuMe.Current
                If IsNothing(MyGroup) Then
                    ValueList.Append(csFormatting.GetSelectOption(MyWeight.Id, MyWeight.Name, (MyWeight.Id = m_MySettings.WeightingId)))
                Else
                    ' In the group form the weighting equal to WeightingId gets an isD attribute
                    ' holding the translated "default" label, with its quotes escaped by a
                    ' backslash. All other weightings get an empty isD.
                    Dim _strIsD As String = " isD=""" & IIf(m_MySettings.WeightingId = MyWeight.Id, m_MyTranslation("optDefault").Replace("""", "\"""), String.Empty) & """"
                    ValueList.Append(mdUsefull.GetXmlNodeListAsString(MyWeight.Id, MyWeight.Name, 0, _strIsD))
                End If

                MyWeight = Nothing
            End While
        End If

        If Not IsNothing(MyGroup) Then
            ValueList.Append("</root>")
            ' XmlListPath is first a local temp file path used for writing. Further down it is
            ' overwritten with a URL to the same file, so the write must happen before that
            ' reassignment.
            MyItem.XmlListPath = AppContext.GetTempFile(".xml")
            Dim objWrite As New StreamWriter(MyItem.XmlListPath, False, System.Text.Encoding.UTF8)
            objWrite.Write(ValueList.ToString)
            objWrite.Close()
            ' DefaultText and AutoLoad = False are set only in the group form. In that form no
            ' HtmlList is set, and ToHTML renders the checkbox containers.
            MyItem.DefaultText = m_MyTranslation("MsgPleaseSelectWeighting").Replace("""", "\""")
            MyItem.AutoLoad = False
            MyItem.XmlListPath = "../../../" & AppContext.GetPathAsUrl(MyItem.XmlListPath)
            MyItem.Value = m_MySettings.AllowedWeightingIds

            ' In the weighting row the inherits comparison is done only in the group branch. The
            ' select-list form keeps IsInherits at True.
            If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
              If m_MySettings.UserSettings.WeightingId <> -9999 Then MyItem.IsInherits = False
            End If

        Else
            MyItem.HtmlList = ValueList.ToString
        End If
        m_arrItems.Add(MyItem)
    End Sub

#End Region

#Region "Universe"

    ''' <summary>
    ''' Universes come from the current user or from the group. Otherwise the list follows the same
    ''' pattern as the other select rows: an optional -10 default entry first, and a preselection by
    ''' UniverseId.
    ''' </summary>
    Private Sub LoadUniverse(ByVal AddDefault As Boolean, Optional ByVal MyGroup As Group = Nothing)

        Dim MyItem As New LSWUItem(UNIVERSE_KEY, m_MyTranslation("lblUniverse") & ":", "cmbProfileUniverse")
        MyItem.IsDisplaying = m_MyRight.Analyse("Universe").Visible
        MyItem.Value = m_MySettings.UniverseId

        'specific to calculation creation
        Dim ValueList As New Text.StringBuilder

        If AddDefault Then
            MyItem.Value = -10
            ValueList.Append(csFormatting.GetSelectOption(-10, m_MyTranslation("optDefault"), (m_MySettings.UniverseId = -10)))
        End If

        If Not IsNothing(m_MySurvey) Then
            Dim universes As IUniverseCollection

            If IsNothing(MyGroup) Then
                universes = UniverseFactoty.GetCollection(m_MySurvey.Id, AppContext.GetUser)
            Else
                universes = UniverseFactoty.GetCollection(m_MySurvey.Id, MyGroup)
            End If

            Dim enuMe As IEnumerator(Of IUniverse) = universes.GetEnumerator
            While enuMe.MoveNext
                ValueList.Append(csFormatting.GetSelectOption(enuMe.Current.Id, enuMe.Current.Name, (enuMe.Current.Id = m_MySettings.UniverseId)))
            End While
        End If

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
          If m_MySettings.UserSettings.UniverseId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)
    End Sub

#End Region

#Region "Level"

    ''' <summary>
    ''' Levels are listed for the survey's default language only, and no group variant exists.
    ''' </summary>
    Private Sub LoadLevel(ByVal AddDefault As Boolean)
        Dim MyItem As New LSWUItem(LEVEL_KEY, m_MyTranslation("lblLevel") & ":", "cmbProfileLevel")
        MyItem.IsDisplaying = m_MyRight.Analyse("Level").Visible
        MyItem.Value = m_MySettings.LevelId

        Dim ValueList As New Text.StringBuilder

        If AddDefault Then
            MyItem.Value = -10
            ValueList.Append(csFormatting.GetSelectOption(-10, m_MyTranslation("optDefault"), (m_MySettings.LevelId = -10)))
        End If

        'No need to handle group here
        'Because we are managed only by the survey / language
        'if level is differente for the language 
        'then we must manage level by language in the survey
        'and discard the level in the settings.
        If Not IsNothing(m_MySurvey) Then
            Dim MyLevels As ILoopLevelCollection = LoopLevelFactory.GetCollection(m_MySurvey.Id, m_MySurvey.DefaultLanguageId)
            Dim enuMe As IEnumerator(Of ILoopLevel) = MyLevels.GetEnumerator
            While enuMe.MoveNext
                ValueList.Append(csFormatting.GetSelectOption(enuMe.Current.Id, enuMe.Current.Caption, (enuMe.Current.Id = m_MySettings.LevelId)))
            End While

        End If

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
          If m_MySettings.UserSettings.LevelId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)

    End Sub

#End Region

#Region "Waves"

    ''' <summary>
    ''' Value and IsDisplaying are set before the right check, but when the Waves right is not
    ''' visible the method exits before m_arrItems.Add. In that case no waves row is produced at
    ''' all.
    ''' </summary>
    Private Sub LoadWaves(ByVal AddDefault As Boolean, Optional ByVal MyGroup As Group = Nothing)
        Dim CanAddWave As Boolean = True

        If Not m_MyRight.Analyse("Waves").Visible Then CanAddWave = False

        Dim MyItem As New LSWUItem(WAVES_KEY, m_MyTranslation("lblWaves") & ":", WAVES_KEY)
        MyItem.Value = m_MySettings.WaveIds
        MyItem.IsCheckBoxList = True
        MyItem.IsDisplaying = CanAddWave
        If Not CanAddWave Then Exit Sub

        Dim MyWaves As IWaveCollection
        ' Without a group the wave list is derived from the current settings object. With a group,
        ' all waves of the survey are listed.
        If IsNothing(MyGroup) Then
            MyWaves = WaveFactory.GetCollection(m_MySettings)
        Else
            MyWaves = WaveFactory.GetCollection(m_MySurvey.Id)
        End If

        Dim ValueList As String = "<root>"

        Dim Index As Integer = 0
        For Index = 0 To MyWaves.Count - 1
            Dim MyWave As IWave = MyWaves(Index)
            ' Each wave node carries its interview count and a fixed isV="-1" attribute in
            ' addition to its id and name.
            Dim strAttr As String = " count=""" & MyWave.InterviewCount & """ isV=""-1"""
            ValueList &= mdUsefull.GetXmlNodeListAsString(MyWave.Id, MyWave.Name, 0, strAttr)
            MyWave = Nothing
        Next

        ValueList &= "</root>"
        MyItem.XmlListPath = AppContext.GetTempFile(".xml")
        Dim objWrite As New StreamWriter(MyItem.XmlListPath, False, System.Text.Encoding.UTF8)
        objWrite.Write(ValueList)
        objWrite.Close()
        ' The group form shows a "please select" text and sets AutoLoad to False. The other form
        ' shows the "none" text and keeps AutoLoad at True.
        If Not IsNothing(MyGroup) Then
            MyItem.DefaultText = m_MyTranslation("MsgPleaseSelectWave")
            MyItem.AutoLoad = False
        Else
            MyItem.DefaultText = m_MyTranslation("optNoneF")
        End If

        MyItem.AllText = m_MyTranslation("optAllWaves")
        MyItem.XmlListPath = "../../../" & AppContext.GetPathAsUrl(MyItem.XmlListPath)

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
            ' WaveIds is a string, so it is compared with the text "-9999" rather than with a
            ' number.
            If m_MySettings.UserSettings.WaveIds <> (-9999).ToString Then MyItem.IsInherits = False
        End If

        m_arrItems.Add(MyItem)
    End Sub

#End Region

#Region "Packages"

    ''' <summary>
    ''' Entry -1 with the txtPackageDefault label is always first and is never marked selected. A
    ''' package whose Id is also -1 is skipped, so that value appears only once. If PackageId
    ''' matches no other package, the browser falls back to the first entry.
    ''' </summary>
    Private Sub LoadPackages()
        Dim MyItem As New LSWUItem(PACKAGE_KEY, m_MyTranslation("lblPackage") & ":", "cmbPackage")
        MyItem.IsDisplaying = True
        MyItem.Value = m_MySettings.PackageId
        Dim ValueList As New Text.StringBuilder
        ValueList.Append(csFormatting.GetSelectOption(-1, m_MyTranslation("txtPackageDefault"), False))
        Dim MyPacks As IEnumerator(Of ISurveyPackage) = SurveyPackageFactory.GetCollection(m_MySurvey.Id).GetEnumerator
        While MyPacks.MoveNext
            Dim pack As ISurveyPackage = MyPacks.Current
            If pack.Id <> -1 Then
                ValueList.Append(csFormatting.GetSelectOption(pack.Id, pack.Name, (m_MySettings.PackageId = pack.Id)))
            End If
            pack = Nothing
        End While

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
            If m_MySettings.UserSettings.PackageId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)
    End Sub

#End Region

#Region "Scenarios"

    ''' <summary>
    ''' Scenarios are always a checkbox list backed by a temp XML file with no extra attributes.
    ''' Value is the stored Scenarios string, and the inherits test compares that string with
    ''' "-9999".
    ''' </summary>
    Private Sub LoadScenarios()
        Dim MyItem As New LSWUItem(SCENARIOS_KEY, "Scenarios:", SCENARIOS_KEY)
        MyItem.Value = m_MySettings.Scenarios
        MyItem.IsCheckBoxList = True
        MyItem.IsDisplaying = True

        Dim MyScenarios As IScenarioCollection = ScenarioFactory.GetCollection(m_MySurvey.Id)

        Dim ValueList As String = "<root>"

        Dim Index As Integer = 0
        For Index = 0 To MyScenarios.Count - 1
            Dim MyScenario As IScenario = MyScenarios(Index)
            ValueList &= mdUsefull.GetXmlNodeListAsString(MyScenario.Id, MyScenario.Name, 0, "")
            MyScenario = Nothing
        Next

        ValueList &= "</root>"
        MyItem.XmlListPath = AppContext.GetTempFile(".xml")
        Dim objWrite As New StreamWriter(MyItem.XmlListPath, False, System.Text.Encoding.UTF8)
        objWrite.Write(ValueList)
        objWrite.Close()
        MyItem.DefaultText = m_MyTranslation("optNone")
        MyItem.AllText = "All scenarios"

        MyItem.XmlListPath = "../../../" & AppContext.GetPathAsUrl(MyItem.XmlListPath)

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
            If m_MySettings.UserSettings.Scenarios <> (-9999).ToString Then MyItem.IsInherits = False
        End If

        m_arrItems.Add(MyItem)
    End Sub

#End Region

#Region "Languages"

    ''' <summary>
    ''' Only languages whose Visible flag is set are listed. A LanguageId that points to a hidden
    ''' language leaves no option preselected.
    ''' </summary>
    Private Sub LoadLanguages()
        Dim MyItem As New LSWUItem(LANGUAGE_KEY, m_MyTranslation("lblLanguage"), "cmbLanguage")
        MyItem.IsDisplaying = True
        MyItem.Value = m_MySettings.LanguageId
        Dim ValueList As New Text.StringBuilder
        Dim MyLangs As IEnumerator(Of ISurveyLanguage) = m_MySurvey.Languages.GetEnumerator
        While MyLangs.MoveNext
            Dim lang As ISurveyLanguage = MyLangs.Current
            If lang.Visible Then
                ValueList.Append(csFormatting.GetSelectOption(lang.Id, lang.Name, (lang.Id = m_MySettings.LanguageId)))
                lang = Nothing
            End If
        End While

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
            If m_MySettings.UserSettings.LanguageId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        m_arrItems.Add(MyItem)

    End Sub

#End Region

    ''' <summary>
    ''' The stored LoadingOptions text is parsed by the portfolio factory, and only its
    ''' "XTabSettings" entry is shown here. It is offered as the two loading types, Dynamic and
    ''' Static.
    ''' </summary>
    Private Sub LoadLoadingOptions()

        Dim LoadingOptions As Analysis.UserData.IPortfolioItemLoadingOptions =
            Analysis.UserData.PortfolioFactory.GetPortfolioItemLoadingOptions(m_MySettings.LoadingOptions)

        Dim MyItem As New LSWUItem(LOADING_OPTIONS_SETTINGS, m_MyTranslation("lblPortfolioSettingsAndCalcs"), "cmbLoadOptsSettings")

        MyItem.IsDisplaying = True

        MyItem.Value = LoadingOptions("XTabSettings")

        Dim LoadOptsList As New Text.StringBuilder

        LoadOptsList.Append(csFormatting.GetSelectOption(Analysis.UserData.ePortfolioItemLoadingType.Dynamic, m_MyTranslation("optLoadingOptionsDynamic"),
                                                         (LoadingOptions("XTabSettings") = Analysis.UserData.ePortfolioItemLoadingType.Dynamic)))

        LoadOptsList.Append(csFormatting.GetSelectOption(Analysis.UserData.ePortfolioItemLoadingType.Static, m_MyTranslation("optLoadingOptionsStatic"),
                                                         (LoadingOptions("XTabSettings") = Analysis.UserData.ePortfolioItemLoadingType.Static)))

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then

            ' LoadingOptions is compared as text with "-9999", the same way as WaveIds and
            ' Scenarios.
            If m_MySettings.UserSettings.LoadingOptions <> (-9999).ToString Then MyItem.IsInherits = False

        End If

        MyItem.HtmlList = LoadOptsList.ToString

        m_arrItems.Add(MyItem)

    End Sub


#Region "QuestionsFilterTrigger"

    Private Sub LoadNotAllowedQuestions(ByVal MyGroup As Group)
        'In an standard group, 
        'administrator cannot set the "Not allowed question" settings
        'check if user is allowed

        Dim valueList1 As String = csFormatting.GetSelectOption(-1, m_MyTranslation("optNoneF"), False)
        ' All three lists start from the same -1 "none" option and then grow separately, because
        ' each compares the profile id against a different stored setting.
        Dim valueList2 As String = valueList1
        Dim valueList3 As String = valueList1

        ' Only profiles whose owner passes Contains for this entity are offered, so the lists
        ' depend on the current user's administered users.
        Dim userEntity As New SyvonixUsers.AdministrateEntity(AppContext.GetUserId)

        ' Lists the survey's non-deleted profiles, joined with their owners' user names and
        ' ordered by profile name.
        Dim strSql As String = "SELECT AV_Survey_Profiles.*, AV_Users.UserName FROM AV_Survey_Profiles INNER JOIN AV_Users ON AV_Survey_Profiles.UserId = AV_Users.UserId" _
                               & " WHERE(((AV_Survey_Profiles.SurveyId) = " & m_MySurvey.Id & ") And ((AV_Survey_Profiles.isDeleted) = 0))" _
                               & " ORDER BY AV_Survey_Profiles.SurveyProfileName;"

        Dim myReader As IDataReader = QueryFactory.GetQuery.GetReader(strSql)
        ' If no reader is returned, all three lists keep only the "none" option and the rows are
        ' still built.
        If Not IsNothing(myReader) Then
            While myReader.Read
                If userEntity.Contains(CInt(myReader("UserId")), AdministrateEntity.eEntityType.User) Then
                    ' The option text is the profile name followed by the owner's name in
                    ' parentheses, for example "Main(jsmith)". The same profile id appears in all
                    ' three lists.
                    valueList1 &= csFormatting.GetSelectOption(myReader("SurveyProfileId"), myReader("SurveyProfileName") & "(" & myReader("UserName") & ")", (myReader("SurveyProfileId") = m_MySettings.FiltredQuestionsInRow))
                    valueList2 &= csFormatting.GetSelectOption(myReader("SurveyProfileId"), myReader("SurveyProfileName") & "(" & myReader("UserName") & ")", (myReader("SurveyProfileId") = m_MySettings.FiltredQuestionsInColumn))
                    valueList3 &= csFormatting.GetSelectOption(myReader("SurveyProfileId"), myReader("SurveyProfileName") & "(" & myReader("UserName") & ")", (myReader("SurveyProfileId") = m_MySettings.FiltredQuestionsInEdge))
                End If
            End While
            myReader.Close()
        End If

        ' notAllowedQInRowMode
        Dim MyItem1 As New LSWUItem(FILTRED_QUESTION_IN_ROW_MODE_KEY, m_MyTranslation("lblNotAllowedQuestionsInRow"), "cmbNotAllowedQInRowMode")
        ' Each mode row offers the Include and Exclude values of eFiltredQuestionsMode. It is
        ' preselected by the matching mode setting, FiltredQuestionsInRowMode, ColMode or
        ' EdgeMode.
        MyItem1.IsDisplaying = True
        MyItem1.Value = m_MySettings.FiltredQuestionsInRowMode
        MyItem1.HtmlList = csFormatting.GetSelectOption(eFiltredQuestionsMode.Include, m_MyTranslation("optExcludeQuestionsFromSelectedProfile"), m_MySettings.FiltredQuestionsInRowMode = eFiltredQuestionsMode.Include, "") _
            & csFormatting.GetSelectOption(eFiltredQuestionsMode.Exclude, m_MyTranslation("optExcludeAllQuestionsExceptTheSelection"), m_MySettings.FiltredQuestionsInRowMode = eFiltredQuestionsMode.Exclude, "")

        'notAllowedQInRow
        Dim MyItem2 As New LSWUItem(FILTRED_QUESTION_IN_ROW_KEY, "&nbsp;", "cmbNotAllowedQInRow")
        ' The profile rows use "&nbsp;" as their label, so they show no caption of their own under
        ' the mode row before them.
        MyItem2.IsDisplaying = True
        MyItem2.Value = m_MySettings.FiltredQuestionsInRow
        MyItem2.HtmlList = valueList1

        'notAllowedQInColMode
        Dim MyItem3 As New LSWUItem(FILTRED_QUESTION_IN_COL_MODE_KEY, m_MyTranslation("lblNotAllowedQuestionsInCol"), "cmbNotAllowedQInColMode")
        MyItem3.IsDisplaying = True
        MyItem3.Value = m_MySettings.FiltredQuestionsInColMode
        MyItem3.HtmlList = csFormatting.GetSelectOption(eFiltredQuestionsMode.Include, m_MyTranslation("optExcludeQuestionsFromSelectedProfile"), m_MySettings.FiltredQuestionsInColMode = eFiltredQuestionsMode.Include, "") _
            & csFormatting.GetSelectOption(eFiltredQuestionsMode.Exclude, m_MyTranslation("optExcludeAllQuestionsExceptTheSelection"), m_MySettings.FiltredQuestionsInColMode = eFiltredQuestionsMode.Exclude, "")

        'notAllowedQInCol
        Dim MyItem4 As New LSWUItem(FILTRED_QUESTION_IN_COL_KEY, "&nbsp;", "cmbNotAllowedQInCol")
        MyItem4.IsDisplaying = True
        MyItem4.Value = m_MySettings.FiltredQuestionsInColumn
        MyItem4.HtmlList = valueList2

        'notAllowedQInEdgeMode
        Dim MyItem5 As New LSWUItem(FILTRED_QUESTION_IN_EDGE_MODE_KEY, m_MyTranslation("lblNotAllowedQuestionsInEdge"), "cmbNotAllowedQInEdgeMode")
        MyItem5.IsDisplaying = True
        MyItem5.Value = m_MySettings.FiltredQuestionsInEdgeMode
        MyItem5.HtmlList = csFormatting.GetSelectOption(eFiltredQuestionsMode.Include, m_MyTranslation("optExcludeQuestionsFromSelectedProfile"), m_MySettings.FiltredQuestionsInEdgeMode = eFiltredQuestionsMode.Include, "") _
            & csFormatting.GetSelectOption(eFiltredQuestionsMode.Exclude, m_MyTranslation("optExcludeAllQuestionsExceptTheSelection"), m_MySettings.FiltredQuestionsInEdgeMode = eFiltredQuestionsMode.Exclude, "")

        'notAllowedQInEdge
        Dim MyItem6 As New LSWUItem(FILTRED_QUESTION_IN_EDGE_KEY, "&nbsp;", "cmbNotAllowedQInEdge")
        MyItem6.IsDisplaying = True
        MyItem6.Value = m_MySettings.FiltredQuestionsInEdge
        MyItem6.HtmlList = valueList3

        ' Each of the six rows is checked on its own against its own UserSettings property, so one
        ' axis can inherit while another does not.
        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
            If m_MySettings.UserSettings.FiltredQuestionsInRowMode <> -9999 Then MyItem1.IsInherits = False
            If m_MySettings.UserSettings.FiltredQuestionsInRow <> -9999 Then MyItem2.IsInherits = False

            If m_MySettings.UserSettings.FiltredQuestionsInColMode <> -9999 Then MyItem3.IsInherits = False
            If m_MySettings.UserSettings.FiltredQuestionsInColumn <> -9999 Then MyItem4.IsInherits = False

            If m_MySettings.UserSettings.FiltredQuestionsInEdgeMode <> -9999 Then MyItem5.IsInherits = False
            If m_MySettings.UserSettings.FiltredQuestionsInEdge <> -9999 Then MyItem6.IsInherits = False
        End If

        ' The add order places each mode row directly before its profile row, for rows, then
        ' columns, then edge.
        m_arrItems.Add(MyItem1)
        m_arrItems.Add(MyItem2)
        m_arrItems.Add(MyItem3)
        m_arrItems.Add(MyItem4)
        m_arrItems.Add(MyItem5)
        m_arrItems.Add(MyItem6)
    End Sub

#End Region

#Region "DefaultQuestions"

    ''' <summary>
    ''' Uses the same profile query and owner filter as LoadNotAllowedQuestions, but builds only
    ''' three rows (rows, columns, edge) with no mode rows. Each row is preselected from its
    ''' DefaultQuestionsIn setting.
    ''' </summary>
    Private Sub LoadDefaultQuestions(ByVal MyGroup As Group)

        Dim valueList1 As String = csFormatting.GetSelectOption(-1, m_MyTranslation("optNoneF"), False)
        Dim valueList2 As String = valueList1
        Dim valueList3 As String = valueList1

        Dim userEntity As New SyvonixUsers.AdministrateEntity(AppContext.GetUserId)

        Dim strSql As String = "SELECT AV_Survey_Profiles.*, AV_Users.UserName FROM AV_Survey_Profiles INNER JOIN AV_Users ON AV_Survey_Profiles.UserId = AV_Users.UserId" _
                               & " WHERE(((AV_Survey_Profiles.SurveyId) = " & m_MySurvey.Id & ") And ((AV_Survey_Profiles.isDeleted) = 0))" _
                               & " ORDER BY AV_Survey_Profiles.SurveyProfileName;"

        Dim myReader As IDataReader = QueryFactory.GetQuery.GetReader(strSql)
        ' Without a reader, each default-question row offers only the -1 "none" entry.
        If Not IsNothing(myReader) Then
            While myReader.Read
                If userEntity.Contains(CInt(myReader("UserId")), AdministrateEntity.eEntityType.User) Then
                    valueList1 &= csFormatting.GetSelectOption(myReader("SurveyProfileId"), myReader("SurveyProfileName") & "(" & myReader("UserName") & ")", (myReader("SurveyProfileId") = m_MySettings.DefaultQuestionsInRow))
                    valueList2 &= csFormatting.GetSelectOption(myReader("SurveyProfileId"), myReader("SurveyProfileName") & "(" & myReader("UserName") & ")", (myReader("SurveyProfileId") = m_MySettings.DefaultQuestionsInColumn))
                    valueList3 &= csFormatting.GetSelectOption(myReader("SurveyProfileId"), myReader("SurveyProfileName") & "(" & myReader("UserName") & ")", (myReader("SurveyProfileId") = m_MySettings.DefaultQuestionsInEdge))
                End If
            End While
            myReader.Close()
        End If

        '*****defaultQInRow****
        Dim MyItem1 As New LSWUItem(DEFAULT_QUESTION_IN_ROW_KEY, m_MyTranslation("lblDefaultQuestionsInRow"), "cmbDefaultQInRow")
        MyItem1.IsDisplaying = True
        MyItem1.Value = m_MySettings.DefaultQuestionsInRow
        MyItem1.HtmlList = valueList1

        '*****defaultQInCol****
        Dim MyItem2 As New LSWUItem(DEFAULT_QUESTION_IN_COLUMN_KEY, m_MyTranslation("lblDefaultQuestionsInColumn"), "cmbDefaultQInCol")
        MyItem2.IsDisplaying = True
        MyItem2.Value = m_MySettings.DefaultQuestionsInColumn
        MyItem2.HtmlList = valueList2

        '****defaultQInEdge****
        Dim MyItem3 As New LSWUItem(DEFAULT_QUESTION_IN_EDGE_KEY, m_MyTranslation("lblDefaultQuestionsInEdge"), "cmbDefaultQInEdge")
        MyItem3.IsDisplaying = True
        MyItem3.Value = m_MySettings.DefaultQuestionsInEdge
        MyItem3.HtmlList = valueList3

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
            If m_MySettings.UserSettings.DefaultQuestionsInRow <> -9999 Then MyItem1.IsInherits = False

            If m_MySettings.UserSettings.DefaultQuestionsInColumn <> -9999 Then MyItem2.IsInherits = False

            If m_MySettings.UserSettings.DefaultQuestionsInEdge <> -9999 Then MyItem3.IsInherits = False
        End If

        m_arrItems.Add(MyItem1)
        m_arrItems.Add(MyItem2)
        m_arrItems.Add(MyItem3)
    End Sub

#End Region

#Region "Settings"

    ''' <summary>
    ''' Settings are listed for the current user, or for a group when one is passed. Each option
    ''' carries ApplyTo and UserId attributes. With ForProfileWindow set, HtmlFormat wraps the
    ''' select in a toolbar table.
    ''' </summary>
    Private Sub LoadSettings(ByVal ForProfileWindow As Boolean, Optional ByVal MyGroup As Group = Nothing)
        Dim MyItem As New LSWUItem(SETTINGS_KEY, m_MyTranslation("lblSettings") & ":", "cmbProfileSettings")
        MyItem.IsDisplaying = m_MyRight.Analyse("Settings").Visible
        MyItem.Value = m_MySettings.SettingsId

        Dim ValueList As New Text.StringBuilder
        Dim MySettings As IXTabSettingsCollection = Nothing
        If IsNothing(MyGroup) Then
            MySettings = XTabSettingsFactory.GetCollection(AppContext.GetUser)
        Else
            MySettings = XTabSettingsFactory.GetCollection(MyGroup)
        End If

        Dim enuMe As IEnumerator(Of IXTabSettings) = MySettings.GetEnumerator

        While enuMe.MoveNext
            ValueList.Append(csFormatting.GetSelectOption(enuMe.Current.Id, enuMe.Current.Name, (enuMe.Current.Id = m_MySettings.SettingsId),
                                                          " ApplyTo=""" & enuMe.Current.ApplyTo & """" & " UserId=""" & enuMe.Current.CreatedBy & """"))
        End While

        If m_AddInheritsCheckBox And Not (IsNothing(m_MySettings.UserSettings)) Then
            If m_MySettings.UserSettings.SettingsId <> -9999 Then MyItem.IsInherits = False
        End If

        MyItem.HtmlList = ValueList.ToString
        If ForProfileWindow Then
            Dim displayRemove As String = String.Empty
            ' At the VIEWING level every toolbar button gets "display:none". The select itself
            ' still renders in the first cell.
            If m_MyRight.Analyse("Settings").Level = Right.eLevel.VIEWING Then displayRemove = "display:none"

            ' ToHTML passes this text to String.Format, and {0} in the first cell is where the
            ' select goes. Any literal brace added to this template, or arriving through the
            ' translated texts, is read as a format item.
            Dim strHtml As String = "<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td class=""WinFormCaption"" width=""50%"">{0}</td><td class=""WinFormCaption"">&nbsp;</td>" _
                                      & "<td style=""" & displayRemove & """ class=""FlatButton"" align=""center"" valign=""center"" title=""" & m_MyTranslation("ttCmdNew") & """ onclick=""addSettings();""  onmouseout=""this.className='FlatButton';"" onmouseover=""this.className='FlatButtonOver';""><img src=""../../../Styles/Images/Icon16x/New.png""></td>" _
                                      & "<td id=""cmdRenameSettings"" style=""" & displayRemove & """ class=""FlatButton"" align=""center"" valign=""center"" title=""" & m_MyTranslation("ttCmdRename") & """ onclick=""renameSettings();""  onmouseout=""this.className='FlatButton';"" onmouseover=""this.className='FlatButtonOver';""><img src=""../../../Styles/Images/Icon16x/Rename.png""></td>" _
                                      & "<td id=""cmdSaveSettings"" style=""" & displayRemove & """ class=""FlatButton"" align=""center"" valign=""center"" title=""" & m_MyTranslation("ttCmdSave") & """ onclick=""saveSettings();""  onmouseout=""this.className='FlatButton';"" onmouseover=""this.className='FlatButtonOver';""><img src=""../../../Styles/Images/Icon16x/Save.png""></td>" _
                                      & "<td style=""" & displayRemove & """ id=""cmdApplyTo"" class=""FlatButtonOver"" align=""center""" _
                                      & vbTab & "title=""" & m_MyTranslation("mnuSaveLevelAll") & """ valign=""center""><img src=""../../../Styles/Images/Icon16x/SaveForAll.png""></td>" _
                                      & "<td id=""cmdApplyToSubMenu"" onclick=""popupMenuApplyTo();"" class=""FlatButton"" style=""font-family:Webdings;font-size:7pt;" & displayRemove & """ width=""1px"" onmouseout=""this.className='FlatButton';"" onmouseover=""this.className='FlatButtonOver';"" valign=""bottom"">6</td>" _
                                      & "<td style=""" & displayRemove & """ id=""cmdIsDefault""  class=""FlatButtonOver"" align=""center"" title=""" & m_MyTranslation("ttCmdSetAsDefault") & """ onclick=""setSettingsAsDefault();"" valign=""center""><img src=""../../../Styles/Images/Icon16x/SetAsDefault.png""></td>" _
                                      & "<td id=""cmdRemoveSettings"" style=""" & displayRemove & """ class=""FlatButton"" align=""center"" valign=""center""  title=""" & m_MyTranslation("ttCmdDelete") & """ onclick=""deleteSettings();""  onmouseout=""this.className='FlatButton';"" onmouseover=""this.className='FlatButtonOver';""><img src=""../../../Styles/Images/Icon16x/Clear.png""></td>" _
                                      & "<td style=""" & displayRemove & """ class=""WinFormCaption"" style=""padding-left:5px""><input class=""WinFormCaption"" style=""width:90px;"" type=""button"" onclick=""popupSettings();"" value=""" & m_MyTranslation("cmdSetting") & """></td>" _
                                      & "</tr></table>"
            MyItem.HtmlFormat = strHtml
        End If

        ' The settings row is added whether or not the toolbar wrapper was applied.
        m_arrItems.Add(MyItem)

    End Sub

#End Region

#Region "Sub Class"

    ''' <summary>
    ''' Data holder for one row of the form. Load methods fill either HtmlList (a select row) or
    ''' XmlListPath with IsCheckBoxList (a checkbox row). Display and Edit turn the boolean flags
    ''' into inline style text, and ToHTML renders the control.
    ''' </summary>
    Public Class LSWUItem

        Private m_strId As String = String.Empty
        Private m_strHTMLCtrlId As String = String.Empty
        Private m_IsDisplay As Boolean = False
        Private m_IsCanEdit As Boolean = False
        Private m_IsCheckBoxList As Boolean = False
        Private m_strHTMLList As String = String.Empty
        Private m_strName As String = String.Empty
        Private m_strValue As String = String.Empty
        Private m_strDefaultText As String = String.Empty
        Private m_strAllText As String = String.Empty
        Private m_strXmlPath As String = String.Empty
        ''' <summary>
        ''' Defaults: AutoLoad and IsInherits start True, and HtmlFormat "{0}" makes ToHTML return
        ''' its markup unwrapped unless a loader sets a wrapper.
        ''' </summary>
        Private m_isAutoLoad As Boolean = True
        Private m_isInherits As Boolean = True
        Private m_strHTMLFormat As String = "{0}"


        ''' <summary>
        ''' Only the Id, label and element id are set here. Every other property keeps its field
        ''' default until a loader sets it.
        ''' </summary>
        Public Sub New(ByVal Id As String, ByVal Name As String, ByVal HtmlCtrlId As String)
            m_strId = Id
            m_strName = Name
            m_strHTMLCtrlId = HtmlCtrlId
        End Sub

        Public Property Id() As String
            Set(ByVal value As String)
                m_strId = value
            End Set
            Get
                Return m_strId
            End Get
        End Property

        Public Property Name() As String
            Set(ByVal value As String)
                m_strName = value
            End Set
            Get
                Return m_strName
            End Get
        End Property

        Public Property IsDisplaying() As Boolean
            Set(ByVal value As Boolean)
                m_IsDisplay = value
            End Set
            Get
                Return m_IsDisplay
            End Get
        End Property

        ''' <summary>
        ''' Returns the inline style fragment: empty when the row is shown, "display:none" when it
        ''' is hidden.
        ''' </summary>
        Public ReadOnly Property Display() As String
            Get
                Return IIf(m_IsDisplay, String.Empty, "display:none")
            End Get
        End Property

        Public Property IsCheckBoxList() As Boolean
            Set(ByVal value As Boolean)
                m_IsCheckBoxList = value
            End Set
            Get
                Return m_IsCheckBoxList
            End Get
        End Property

        Public Property CanEdit() As Boolean
            Set(ByVal value As Boolean)
                m_IsCanEdit = value
            End Set
            Get
                Return m_IsCanEdit
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as Display, driven by CanEdit instead.
        ''' </summary>
        Public ReadOnly Property Edit() As String
            Get
                Return IIf(m_IsCanEdit, String.Empty, "display:none")
            End Get
        End Property

        ''' <summary>
        ''' Value is stored as text. Loaders assign numbers, which are converted, so -10 becomes
        ''' "-10" and the -9999 checks never touch this field.
        ''' </summary>
        Public Property Value() As String
            Set(ByVal value As String)
                m_strValue = value
            End Set
            Get
                Return m_strValue
            End Get
        End Property

        Public Property HtmlList() As String
            Set(ByVal value As String)
                m_strHTMLList = value
            End Set
            Get
                Return m_strHTMLList
            End Get
        End Property

        Public Property HtmlCtrlId() As String
            Set(ByVal value As String)
                m_strHTMLCtrlId = value
            End Set
            Get
                Return m_strHTMLCtrlId
            End Get
        End Property

        Public Property DefaultText() As String
            Set(ByVal value As String)
                m_strDefaultText = value
            End Set
            Get
                Return m_strDefaultText
            End Get
        End Property

        Public Property AllText() As String
            Set(ByVal value As String)
                m_strAllText = value
            End Set
            Get
                Return m_strAllText
            End Get
        End Property

        ''' <summary>
        ''' Holds a local file path while the XML is written, then the page-relative URL that the
        ''' loader assigns afterwards.
        ''' </summary>
        Public Property XmlListPath() As String
            Set(ByVal value As String)
                m_strXmlPath = value
            End Set
            Get
                Return m_strXmlPath
            End Get
        End Property

        Public Property AutoLoad() As Boolean
            Set(ByVal value As Boolean)
                m_isAutoLoad = value
            End Set
            Get
                Return m_isAutoLoad
            End Get
        End Property

        Public Property IsInherits() As Boolean
            Get
                Return m_isInherits
            End Get
            Set(ByVal value As Boolean)
                m_isInherits = value
            End Set
        End Property

        Public Property HtmlFormat() As String
            Set(ByVal value As String)
                m_strHTMLFormat = value
            End Set
            Get
                Return m_strHTMLFormat
            End Get
        End Property

        ''' <summary>
        ''' Select rows get four handlers that all call into LSWUCtrl[Id]. For example, Id "level"
        ''' gives onchange="LSWUCtrl['level']._setValue(this);". Checkbox rows render two empty divs
        ''' named Id + "Container" and Id + "Roll". Their entries are not in this markup; the
        ''' loaders that set IsCheckBoxList put them in the XML file behind XmlListPath instead.
        ''' </summary>
        Public Function ToHTML() As String
            Dim strHtml As String = String.Empty
            If Not IsCheckBoxList Then
                Dim OnChangeEvent As String = String.Format(" {0}=""LSWUCtrl['{1}'].{2}(this);"" ", "onchange", Id, "_setValue")

                'Debute de bidouille Drag and Drop
                Dim OnMouseUpEvent As String = String.Format(" {0}=""LSWUCtrl['{1}'].{2}(this);"" ", "onmouseup", Id, "_drop")
                Dim OnMouseOverEvent As String = String.Format(" {0}=""LSWUCtrl['{1}'].{2}(this);"" ", "onmouseover", Id, "_mouseover")
                Dim OnMouseOutEvent As String = String.Format(" {0}=""LSWUCtrl['{1}'].{2}(this);"" ", "onmouseout", Id, "_mouseout")
                ' The select element's id is HtmlCtrlId, not Id, while the handlers use Id.
                ' HtmlList is inserted unchanged, so any option text must already be encoded by
                ' the loader.
                strHtml = "<select class=""WinFormCaption"" " & OnChangeEvent & OnMouseUpEvent & OnMouseOverEvent & OnMouseOutEvent & " id=""" & HtmlCtrlId & """ style=""width:98%;"">" & HtmlList & "</select>"
            Else
                strHtml = "<div class=""WinFormCaption"" id=""" & Id & "Container"" ></div>" _
                & "<div id=""" & Id & "Roll"" style=""position:absolute;z-index:1000;width:100%""></div>"
            End If

            ' The result is passed through HtmlFormat, so a settings row with the toolbar template
            ' gets its select placed in the first cell of that table.
            Return String.Format(m_strHTMLFormat, strHtml)
        End Function

        ''' <summary>
        ''' Returns " checked" with a leading space so it can be placed straight inside an input
        ''' tag. The result is empty once a loader has cleared IsInherits.
        ''' </summary>
        Public Function GetInheritsHTMLValue() As String
          If m_isInherits Then
            Return " checked"
          Else
            Return String.Empty
          End If
        End Function
    End Class

#End Region


End Class
