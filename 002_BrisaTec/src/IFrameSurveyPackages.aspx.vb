Imports SyvonixSurvey
Imports SyvonixDAL
Imports System.Text
Imports BrisaTec.csReportEvent

Public Class IFrameSurveyPackages
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The values are numbered implicitly as eNone=0, eAdd=1, eDelete=2 and eSave=3, which lines up
    ''' with the posted Action codes "1", "2" and "3". Page_Load still compares the raw strings,
    ''' though, and SavePackage picks eAdd or eSave from PackageId rather than from the posted code.
    ''' </summary>
    Public Enum eAction
        eNone
        eAdd
        eDelete
        eSave
    End Enum

#Region " Web Form Designer Generated Code "

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    ''' <summary>
    ''' Holds client script text. Page_Load seeds it with the menu prefix, and GetContextualMenu
    ''' then appends the generated menu definition to it.
    ''' </summary>
    Protected m_strContextualMenu As String = String.Empty
    Protected m_nSurveyId As Integer = 0
    ''' <summary>
    ''' Stays 0 unless a save or delete fails. In that case it is set to -1, and
    ''' m_strErrorDescription carries the reason.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_nActionId As eAction = eAction.eNone
    ''' <summary>
    ''' Relative URL of the temporary XML package list. LoadPackageList sets it on every request
    ''' path.
    ''' </summary>
    Protected m_strXmlFileName As String = String.Empty
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    Private m_MySurvey As ISurvey = Nothing

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' These prefix statements must be assigned before GetContextualMenu runs, because that
        ' method appends to the string instead of replacing it.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()

        m_nSurveyId = CInt(Request.Params("SurveyId"))
        m_MySurvey = SurveyFactory.GetSurvey(m_nSurveyId)

        ' The Action parameter is only honoured on POST, so a GET always just lists packages. Both
        ' SavePackage and DeletePackage call LoadPackageList themselves, so every branch ends with
        ' a fresh list file.
        Select Case If(Request.HttpMethod = "POST", Request.Params("Action"), "")
            Case "1", "3" 'Add, Save
                SavePackage()
            Case "2"
                DeletePackage()
            Case Else
                LoadPackageList()
        End Select

    End Sub

    Private Sub SavePackage()

        ' A PackageId of 0 marks a new package, so the request is treated as an add; any other id
        ' is an update.
        Dim l_nPackageId As Integer = CInt(Request.Params("PackageId"))

        If l_nPackageId = 0 Then
            m_nActionId = eAction.eAdd
        Else
            m_nActionId = eAction.eSave
        End If

        ' strUnchecked is split at its last "/" into the package name and a "$"-separated list of
        ' question entries. For example, "Sales/Q1$Q2" gives the name "Sales" and the entries "Q1"
        ' and "Q2". Because the split is at the last slash, the name may contain slashes but the
        ' entries may not.
        Dim l_strUnchecked As String = Request.Params("strUnchecked")
        Dim l_nSeparator As Integer = l_strUnchecked.LastIndexOf("/"c)
        ' With no slash, the whole string becomes the name. Math.Min then keeps the Substring
        ' start within range, which leaves one empty entry after Split.
        If l_nSeparator < 0 Then l_nSeparator = l_strUnchecked.Length
        Dim l_strPackageName As String = l_strUnchecked.Substring(0, l_nSeparator)
        Dim l_strQuestions() As String = l_strUnchecked.Substring(Math.Min(l_nSeparator + 1, l_strUnchecked.Length)).Split("$"c)

        Dim l_MyPackage As ISurveyPackage = SurveyPackageFactory.GetPackage(l_nPackageId)
        l_MyPackage.SurveyId = m_nSurveyId
        CType(l_MyPackage, IDbObject).Name = l_strPackageName
        ' Clearing first makes RemoveItems mirror exactly the posted list, instead of accumulating
        ' entries from the loaded package.
        l_MyPackage.RemoveItems.Clear()

        Dim l_nLoop As Integer = 0
        For l_nLoop = 0 To l_strQuestions.Length - 1
            l_MyPackage.RemoveItems.Add(l_strQuestions(l_nLoop))
        Next

        ' On failure, the generic text is replaced by the package's LastException message when one
        ' exists. The report event is traced only on success.
        If Not CType(l_MyPackage, IDbObject).Save() Then
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(CType(l_MyPackage, SyvonixCommon.IExceptionnable).LastException) Then
                m_strErrorDescription = CType(l_MyPackage, SyvonixCommon.IExceptionnable).LastException.Message
            End If
        Else
            TraceInReport(eEventType.SavePackage, m_nSurveyId, CType(l_MyPackage, IDbObject).Id, 0, 0)
        End If

        ' The list is rebuilt even after a failed save, so the client always gets current data.
        LoadPackageList()

    End Sub

    Private Sub DeletePackage()

        m_nActionId = eAction.eDelete

        Dim l_nPackageId As Integer = CInt(Request.Params("PackageId"))

        Dim l_MyPackage As ISurveyPackage = SurveyPackageFactory.GetPackage(l_nPackageId)
        ' Uses the same error handling as SavePackage: the report trace happens only when Delete
        ' succeeds.
        If Not CType(l_MyPackage, IDbObject).Delete() Then
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(CType(l_MyPackage, SyvonixCommon.IExceptionnable).LastException) Then
                m_strErrorDescription = CType(l_MyPackage, SyvonixCommon.IExceptionnable).LastException.Message
            End If
        Else
            TraceInReport(eEventType.DeletePackage, m_nSurveyId, CType(l_MyPackage, IDbObject).Id, 0, 0)
        End If

        LoadPackageList()

    End Sub

    ''' <summary>
    ''' Writes a &lt;ROOT&gt; document with one node per package of the current survey, built from
    ''' its Id and Name. The document goes to a new temporary file, which is exposed as a URL
    ''' through m_strXmlFileName.
    ''' </summary>
    Private Sub LoadPackageList()

        Dim l_CurrentUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()

        Dim l_builder As New StringBuilder
        Dim l_Enum As System.Collections.Generic.IEnumerator(Of ISurveyPackage) = CType(SurveyPackageFactory.GetCollection(m_nSurveyId), SyvonixCommon.IBasicList(Of ISurveyPackage)).GetEnumerator()
        l_builder.Append("<ROOT>")

        While l_Enum.MoveNext
            Dim l_MyPackage As ISurveyPackage = l_Enum.Current
            l_builder.Append(GetXmlNodeListAsString(CStr(CType(l_MyPackage, IDbObject).Id), CType(l_MyPackage, IDbObject).Name, "0", String.Empty))
            l_MyPackage = Nothing
        End While
        l_builder.Append("</ROOT>")

        Dim l_strFile As String = SyvonixCommon.AppContext.GetTempFile(".xml")
        m_strXmlFileName = "../../../.." & SyvonixCommon.AppContext.GetPathAsUrl(l_strFile)
        ' False overwrites rather than appends, and UTF-8 is used so non-ASCII package names
        ' survive.
        Dim l_MyStream As New IO.StreamWriter(l_strFile, False, System.Text.Encoding.UTF8)
        l_MyStream.Write(l_builder.ToString())
        l_MyStream.Close()

    End Sub

    ''' <summary>
    ''' Each item is added first and then fetched back by its key to set its icon and client action.
    ''' Because of this, the key passed to the constructor and the one used in the lookup must
    ''' match.
    ''' </summary>
    Private Sub GetContextualMenu()

        Dim l_MyJSMenuRoot As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        l_MyJSMenuRoot.MenuBarName = "MyContextMenu"

        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddPackage", m_MyTranslation.Item("mnuAddPackage")))
        l_MyJSMenuRoot("mnuAddPackage").IconSrc = "../../../../Styles/Images/Icon16x/Package.png"
        l_MyJSMenuRoot("mnuAddPackage").Action = "AddPackage"

        ' The item key is "mnuDelete", but its label comes from the "mnuRemove" translation entry.
        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation.Item("mnuRemove")))
        l_MyJSMenuRoot("mnuDelete").IconSrc = "../../../../Styles/Images/Icon16x/Delete.png"
        l_MyJSMenuRoot("mnuDelete").Action = "DeletePackage"

        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, String.Empty, String.Empty))

        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuReloadXml", m_MyTranslation.Item("mnuReloadList")))
        l_MyJSMenuRoot("mnuReloadXml").IconSrc = "../../../../Styles/Images/Icon16x/Refresh.png"
        l_MyJSMenuRoot("mnuReloadXml").Action = "ReloadPackage"

        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuPackageProperties", m_MyTranslation.Item("mnuProperties")))
        l_MyJSMenuRoot("mnuPackageProperties").IconSrc = "../../../../Styles/Images/Icon16x/Settings.png"
        l_MyJSMenuRoot("mnuPackageProperties").Action = "EditPackage"

        m_strContextualMenu &= l_MyJSMenuRoot.GetJSMenu(False)

    End Sub

End Class
