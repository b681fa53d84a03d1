Imports System.IO
Imports System.Xml
Imports SyvonixSurvey

Public Class ImportWeightingIFrame
    Inherits System.Web.UI.Page

    Public Enum eAction
        Load
        Import
    End Enum

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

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

    ''' <summary>
    ''' JavaScript text that sets up the client menu: Page_Load seeds it and GetContextualMenu
    ''' appends the menu definition.
    ''' </summary>
    Protected m_strContextualMenu As String = String.Empty
    ''' <summary>
    ''' Load lists the weightings and Import saves those posted back; Page_Load switches to Import
    ''' only when sValue is non-empty.
    ''' </summary>
    Protected m_nActionId As eAction = eAction.Load
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nSurveyId As Integer = 0
    ''' <summary>
    ''' URL of the XML list written by CreateWeightingList; it stays empty on an import request.
    ''' </summary>
    Protected m_strXmlFileName As String = String.Empty
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Survey whose weightings are listed or saved; a missing parameter converts to 0, and
        ' non-numeric text throws.
        m_nSurveyId = CType(Request.Params("SurveyId"), Integer)

        'Init contextual menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        ' Must follow the three lines above, since it appends to the script they start.
        GetContextualMenu()

        If (Request.Params("sValue") <> "") Then
            m_nActionId = eAction.Import
        End If

        Select Case m_nActionId
            Case eAction.Load : CreateWeightingList()
            Case eAction.Import : ImportWeighting()
        End Select
    End Sub

    Private Sub CreateWeightingList()
        ' Each load writes a fresh temp file and exposes it as a URL prefixed with "../../.."; the
        ' file is UTF-8 and is overwritten if it exists.
        Dim strFilePath As String = SyvonixCommon.AppContext.GetTempFile(".xml")
        m_strXmlFileName = "../../.." & SyvonixCommon.AppContext.GetPathAsUrl(strFilePath)

        Using sw As StreamWriter = New StreamWriter(strFilePath, False, System.Text.Encoding.UTF8)

            sw.WriteLine("<ROOT>")

            ' One node per weighting from the survey file, keyed by its id in that file and
            ' labelled by its name, all inside a single ROOT element.
            For Each oWeighting As IWeighting In WeightingFactory.GetCollectionFromSurveyFile(m_nSurveyId)
                sw.WriteLine(mdUsefull.GetXmlNodeListAsString(CStr(oWeighting.IdFromSurveyFile), CType(oWeighting, SyvonixDAL.IDbObject).Name, "0", ""))
            Next oWeighting

            sw.WriteLine("</ROOT>")
        End Using
    End Sub


    Private Sub ImportWeighting()
        Dim strValue As String = Request.Params("sValue")
        Dim xmlDoc As XmlDocument = New XmlDocument
        ' With no resolver, DTDs or external entities referenced by the posted XML are not fetched
        ' while it loads.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(strValue)

        Dim i As Integer = 0

        For i = 0 To xmlDoc.DocumentElement.ChildNodes.Count - 1
            Dim xmlNode As XmlNode = xmlDoc.DocumentElement.ChildNodes(i)
            ' Child nodes lacking either the id or the c attribute are skipped.
            If (IsNothing(xmlNode.Attributes("id")) Or IsNothing(xmlNode.Attributes("c"))) = False Then
                Dim oWeighting As IWeighting = WeightingFactory.GetWeighting
                Dim strCaption As String = xmlNode.Attributes("c").Value
                ' Captions are cut to 50 characters: a 60-character caption keeps only its first
                ' 50.
                If strCaption.Length > 50 Then
                    strCaption = strCaption.Substring(0, 50)
                End If
                With oWeighting
                    .IdFromSurveyFile = CType(xmlNode.Attributes("id").Value, Integer)
                    CType(oWeighting, SyvonixDAL.IDbObject).Name = strCaption
                    .SurveyId = Me.m_nSurveyId
                    ' A failed save doesn't stop the loop. Each failure appends its message, or
                    ' "Unknown", to the description, and m_nErrorId stays -1.
                    If CType(oWeighting, SyvonixDAL.IDbObject).Save = False Then
                        m_nErrorId = -1
                        Dim strException As String = "Unknown"
                        If IsNothing(CType(oWeighting, SyvonixCommon.IExceptionnable).LastException) = False Then
                            strException = System.Web.HttpUtility.HtmlEncode(CType(oWeighting, SyvonixCommon.IExceptionnable).LastException.Message) & "<br>"
                        End If
                        m_strErrorDescription &= strException
                    End If
                End With
            End If
        Next i

        ' The survey is reloaded after the loop, whether or not every save succeeded.
        Dim oSurvey As ISurvey = SurveyFactory.GetSurvey(Me.m_nSurveyId)
        oSurvey.Reload()
    End Sub

    Private Sub GetContextualMenu()
        Dim oMenuCustom As csJSMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        oMenuCustom.MenuBarName = "MyContextMenu"

        'init menu
        oMenuCustom.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRename", Me.m_MyTranslation("mnuRename")))
        ' Items are looked up by name right after being added, to set their icon and action
        ' strings.
        oMenuCustom("mnuRename").IconSrc = "../../../Styles/Images/Icon16x/Rename.png"
        oMenuCustom("mnuRename").Action = "rename"

        oMenuCustom.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))


        oMenuCustom.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCheckAll", Me.m_MyTranslation("mnuCheckedAll")))
        oMenuCustom("mnuCheckAll").Action = "checkAll"

        oMenuCustom.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuUncheckAll", Me.m_MyTranslation("mnuUncheckedAll")))
        oMenuCustom("mnuUncheckAll").Action = "unCheckAll"

        ' The menu's script is appended after the MenuBar setup that Page_Load wrote first.
        m_strContextualMenu &= oMenuCustom.GetJSMenu(False)
    End Sub
End Class
