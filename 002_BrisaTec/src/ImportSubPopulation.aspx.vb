''' <summary>
''' Prepares the sub-population import page. It renders the survey's sub-populations as checkbox
''' rows and sets the highest apply-to level the user may choose. It also points m_strFolderName at
''' a generated user list and assembles script for a right-click menu. Page_Load writes the menu-bar
''' preamble into m_strContextualMenu before CreateContextualMenu appends the menu, so that order
''' must hold.
''' </summary>
Public Class ImportSubPopulation
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()

    Protected m_strSubPopulationList As String = String.Empty
    Protected m_strUserOption As String = String.Empty
    Protected m_nSurveyId As Integer = 0
    Protected m_strFolderName As String = String.Empty
    Protected WithEvents MyBaseline As VBaseline
    ''' <summary>
    ''' Keeps its default of 1 when the user's level matches none of the four cases below.
    ''' </summary>
    Protected m_nMaxSubPopLevel As Integer = 1

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance
    Protected m_strContextualMenu As String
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
        'Set Baseline
        MyBaseline.Title = m_MyTranslation.GetValue("frmSubPopulationImportation")
        MyBaseline.IconSrc = "../../../Styles/Images/Icon32x/SubPopulation.png"

        '*** Retrieve parameters ***/
        'SurveyId
        m_nSurveyId = Request.Params("SurveyId")

        '*** Retrieve sub populations of the survey ***/
        LoadSubPopulationList()

        ' Maps the user's own SubPopulation level to the highest level offered. eUser maps to
        ' eOwner and eOwner to eLogicalGroup, while eLogicalGroup and eSurveyMaster both map to
        ' eSurveyMaster.
        Select Case SyvonixCommon.AppContext.GetRight.Analyse("SubPopulation").Level
            Case SyvonixUsers.Right.eLevel.eSurveyMaster
                m_nMaxSubPopLevel = SyvonixUsers.Right.eLevel.eSurveyMaster
            Case SyvonixUsers.Right.eLevel.eLogicalGroup
                m_nMaxSubPopLevel = SyvonixUsers.Right.eLevel.eSurveyMaster
            Case SyvonixUsers.Right.eLevel.eOwner
                m_nMaxSubPopLevel = SyvonixUsers.Right.eLevel.eLogicalGroup
            Case SyvonixUsers.Right.eLevel.eUser
                m_nMaxSubPopLevel = SyvonixUsers.Right.eLevel.eOwner
        End Select

        '*** Users collection ***/
        m_strFolderName = "../../.." & SyvonixCommon.AppContext.GetPathAsUrl(mdUsefull.WriteXmlsOfCompanies("usrLst\", "", False))

        'Contextual Menu
        m_strContextualMenu = "Menu.prototype.cssFile =" & Chr(34) & "../../../Styles/css/MenuXp.css" & Chr(34) & ";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        CreateContextualMenu()

    End Sub

    Private Sub LoadSubPopulationList()
        With SyvonixSurvey.SubPopulationFactory.GetCollectionFromSurveyFile(m_nSurveyId)
            ' Each row carries the sub-population id in RowId, its row id and the checkbox name
            ' chkSubPop<id>. The name cell gets a running index in enumeration order, so the
            ' second item yields Index1 whatever its id.
            Dim MyEnumerator As IEnumerator(Of SyvonixSurvey.ISubPopulation) = .GetEnumerator
            Dim nIndex As Integer = 0
            Dim oSubPopulation As SyvonixSurvey.ISubPopulation
            While MyEnumerator.MoveNext
                oSubPopulation = MyEnumerator.Current
                m_strSubPopulationList &= "<tr onmousedown=" & Chr(34) & "SelectItem(this);" & Chr(34) & " RowId=" & Chr(34) & oSubPopulation.Id & Chr(34) & " id=" & Chr(34) & "Row" & oSubPopulation.Id & Chr(34) & ">" & _
                "<td class=" & Chr(34) & "Item" & Chr(34) & " width=" & Chr(34) & "25px" & Chr(34) & "><input type=" & Chr(34) & "checkbox" & Chr(34) & " name=" & Chr(34) & "chkSubPop" & oSubPopulation.Id & Chr(34) & " id=" & Chr(34) & "chkSubPop" & oSubPopulation.Id & Chr(34) & "></td>" & _
                "<td index=" & Chr(34) & nIndex & Chr(34) & " id=" & Chr(34) & "Index" & nIndex & Chr(34) & " class=" & Chr(34) & "Item" & Chr(34) & ">" & oSubPopulation.Name & "</td></tr>"
                nIndex += 1
            End While
        End With
    End Sub

    ''' <summary>
    ''' Builds a root menu with Rename, a separator, and check-all and uncheck-all items. Their
    ''' Action strings go into the script. GetJSMenu(False) turns it into script for the
    ''' MyContextMenu bar declared in Page_Load.
    ''' </summary>
    Private Sub CreateContextualMenu()
        'create menu
        Dim MyCtxMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        MyCtxMenu.MenuBarName = "MyContextMenu"

        MyCtxMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRename", m_MyTranslation.GetValue("mnuRename")))
        MyCtxMenu("mnuRename").IconSrc = "../../../Styles/Images/Icon16x/Rename.png"
        MyCtxMenu("mnuRename").Action = "Rename"

        MyCtxMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyCtxMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCheckedAll", m_MyTranslation.GetValue("mnuCheckedAll")))
        MyCtxMenu("mnuCheckedAll").Action = "CheckedAll"
        MyCtxMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuUncheckedAll", m_MyTranslation.GetValue("mnuUncheckedAll")))
        MyCtxMenu("mnuUncheckedAll").Action = "UncheckedAll"

        'Create contextual menu into the page
        m_strContextualMenu &= MyCtxMenu.GetJSMenu(False)
    End Sub
End Class
