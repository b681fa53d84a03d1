Imports SyvonixCommon

Public Class RightProperties
    Inherits System.Web.UI.Page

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

    Private m_MyRight As SyvonixUsers.Right = Nothing
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strLastTabId As String = String.Empty
    Protected m_nRightId As Integer = 0
    Protected m_strRightName As String = String.Empty
    Protected m_strDefinition As String = String.Empty
    Protected m_strAuthorization As String = String.Empty
    Protected m_nActionId As eAction = eAction.None
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_strTranslations As String = String.Empty
    Protected m_strContextualMenu As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Protected m_hideAdminSection As Boolean = False

    ''' <summary>
    ''' Works out the right id, applies any posted save, then reads the name, definition and
    ''' authorizations to display; the save comes before the reads so the page shows the stored
    ''' result.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Récupère le id du droit
        If Request.Params("RightId") = String.Empty And Request.QueryString("nRightId") <> String.Empty Then
            ' Reached when RightId is missing from every request collection but nRightId is in the
            ' query string; VB treats a missing string as equal to String.Empty.
            m_nRightId = CInt(Request.QueryString("nRightId"))
        ElseIf Request.Form("RightId") <> String.Empty Then
            m_nRightId = CInt(Request.Form("RightId"))
        Else
            m_nRightId = CInt(Request.Params("RightId"))
        End If

        ' Users whose Administration right has any level other than Modify get the admin section
        ' hidden.
        If AppContext.GetRight.Administration("Administration").Level <> SyvonixUsers.Right.eLevel.Modify Then
            m_hideAdminSection = True
        End If

        'Détermine si on apporte des modifications sur le droit
        m_MyRight = New SyvonixUsers.Right(m_nRightId)
        ' A posted RightDefinition triggers the save; a plain page load only reads.
        If Request.Params("RightDefinition") <> String.Empty Then
            SaveRight()
        End If

        ' Id 0 means a right that has not been saved yet, so a translated placeholder name is
        ' shown instead.
        If m_nRightId = 0 Then m_strRightName = m_MyTranslation("txtNew") Else m_strRightName = m_MyRight.Name
        m_strDefinition = m_MyRight.Definition
        m_strAuthorization = m_MyRight.Authorizations

        ' When no definition is stored, the entity's own XML serialization becomes the starting
        ' definition.
        If m_strDefinition = String.Empty Then
            m_strDefinition = m_MyRight.ToXml
        End If

        m_strLastTabId = Request.Params("lastTabSelected")
        LoadTranslations()
    End Sub

    ''' <summary>
    ''' Builds comma-separated key:"caption" pairs from translation group 18 in the user's language,
    ''' e.g. key rightReports with caption Reports gives reports:"Reports", then appends a fixed
    ''' authorization entry last.
    ''' </summary>
    Private Sub LoadTranslations()
        Dim strSql As String = "SELECT * FROM AV_Translation where TranslationGroupId=" & 18 & " AND LanguageId=" & m_MyTranslation.LanguageId
        Dim _dr As IDataReader = SyvonixDAL.QueryFactory.GetQuery().GetReader(strSql)
        While _dr.Read()
            If m_strTranslations <> String.Empty Then
                m_strTranslations &= ","
            End If
            m_strTranslations &= _dr("TranslationKey").ToString.Replace("right", String.Empty).ToLower() & ":""" & _dr("TranslationCaption") & """"
        End While
        _dr.Close()
        ' The comma is added only when pairs already exist, so an empty group still yields a
        ' single well-formed entry.
        If m_strTranslations <> String.Empty Then
            m_strTranslations &= ","
        End If
        m_strTranslations &= "authorization :""BrisaTec Version 6"""
    End Sub

    ''' <summary>
    ''' Copies the posted name, definition and authorizations onto the loaded right and saves it; a
    ''' failed Save puts its exception message in the error fields, and a successful one is traced
    ''' with the right's id.
    ''' </summary>
    Private Sub SaveRight()
        '1. Mise à jour de l'entité
        m_nActionId = eAction.Save
        With m_MyRight
            .Name = Request.Params("txtName")
            .Definition = Request.Params("RightDefinition")
            .Authorizations = Request.Params("Authorization")
            '2. sauvegarde de la définition
            If Not .Save Then
                m_nErrorId = -1
                m_strErrorDescription = .LastException.Message
            Else
                mdUsefull.TraceInReport(csReportEvent.eEventType.SaveRight, 0, .Id, 0, 0)
            End If

        End With

        ' This is read after Save, so a right created from id 0 continues with the id the entity
        ' now holds.
        m_nRightId = m_MyRight.Id
    End Sub

    ''' <summary>
    ''' The two items run the client functions checkAll and uncheckAll.
    ''' </summary>
    Private Sub GetContextualMenu()
        '15/09/05 popup menu
        Dim mnu As csJSMenu
        mnu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        mnu.MenuBarName = "MyContextMenu"

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCheckedAll", m_MyTranslation("mnuCheckedAll")))
        mnu("mnuCheckedAll").Action = "checkAll"

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuUncheckedAll", m_MyTranslation("mnuUncheckedAll")))
        mnu("mnuUncheckedAll").Action = "uncheckAll"

        '-----------------------------
        m_strContextualMenu &= mnu.GetJSMenu(False)
        '/15/09/05

    End Sub

    Enum eAction
        None
        Save
        Add
        [Delete]
    End Enum

End Class
