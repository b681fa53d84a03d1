Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports SyvonixCommon
Imports SyvonixSurvey

Partial Class Report
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Translation lookup indexed by resource key; it supplies every caption written by this page,
    ''' from the "All…" options and the event type labels to the column headers and the menu items.
    ''' </summary>
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    ''' <summary>
    ''' JavaScript text for the context menu: Page_Load writes the opening statements that create
    ''' MyContextMenu, and GetContextualMenu then appends one definition per menu.
    ''' </summary>
    Protected m_strContextualMenu As String = String.Empty
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

    ''' <summary>
    ''' HTML for the header cells and the body rows of the report grid, both built by LoadEvent in
    ''' the same column order.
    ''' </summary>
    Protected m_strHeaderReport As String = String.Empty
    Protected m_strReport As String = String.Empty
    ''' <summary>
    ''' Holds "OpenTab(0);" only after a filter action (eFiltred); for every other action it stays
    ''' empty.
    ''' </summary>
    Protected m_strIsTab0Open As String = String.Empty

    ' filter options
    Protected m_strSurveyOption As String = String.Empty
    ''' <summary>
    ''' Each option string begins with a "-1" entry for all items, followed by one option per loaded
    ''' item.
    ''' </summary>
    Protected m_strCompanyOption As String = String.Empty
    Protected m_strGroupOption As String = String.Empty
    Protected m_strUserOption As String = String.Empty
    Protected m_strTypeOption As String = String.Empty
    Protected m_strPlugInOption As String = String.Empty

    ''' <summary>
    ''' Nine entries, one per report column id 0 to 8, holding the inline style "display:block" or
    ''' "display:none" that is applied to that column's header and body cells.
    ''' </summary>
    Protected m_arrVisibleFields(8) As String
    ''' <summary>
    ''' " checked" or empty for the same nine column ids, mirroring m_arrVisibleFields so each
    ''' checkbox agrees with its column's visibility.
    ''' </summary>
    Protected m_arrVisibleFieldsChecked(8) As String
    ''' <summary>
    ''' Semicolon-separated list of the event type codes the user has unchecked; each one becomes an
    ''' exclusion condition in LoadEvent.
    ''' </summary>
    Protected m_strTypeRetrieve As String = String.Empty
    ''' <summary>
    ''' Semicolon-separated column ids in display order; when it is empty, LoadEvent falls back to
    ''' the natural order 0 to 8.
    ''' </summary>
    Protected m_strFieldsOrder As String = String.Empty

    ''' <summary>
    ''' -1 means no filter: LoadEvent adds a condition only for ids other than -1, and LoadOptions
    ''' compares against these ids to mark the selected option.
    ''' </summary>
    Protected m_nSurveyId As Integer = -1
    Protected m_nCompanyId As Integer = -1
    Protected m_nGroupId As Integer = -1
    Protected m_nUserId As Integer = -1
    Protected m_nPlugInId As Integer = -1

    ''' <summary>
    ''' Text in day/month/year form; LoadEvent splits it on "/" and reads parts 2, 1 and 0 as the
    ''' year, month and day.
    ''' </summary>
    Protected m_strDateBefore As String = String.Empty
    Protected m_strDateAfter As String = String.Empty
    Protected m_strDateBeforeChecked As String = String.Empty
    Protected m_strDateAfterChecked As String = String.Empty

    ''' <summary>
    ''' Both counts are read from the report object after InitReport has run.
    ''' </summary>
    Protected m_nGlobalCount As Long = 0
    Protected m_nFiltredCount As Long = 0
    ''' <summary>
    ''' Page values are finally overwritten with oReport.Page and oReport.MaxPage, so the page shows
    ''' whatever page the report object settled on.
    ''' </summary>
    Protected m_nPage As Integer = 0
    Protected m_nMaxPage As Integer = 0

    'Init variable
    Protected m_nAction As eAction = eAction.eNone
    ''' <summary>
    ''' Set to a temporary .xls path only for eExport, then passed to InitReport; afterwards it
    ''' holds the value returned by GetFileName instead of the full path.
    ''' </summary>
    Protected m_strExportFileName As String = String.Empty
    ''' <summary>
    ''' The values run from 0 to 4 in declaration order (eNone 0 through eExport 4); the numeric
    ''' "Action" request parameter is converted to these, so "3" becomes eShowNext.
    ''' </summary>
    Enum eAction
        eNone
        eFiltred
        eShowPrev
        eShowNext
        eExport
    End Enum

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Only calls InitializeComponent, which contains no code.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The order of steps matters: every request parameter is read into the fields first, then
    ''' LoadOptions uses the ids to mark the selected options, then LoadEvent uses the ids, dates,
    ''' column order and visibility, and only then is the menu script built.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer = 0

        'Action for the report
        If Request.Params("Action") <> String.Empty Then
            ' The string is converted to a number and then to the enum, so a non-numeric value
            ' throws here.
            m_nAction = CType(Request.Params("Action"), eAction)
        End If

        'Load combos selection
        If Request.Params("cmbSurvey") <> String.Empty Then
            ' A missing or empty parameter leaves the default -1; a non-numeric value makes CInt
            ' throw.
            m_nSurveyId = CInt(Request.Params("cmbSurvey"))
        End If
        If Request.Params("cmbCompany") <> String.Empty Then
            m_nCompanyId = CInt(Request.Params("cmbCompany"))
        End If
        If Request.Params("cmbGroup") <> String.Empty Then
            m_nGroupId = CInt(Request.Params("cmbGroup"))
        End If
        If Request.Params("cmbUser") <> String.Empty Then
            m_nUserId = CInt(Request.Params("cmbUser"))
        End If
        If Request.Params("cmbPlugIn") <> String.Empty Then
            m_nPlugInId = CInt(Request.Params("cmbPlugIn"))
        End If

        If Request.Params("FieldsOrder") <> String.Empty Then
            ' Stored HTML-encoded; LoadEvent later splits it on ";" and converts each part with
            ' CInt.
            m_strFieldsOrder = Server.HtmlEncode(Request.Params("FieldsOrder"))
        End If

        'Management of date after
        If Request.Params("dtAfter") <> String.Empty And Request.Params("chkdtAfter") <> String.Empty Then
            m_strDateAfter = Server.HtmlEncode(Request.Params("dtAfter"))
            m_strDateAfterChecked = " checked"
        Else
            m_strDateAfter = String.Empty
            m_strDateAfterChecked = String.Empty
        End If

        'Management of date before
        If Request.Params("dtBefore") <> String.Empty And Request.Params("chkdtBefore") <> String.Empty Then
            m_strDateBefore = Server.HtmlEncode(Request.Params("dtBefore"))
            m_strDateBeforeChecked = " checked"
        Else
            m_strDateBefore = String.Empty
            m_strDateBeforeChecked = String.Empty
        End If

        'Select the visible fields to load
        For i = 0 To 8
            ' On the first request (not a postback), every column is visible and checked; on a
            ' postback, a column stays visible only if its checkbox value was posted.
            If Request.Params("chkVisibleFields" & i) <> String.Empty Or Not IsPostBack Then
                m_arrVisibleFields(i) = "display:block"
                m_arrVisibleFieldsChecked(i) = " checked"
            Else
                m_arrVisibleFieldsChecked(i) = String.Empty
                m_arrVisibleFields(i) = "display:none"
            End If
        Next

        ' load options
        LoadOptions()

        ' load the event
        LoadEvent()

        ' Init the contextual menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        ' These statements must come before GetContextualMenu, because each menu it appends is
        ' attached to the MyContextMenu variable declared here.
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()
    End Sub

    '*****************************************************************
    ' Load the option for Survey, company, group, users
    '*****************************************************************
    Private Sub LoadOptions()
        ' Builds the option HTML for the survey, plug-in, company, group and user lists in a
        ' single pass, marking as selected each option whose id matches the id read in Page_Load.
        Dim MySurveyCollection As ISurveyCollection
        Dim MyPlugInCollection As csPlugInCollection
        Dim i As Integer
        Dim MyCompanyCollection As SyvonixUsers.CompanyCollection
        Dim MyCompany As SyvonixUsers.Company
        Dim nCpt1, k As Integer
        Dim strGrpOption As String
        Dim nCpt3 As Integer
        Dim strUserOption As String

        ' Every list starts with its "-1" entry, which matches the default ids, so with no
        ' selection none of the loaded items is marked as selected.
        m_strSurveyOption = csFormatting.GetSelectOption("-1", m_MyTranslation("optAllSurveys"))
        m_strCompanyOption = csFormatting.GetSelectOption("-1", m_MyTranslation("optAllCompanies"))
        m_strGroupOption = csFormatting.GetSelectOption("-1", m_MyTranslation("optAllGroups"))
        m_strUserOption = csFormatting.GetSelectOption("-1", m_MyTranslation("optAllUsers"))
        m_strPlugInOption = csFormatting.GetSelectOption("-1", m_MyTranslation("optAllPlugIns"))

        ' add Syvonix surveys
        m_strPlugInOption &= csFormatting.GetSelectOption("0", "BrisaTec")

        ' Survey names are HTML-encoded before they are written into the option.
        MySurveyCollection = SurveyFactory.GetCollection()
        For i = 0 To MySurveyCollection.Count - 1
            m_strSurveyOption &= csFormatting.GetSelectOption(MySurveyCollection(i).Id, Server.HtmlEncode(MySurveyCollection(i).Name), m_nSurveyId = MySurveyCollection(i).Id)
        Next

        ' Plug-in options are appended after the fixed "0" entry added just above.
        MyPlugInCollection = New csPlugInCollection
        For i = 0 To MyPlugInCollection.Count - 1
            m_strPlugInOption &= csFormatting.GetSelectOption(MyPlugInCollection(i).Id, MyPlugInCollection(i).Name, MyPlugInCollection(i).Id = m_nPlugInId)
        Next

        MyCompanyCollection = New SyvonixUsers.CompanyCollection()
        For nCpt1 = 0 To MyCompanyCollection.Count - 1

            'Add the company to the combo box
            MyCompany = MyCompanyCollection(nCpt1)
            ' Each company gets an option, and its groups and users are then loaded beneath it, so
            ' the group and user lists follow company order.
            m_strCompanyOption = m_strCompanyOption & _
                    csFormatting.GetSelectOption(CStr(MyCompany.Id), MyCompanyCollection(nCpt1).Name, _
                    (Me.m_nCompanyId = MyCompany.Id))

            'Load groups
            MyCompany.LoadGroups()
            ' Group options carry a CompanyId attribute, and user options carry both CompanyId and
            ' GroupId attributes; for example, a user in group 4 of company 2 gets CompanyId="2"
            ' GroupId = "4".
            For k = 0 To MyCompany.Groups.Count - 1
                strGrpOption = "CompanyId=""" & MyCompany.Id & """"
                m_strGroupOption &= csFormatting.GetSelectOption( _
                  CStr(MyCompany.Groups(k).Id), MyCompany.Groups(k).Name, Me.m_nGroupId = MyCompany.Groups(k).Id, _
                  strGrpOption)

                ' Load users
                MyCompany.Groups(k).LoadUsers()
                ' Users are listed per group, so a user who belongs to several groups produces one
                ' option under each group.
                For nCpt3 = 0 To MyCompany.Groups(k).Users.Count - 1
                    strUserOption = strGrpOption & " GroupId = """ & MyCompany.Groups(k).Id & """"
                    m_strUserOption &= csFormatting.GetSelectOption( _
                       CStr(MyCompany.Groups(k).Users(nCpt3).Id), MyCompany.Groups(k).Users(nCpt3).Name, _
                       Me.m_nUserId = MyCompany.Groups(k).Users(nCpt3).Id, strUserOption)
                Next
            Next
            MyCompany = Nothing
        Next
    End Sub

    '*****************************************************************
    ' Load all event according to the filter
    '*****************************************************************
    Private Sub LoadEvent()
        ' Turns the filters into report conditions, runs InitReport, then renders the event type
        ' checkboxes, the header and one row per event in the current column order.
        Dim oReport As New csReport()      'the report object
        Dim nCpt, nCpt2 As Integer
        Dim dDate As Date = Date.MinValue
        Dim dtTempDate As Double = 0
        Dim arrOADate() As String
        Dim strChecked As String = String.Empty
        Dim arrAllTypeRetrieve() As String
        Dim arrTypeRetrieve() As String
        Dim arrField(8) As String
        Dim arrCurrentsField(8) As String

        'Record all Event retrieve mode
        arrAllTypeRetrieve = Split("1;2;3;4;5;6;7;8;9;10;11;12;110;111;112;113;114;150;180;181;182;184;" & _
                                  "185;186;187;210;211;212;213;220;221;222;250;260;" & _
                                  "-1;-5;-6;-7;-8;-9;-10;-11;-110;-111;-112;-113;-150;-180;" & _
                                  "-181;-182;-184;-220", _
                                  ";")

        'Load the array of retrieve mode unchecked
        If Request.Params("arrTypeRetrieve") <> String.Empty Then
            ' Stored HTML-encoded, and that encoded text is what gets split and compared against
            ' the fixed list of codes.
            m_strTypeRetrieve = Server.HtmlEncode(Request.Params("arrTypeRetrieve"))
        End If

        ' An empty value splits into one empty element, which matches no code, so every type ends
        ' up checked.
        arrTypeRetrieve = m_strTypeRetrieve.Split(";"c)

        'Loop allTypeRetrieve for put check if the current retrieve mode is in the list of
        'retrieve mode unchecked or not
        For nCpt = 0 To UBound(arrAllTypeRetrieve)
            ' A code missing from the unchecked list is shown as checked; a code present in it is
            ' shown unchecked and adds a "differs from" condition on the event type. For example,
            ' "5;-5" excludes types 5 and -5.
            If System.Array.IndexOf(arrTypeRetrieve, arrAllTypeRetrieve(nCpt)) = -1 Then
                strChecked = " checked"
            Else
                oReport.Condition.AddCondition(csReportCondition.eOperator.eDiff, _
                   csReportCondition.eConditionType.Type, CInt(arrAllTypeRetrieve(nCpt)))
                strChecked = String.Empty
            End If

            'Fill the selection retrieve mode
            m_strTypeOption = m_strTypeOption & _
                "<tr><td class=""WinFormCaption""><input type=""checkbox"" TypeId=""" & _
                arrAllTypeRetrieve(nCpt) & """" & strChecked & ">" & _
                "<nobr>" & m_MyTranslation("ret" & arrAllTypeRetrieve(nCpt)) & _
                "</nobr></td></tr>" & vbCrLf
        Next

        'Init condition for the report object
        If Me.m_nSurveyId <> -1 Then
            ' Each id other than -1 adds its own equality condition, so several filters can be
            ' active together.
            oReport.Condition.AddCondition(csReportCondition.eOperator.eEqual, csReportCondition.eConditionType.Survey, Me.m_nSurveyId)
        End If

        If Me.m_nCompanyId <> -1 Then
            oReport.Condition.AddCondition(csReportCondition.eOperator.eEqual, csReportCondition.eConditionType.Company, Me.m_nCompanyId)
        End If

        If Me.m_nGroupId <> -1 Then
            oReport.Condition.AddCondition(csReportCondition.eOperator.eEqual, csReportCondition.eConditionType.Group, Me.m_nGroupId)
        End If

        If Me.m_nUserId <> -1 Then
            oReport.Condition.AddCondition(csReportCondition.eOperator.eEqual, csReportCondition.eConditionType.User, Me.m_nUserId)
        End If

        If Me.m_nPlugInId <> -1 Then
            oReport.Condition.AddCondition(csReportCondition.eOperator.eEqual, csReportCondition.eConditionType.PlugIn, Me.m_nPlugInId)
        End If

        If Me.m_strDateBefore <> String.Empty Then
            ' A value that does not have three numeric parts separated by "/" makes the indexing
            ' or the conversion throw; a valid date is passed on as an OLE Automation day number
            ' together with its enabling flag.
            arrOADate = m_strDateBefore.Split("/"c)
            dDate = New Date(CInt(arrOADate(2)), CInt(arrOADate(1)), CInt(arrOADate(0)))
            dtTempDate = CDbl(Replace(dDate.ToOADate(), ",", "."))
            oReport.Condition.isDateBefore = True
            oReport.Condition.DateBefore = dtTempDate
        End If

        If Me.m_strDateAfter <> String.Empty Then
            arrOADate = m_strDateAfter.Split("/"c)
            dDate = New Date(CInt(arrOADate(2)), CInt(arrOADate(1)), CInt(arrOADate(0)))
            dtTempDate = CDbl(Replace(dDate.ToOADate(), ",", "."))
            oReport.Condition.isDateAfter = True
            oReport.Condition.DateAfter = dtTempDate
        End If

        ' For next and previous, the page comes from the posted nPage plus or minus one; for any
        ' other action, no page is set on the report here.
        If m_nAction = eAction.eShowNext Then
            m_nPage = CInt(Request.Params("nPage")) + 1
            oReport.Condition.Page = m_nPage
        End If

        If m_nAction = eAction.eShowPrev Then
            m_nPage = CInt(Request.Params("nPage")) - 1
            oReport.Condition.Page = m_nPage
        End If

        ' Export keeps the current page and creates a temporary .xls path; for all other actions
        ' InitReport receives an empty file name.
        If m_nAction = eAction.eExport Then
            m_nPage = CInt(Request.Params("nPage"))
            oReport.Condition.Page = m_nPage
            m_strExportFileName = AppContext.GetTempFile(".xls")
        End If
        oReport.InitReport(m_strExportFileName)

        If m_strExportFileName <> String.Empty Then
            m_strExportFileName = GetFileName(m_strExportFileName, False)
        End If
        ' The report's own page values are read back, replacing the number computed above.
        m_nPage = oReport.Page
        m_nMaxPage = oReport.MaxPage

        'Initialze the tab of visible field
        For nCpt = 0 To 8
            ' Default identity order, "0" through "8", used when no order was posted.
            arrCurrentsField(nCpt) = CStr(nCpt)
        Next

        'Create the matching table between ID of column and the position of column
        If m_strFieldsOrder <> "" Then
            ' The posted order must hold nine numeric ids from 0 to 8, because both the header and
            ' the rows index arrays of nine entries with them.
            arrCurrentsField = m_strFieldsOrder.Split(";"c)
        End If

        ' Widths are indexed by column id, not by position; for example, with the order "4;0;…"
        ' the first header cell is HG4 with width 300.
        Dim arrWidth As String() = Split("50;150;170;95;300;170;170;170;170", ";", -1)
        For nCpt = 0 To 8
            m_strHeaderReport = m_strHeaderReport & "<td style=""" & _
                   m_arrVisibleFields(CInt(arrCurrentsField(nCpt))) & _
                   """ id=""HG" & _
                   CInt(arrCurrentsField(nCpt)) & _
                   """ onmousemove=""DragColumn(" & _
                   CInt(arrCurrentsField(nCpt)) & _
                   ");"" " & _
                   "onmouseup=""DropColumn(" & _
                   CInt(arrCurrentsField(nCpt)) & _
                   ");""" & _
                   " class=""HeaderGrid""" & _
                   " width=""" & arrWidth(CInt(arrCurrentsField(nCpt))) & """>" & _
                   m_MyTranslation("HGReport" & _
                   CInt(arrCurrentsField(nCpt))) & "</td>"
        Next

        ' Each event's nine cells are built in column-id order in arrField, then written in
        ' arrCurrentsField order so the body columns line up with the header.
        Dim nTotal As Integer = oReport.EventCount
        For nCpt = 0 To nTotal
            Dim oEvent As csReportEvent = _
              oReport(nCpt)

            'Load the different field for the event
            arrField(0) = "<td style=""" & _
                    m_arrVisibleFields(0) & _
                    """ class=""BodyGrid"">" & oEvent.Id & _
                    "&nbsp;" & _
                    "</td>"
            arrField(1) = "<td style=""" & m_arrVisibleFields(1) & _
                    """ class=""BodyGrid"">" & oEvent.EventDate & _
                    "&nbsp;" & _
                    "</td>"
            arrField(2) = "<td style=""" & m_arrVisibleFields(2) & _
                    """ class=""BodyGrid"">" & Server.HtmlEncode(oEvent.UserName) & _
                    "&nbsp;" & _
                    "</td>"
            arrField(3) = "<td style=""" & m_arrVisibleFields(3) & _
                    """ class=""BodyGrid"">" & Server.HtmlEncode(oEvent.IPAddress) & _
                    "&nbsp;" & _
                    "</td>"
            ' The type label uses the same "ret" plus code translation keys as the event type
            ' checkboxes.
            arrField(4) = "<td style=""" & m_arrVisibleFields(4) & _
                    """ class=""BodyGrid"">" & _
                    m_MyTranslation("ret" & oEvent.Type) & _
                    "&nbsp;" & _
                    "</td>"
            arrField(5) = "<td style=""" & m_arrVisibleFields(5) & _
                    """ class=""BodyGrid"">" & _
                    Server.HtmlEncode(oEvent.SurveyName) & _
                    "&nbsp;" & _
                    "</td>"
            arrField(6) = "<td style=""" & m_arrVisibleFields(6) & _
                    """ class=""BodyGrid"">" & _
                    Server.HtmlEncode(oEvent.GroupName) & _
                    "&nbsp;" & _
                    "</td>"
            arrField(7) = "<td style=""" & m_arrVisibleFields(7) & _
                    """ class=""BodyGrid"">" & _
                    Server.HtmlEncode(oEvent.CompanyName) & _
                    "&nbsp;" & _
                    "</td>"
            arrField(8) = "<td style=""" & m_arrVisibleFields(8) & _
                    """ class=""BodyGrid"">" & _
                    Server.HtmlEncode(oEvent.PlugInName) & _
                    "&nbsp;" & _
                    "</td>"

            'Fill the row of event according the current order of field
            m_strReport &= "<tr id=""Evt" & nCpt & "" & _
                            """ onmousedown=""SelectItem(" & nCpt & ");""" & _
                            " EventId=""" & oEvent.Id & """>"
            ' Writes the cells in display order; each row carries the id "Evt" plus its index and
            ' an EventId attribute holding the event's id.
            For nCpt2 = 0 To 8
                m_strReport &= arrField(CInt(arrCurrentsField(nCpt2)))
            Next
            m_strReport &= "</tr>"
            oEvent = Nothing
        Next

        'Load the count of global event, filtered event
        m_nGlobalCount = oReport.GlobalCount
        ' Global and filtered counts are kept separately so the page can show both.
        m_nFiltredCount = oReport.FiltredCount

        'Reload query and open the query tab
        If Me.m_nAction = eAction.eFiltred Then
            ' Only the filter action adds the script that reopens tab 0.
            m_strIsTab0Open = "OpenTab(0);"
        End If
    End Sub

    '*************************************************************
    ' Contextual menu
    '*************************************************************
    Private Sub GetContextualMenu()
        ' Builds two menus, "mnuTab" and "mnuEventType", each attached to MyContextMenu through
        ' MenuBarName, and appends the script from each GetJSMenu(False) call to
        ' m_strContextualMenu.
        Dim MyMenu As csJSMenu

        '************************************************
        ' MAIN MENU
        '************************************************
        MyMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")
        MyMenu.MenuBarName = "MyContextMenu"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabOpen", m_MyTranslation("mnuOpenAllTabs")))
        MyMenu("mnuTabOpen").Action = "OpenAllTab"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabClose", m_MyTranslation("mnuCloseAllTabs")))
        MyMenu("mnuTabClose").Action = "CloseAllTab"

        ' A separator entry with an empty id and caption splits the open and close items from the
        ' per-tab checkboxes.
        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab0", m_MyTranslation("tabReportFilter")))
        MyMenu("mnuTab0").Action = "ManageTabWithMenu"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab1", m_MyTranslation("tabReport")))
        MyMenu("mnuTab1").Action = "ManageTabWithMenu"

        m_strContextualMenu &= MyMenu.GetJSMenu(False)

        ' Second menu, with two items for checking or unchecking all event types, whose Action
        ' strings are "CheckedAllType" and "UnCheckedAllType".
        MyMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuEventType", "mnuEventType")
        MyMenu.MenuBarName = "MyContextMenu"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCheckedAll", m_MyTranslation("mnuCheckedAll")))
        MyMenu("mnuCheckedAll").Action = "CheckedAllType"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuUnCheckedAll", m_MyTranslation("mnuUncheckedAll")))
        MyMenu("mnuUnCheckedAll").Action = "UnCheckedAllType"

        m_strContextualMenu &= MyMenu.GetJSMenu(False)
    End Sub
End Class
