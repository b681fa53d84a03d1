''' <summary>
''' Edits a plugin's per-language menu text, tooltip and popup title. On postback SaveTranslations
''' deletes every translation row for the plugin id. It then saves one csPlugInTranslation per child
''' of the posted "Translation" XML. After that, LoadTranslations runs for every language. It fills
''' m_strLanguages with option tags and m_strTranslations with JavaScript statements that build
''' Translation objects for the page script. Saving before loading makes the page show what was just
''' stored.
''' </summary>
Public Class PlugInPropertiesTranslation
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_MyPlugIn As csPlugIn
    Protected m_nPlugInId As Integer = 0
    ''' <summary>
    ''' JavaScript text, one "var t=new Translation(...)" statement per language.
    ''' </summary>
    Protected m_strTranslations As String = ""
    Protected m_strLanguages As String = ""
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_nPlugInId = CInt(Request.Params("PlugId"))
        If IsPostBack Then
            m_nPlugInId = CInt(Request.Params("PlugInId"))
            SaveTranslations()
        End If
        m_MyPlugIn = New csPlugIn(m_nPlugInId)
        LoadTranslations()

    End Sub

    Private Sub SaveTranslations()
        ' The rows are removed first, so a language missing from the posted XML ends up with no
        ' translation row.
        Dim sQuery As String = "Delete * from AV_PlugIn_Translation where PlugInId=" & m_nPlugInId

        SyvonixDAL.QueryFactory.GetQuery.Execute(sQuery)
        Dim oXML As Xml.XmlDocument = New Xml.XmlDocument
        ' Without a resolver the loader does not fetch external resources named in the posted
        ' document.
        oXML.XmlResolver = Nothing

        oXML.LoadXml(Request.Params("Translation"))
        Dim oNode As Xml.XmlNode
        Dim oTranslation As csPlugInTranslation

        ' Each child of the root needs "id", "menu", "toolTip" and "popupTitle" attributes; "id"
        ' must convert to an integer language id.
        For i As Integer = 0 To oXML.DocumentElement.ChildNodes.Count - 1
            oNode = oXML.DocumentElement.ChildNodes(i)
            oTranslation = New csPlugInTranslation
            With oTranslation
                .PlugInId = m_nPlugInId
                .LanguageId = CInt(oNode.Attributes("id").Value)
                .Menu = oNode.Attributes("menu").Value
                .ToolTip = oNode.Attributes("toolTip").Value
                .PopupTitle = oNode.Attributes("popupTitle").Value
                .Save()
            End With
        Next
    End Sub

    Private Sub LoadTranslations()
        Dim oLanguages As SyvonixCommon.ILanguageCollection

        oLanguages = SyvonixCommon.LanguageFactory.GetLanguageCollection
        For i As Integer = 0 To oLanguages.Count - 1
            ' LoadTranslation replaces m_MyPlugIn.Translation for this language, so it has to be
            ' read within the same loop pass.
            m_MyPlugIn.LoadTranslation(oLanguages(i).Id)
            m_strLanguages &= "<option value=""" & oLanguages(i).Id & """>" & oLanguages(i).Name & "</option>"
            With m_MyPlugIn.Translation
                ' JavaScriptStringEncode escapes quotes and backslashes so each text fits inside
                ' the double-quoted literal; e.g. two languages yield two options and two
                ' statements.
                m_strTranslations &= "var t=new Translation(" & .LanguageId & ",""" & System.Web.HttpUtility.JavaScriptStringEncode(.Menu) & """,""" & System.Web.HttpUtility.JavaScriptStringEncode(.ToolTip) & """,""" & System.Web.HttpUtility.JavaScriptStringEncode(.PopupTitle) & """);"
            End With
        Next
    End Sub
End Class
