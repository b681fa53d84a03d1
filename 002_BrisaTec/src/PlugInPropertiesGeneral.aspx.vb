''' <summary>
''' Shows and saves a plugin's general settings. On first load the plugin id comes from "PlugId". On
''' postback it comes from the posted "PlugInId", and SavePlugIn writes the form fields before
''' anything is read, so the page then shows the stored result. SavePlugIn replaces m_nPlugInId with
''' the saved object's Id, so Page_Load loads that record. LoadMenuItems must run after m_MyPlugIn
''' is set, because it uses its DisplayOnMenu to pick the selected menu option. A failed save leaves
''' its code and message in the error fields for the markup to use.
''' </summary>
Public Class PlugInPropertiesGeneral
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
    ''' <summary>
    ''' Holds 0 normally and is set to -1 only when Save fails in SavePlugIn.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    ''' <summary>
    ''' The failure message from GetError.MessageForJS, filled only together with m_nErrorId = -1.
    ''' </summary>
    Protected m_strErrorDescription As String = ""
    Protected m_MyPlugIn As csPlugIn
    ''' <summary>
    ''' HTML option elements built by LoadMenuItems for the menu dropdown.
    ''' </summary>
    Protected m_strMenuItem As String = ""
    Protected m_nPlugInId As Integer = 0
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A missing "PlugId" gives Nothing, which CInt turns into 0, so the page opens on a plugin
        ' with Id 0.
        m_nPlugInId = CInt(Request.Params("PlugId"))
        If IsPostBack Then
            m_nPlugInId = CInt(Request.Params("PlugInId"))
            SavePlugIn()
        End If

        m_MyPlugIn = New csPlugIn(m_nPlugInId)
        ' An Id of 0 after loading gets the translated "txtNew" caption as its displayed name.
        If m_MyPlugIn.Id = 0 Then
            m_MyPlugIn.Name = m_MyTranslation("txtNew")
        End If

        LoadMenuItems()

    End Sub

    Private Sub LoadMenuItems()

        Dim sQuery As String = "Select * from AV_Menus where AsPlugIn<>0 order by [MenuOrder]"
        Dim oQuery As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery
        Dim oReader As IDataReader
        Dim sSelected As String
        ' The "-1" option is always first, so the list has it even if the reader comes back
        ' Nothing.
        m_strMenuItem = "<option value=""-1"">" & m_MyTranslation("optNoneM") & "</option>"
        oReader = oQuery.GetReader(sQuery)
        If IsNothing(oReader) Then
            Exit Sub
        End If
        While oReader.Read
            sSelected = ""
            ' Matching is on the menu's Name, so the row whose Name equals DisplayOnMenu gets "
            ' selected" (e.g. DisplayOnMenu "Tools" marks the "Tools" row).
            If oReader("Name") = m_MyPlugIn.DisplayOnMenu Then
                sSelected = " selected"
            End If
            m_strMenuItem &= "<option" & sSelected & " value=""" & oReader("Name") & """>" & m_MyTranslation(oReader("TranslationKey")) & "</option>"
        End While
        oReader.Close()
    End Sub

    Private Sub SavePlugIn()
        ' The object is loaded from m_nPlugInId first, so properties the form does not post keep
        ' their stored values.
        Dim MyPlugIn As csPlugIn = New csPlugIn(m_nPlugInId)

        With MyPlugIn
            .Name = Request.Params("txtName")
            .Description = Request.Params("txtDescription")
            .Url = Request.Params("txtUrl")
            .IconSrc = Request.Params("txtIconSrc")
            .DisplayOnMenu = Request.Params("cmbDisplayOnMenu")
            .AccessType = CInt(Request.Params("AccessType"))
            ' An unchecked checkbox is not posted; Nothing compared with "" counts as equal, so
            ' the flag becomes False.
            .isInToolBar = IIf(Request.Params("chkIsInToolBar") <> "", True, False)
            .AlwaysReload = IIf(Request.Params("chkIsAlwaysReload") <> "", True, False)
            .LoadOnBackground = IIf(Request.Params("chkIsLoadOnBackground") <> "", True, False)
            .ViewMode = CInt(Request.Params("cmbViewMode"))
            .PopupType = CInt(Request.Params("cmbPopupType"))
            ' If short-circuits, so CInt runs only on a non-empty value; an empty or missing box
            ' stores 0.
            .Width = If(Request.Params("txtWidth") <> "", CInt(Request.Params("txtWidth")), 0)
            .Height = If(Request.Params("txtHeight") <> "", CInt(Request.Params("txtHeight")), 0)
            .Left = If(Request.Params("txtLeft") <> "", CInt(Request.Params("txtLeft")), 0)
            .Top = If(Request.Params("txtTop") <> "", CInt(Request.Params("txtTop")), 0)
            .PopupProperties = Request.Params("txtPopupProperties")
            .isDisabled = IIf(Request.Params("chkIsDisabled") <> "", True, False)
            If Not .Save Then
                m_nErrorId = -1
                m_strErrorDescription = .GetError.MessageForJS
            End If
        End With
        ' Page_Load then reloads by this Id rather than by the posted one.
        m_nPlugInId = MyPlugIn.Id
    End Sub

End Class
