''' <summary>
''' Prepares the survey selection page: it builds the context menu script, logs an open-survey
''' event, reads the chosen package and stores the question collection in the web cache under
''' TvwMain. Page_Load sets the menu script prefix before CreateContextualMenu appends to it. The
''' menu content depends on the current user's rights.
''' </summary>
Public Class SelSurveys
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_strContextualMenu As String = String.Empty
    ''' <summary>
    ''' Stays 0 when the query string has no PackageId.
    ''' </summary>
    Protected m_nPackageId As Integer = 0
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Page.EnableViewState = False

        'create contexl menu   
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        CreateContextualMenu()

        'Trace open survey
        If CInt(Request("SurveyId")) <> 0 Then
            ' Reached only for a nonzero SurveyId; a missing one converts to 0 and is not logged,
            ' while a non-numeric one throws.
            mdUsefull.TraceInReport(csReportEvent.eEventType.OpenSurvey, CInt(Request("SurveyId")), 0, 0, 0)
        End If

        'Récupère l'Id du package sélectionné dans la requette
        If Request.QueryString("PackageId") <> "" Then
            ' Read from the query string only, so a posted PackageId is ignored.
            m_nPackageId = CInt(Request.QueryString("PackageId"))
        End If

        ' Refreshed on every load with the collection QuestionFactory returns.
        SyvonixCommon.WebCache.SetValue("TvwMain", SyvonixSurvey.QuestionFactory.GetCollection)
    End Sub

    ''' <summary>
    ''' The main menu holds Open/Close and the Send to submenu; a second menu for open questions is
    ''' added only when OpenResponses is visible.
    ''' </summary>
    Private Sub CreateContextualMenu()
        Dim menu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuMain", "mnuMain")
        menu.MenuBarName = "MyContextMenu"

        menu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuOpen", m_MyTranslation("mnuOpenClose")))
        menu("mnuOpen").Action = "openClose"

        menu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        Dim mnuSendTo As csJSMenu
        Dim Right As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight

        mnuSendTo = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuSendTo", m_MyTranslation("mnuSendTo"))
        mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToRows", m_MyTranslation("mnuRows")))
        mnuSendTo("mnuSendToRows").Action = "sendToRows"

        If Right.Analyse("ProfileColumns").Visible Then
            mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToCols", m_MyTranslation("mnuCols")))
            mnuSendTo("mnuSendToCols").Action = "sendToCols"

            ' Nested so edges appear only when columns are also allowed.
            If Right.Analyse("ProfileEdges").Visible Then
                mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToEdges", m_MyTranslation("mnuEdges")))
                mnuSendTo("mnuSendToEdges").Action = "sendToEdges"
            End If
        End If

        ' The separator is added only when at least one item follows it; Or evaluates both right
        ' lookups.
        If Right.Analyse("MyView").Visible Or Right.Analyse("Profiles").Visible Then
            mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        End If

        If Right.Analyse("MyView").Visible Then
            mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToMyView", m_MyTranslation("mnuSendToMyView")))
            mnuSendTo("mnuSendToMyView").Action = "sendToMyView"
            mnuSendTo("mnuSendToMyView").IconSrc = "../../../Styles/Images/Icon16x/Find.png"
        End If

        If Right.Analyse("Profiles").Visible Then
            mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToProfile", m_MyTranslation("mnuSendToProfile")))
            mnuSendTo("mnuSendToProfile").Action = "sendToProfile"
            mnuSendTo("mnuSendToProfile").IconSrc = "../../../Styles/Images/Icon16x/Profiles.png"
        End If

        mnuSendTo.MenuBarName = "mnuMain"
        mnuSendTo.isContentSubMenu = True

        menu.Add(mnuSendTo)

        ' The main menu script is appended before the optional open-question menu, which sits on
        ' the same MyContextMenu bar.
        m_strContextualMenu &= menu.GetJSMenu(False)

        If Right.Analyse("OpenResponses").Visible Then
            Dim mnuOpenQuestions As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuOpenQuestion", "mnuOpenQuestion")
            mnuOpenQuestions.MenuBarName = "MyContextMenu"

            ' Custom menu item for open questions
            mnuOpenQuestions.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisplayOpenResponses", m_MyTranslation("mnuDisplayOpenResponses")))
            mnuOpenQuestions("mnuDisplayOpenResponses").Action = "showOpenResponses"

            m_strContextualMenu &= mnuOpenQuestions.GetJSMenu(False)
        End If
    End Sub
End Class
