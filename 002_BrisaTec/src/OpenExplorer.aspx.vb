Public Class OpenExplorer
    Inherits System.Web.UI.Page

#Region " Fields "
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_strLastPath As String = String.Empty
    Protected m_nTypeOfFile As csExplorer.eFileType = csExplorer.eFileType.SyvonixSurvey
    Protected m_strWindowTitle As String = String.Empty
    Protected m_strFileType As String = String.Empty
    Protected m_strContextualMenu As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
#End Region

#Region " Private "
    ''' <summary>
    ''' Initialize the controls in the current page.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Initializes the current page.
    ''' </summary>
    ''' <param name="sender">Sender object.</param>
    ''' <param name="e">The event args</param>
    ''' <remarks></remarks>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Cet appel de méthode est requis par le concepteur Web Form
        'Ne le modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Page load event.
    ''' </summary>
    ''' <param name="sender">Sender object.</param>
    ''' <param name="e">The event args</param>
    ''' <remarks></remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Request.Params("lastPath") <> "" Then
            m_strLastPath = System.Web.HttpUtility.JavaScriptStringEncode(Request.Params("lastPath"))
        End If

        If Request.Params("typeOfFile") <> "" Then
            m_nTypeOfFile = CType(Request.Params("typeOfFile"), csExplorer.eFileType)
        End If

        Select Case m_nTypeOfFile
            Case csExplorer.eFileType.All
                m_strWindowTitle = ""
                m_strFileType = csFormatting.GetSelectOption((-1), "All files", False, "")

            Case csExplorer.eFileType.SyvonixSurvey, csExplorer.eFileType.LayOut
                ' If the user does have the right to make dimensions, add it to the draw down list.
                m_strWindowTitle = m_MyTranslation("frmSurveySelection")

                m_strFileType = csFormatting.GetSelectOption(0, m_MyTranslation("optSyvonixFile"), False, "")

                If SyvonixCommon.AppContext.GetRight().Analyse("Waves").Visible Then
                    m_strFileType &= csFormatting.GetSelectOption(1, m_MyTranslation("optDimensionFile"), False, "")
                End If

            Case csExplorer.eFileType.Images
                m_strWindowTitle = m_MyTranslation("frmImageSelection")

                m_strFileType = csFormatting.GetSelectOption(99, m_MyTranslation("optImagesFiles"), False, "")
        End Select


        ' Prepare the contextual menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../Styles/css/MenuXp.css"";" & vbNewLine
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;" & vbNewLine
        m_strContextualMenu &= "var MyContextMenu = new MenuBar();" & vbNewLine
        GetContextualMenu()
    End Sub
#End Region

#Region " Methods "

    Private Sub GetContextualMenu()
        Dim MyMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")

        MyMenu.MenuBarName = "MyContextMenu"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Radio, "mnuThumbnails", m_MyTranslation("mnuThumbnails")))
        MyMenu("mnuThumbnails").Action = "function(){p_wndChild.showAsThumbnail();}"
        MyMenu("mnuThumbnails").GroupName = "grpView"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Radio, "mnuList", m_MyTranslation("mnuList")))
        MyMenu("mnuList").Action = "function(){p_wndChild.showAsList();}"
        MyMenu("mnuList").GroupName = "grpView"
        MyMenu("mnuList").Checked = True

        m_strContextualMenu &= MyMenu.GetJSMenu(False)
    End Sub


#End Region
End Class
