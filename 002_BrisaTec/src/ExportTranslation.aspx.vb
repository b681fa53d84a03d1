''' <summary>
''' Serves a page that exports translations for chosen groups and plug-ins, and lists the groups and
''' plug-ins to pick from on every request. On a postback, Page_Load first runs the export. The
''' export reads a language id and semicolon-separated group and plug-in ids from the request. It
''' then records either a relative URL to the produced file, or an error code with an HTML-safe
''' message, in protected fields. After that, LoadGroup and LoadPlugIns query the database and bind
''' the two repeaters, so the lists are rebuilt on postbacks too.
''' </summary>
Public Class LanguageExportation
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Public Enum eAction
        None
        Export
    End Enum

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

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
    ''' Current translation; its LanguageId selects which captions LoadGroup returns.
    ''' </summary>
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected WithEvents rptGroups As System.Web.UI.WebControls.Repeater
    Protected WithEvents rptPlugIns As System.Web.UI.WebControls.Repeater
    Protected m_nActionId As eAction = eAction.None
    ''' <summary>
    ''' 0 after a successful export, -1 after a failed one; stays 0 when no export ran.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_strTranslationFilePath As String = String.Empty
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If IsPostBack Then
            Me.m_nActionId = eAction.Export
            Me.ExportTranslation()
        End If

        Me.LoadGroup()
        Me.LoadPlugIns()
    End Sub

    Private Sub LoadGroup()
        Dim bd As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery()
        Dim strSql As String
        strSql = "SELECT AV_TranslationGroup.TranslationGroupId, AV_Translation.TranslationCaption, AV_Translation.LanguageId "
        strSql &= "FROM AV_Translation INNER JOIN AV_TranslationGroup ON AV_Translation.TranslationKey = AV_TranslationGroup.TranslationKey "
        ' Only the current language's captions are returned, and group ids of 0 or below are left
        ' out.
        strSql &= "WHERE AV_Translation.LanguageId=" & Me.m_MyTranslation.LanguageId & " and AV_TranslationGroup.TranslationGroupId>0"

        Dim dr As IDataReader = bd.GetReader(strSql)

        ' The repeater reads the rows during DataBind, so the reader can only be closed after
        ' binding.
        rptGroups.DataSource = dr
        rptGroups.DataBind()
        dr.Close()
    End Sub

    Private Sub LoadPlugIns()
        Dim bd As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery()
        Dim strSql As String
        strSql = "SELECT AV_PlugIns.PlugInId, AV_PlugIns.Name "
        strSql &= "FROM AV_PlugIns INNER JOIN AV_Translation ON AV_PlugIns.PlugInId = AV_Translation.PlugInId "
        ' Grouping collapses the inner join to one row per plug-in that has at least one
        ' translation row.
        strSql &= "GROUP BY AV_PlugIns.PlugInId, AV_PlugIns.Name "
        strSql &= "ORDER BY AV_PlugIns.Name;"

        Dim dr As IDataReader = bd.GetReader(strSql)
        If (IsNothing(dr) = True) Then Exit Sub

        rptPlugIns.DataSource = dr
        rptPlugIns.DataBind()
        dr.Close()
    End Sub


    Private Sub ExportTranslation()
        Dim objTranslation As SyvonixCommon.Translation = New SyvonixCommon.Translation(CType(Request.Params("nLanguageId"), Integer))
        'Get Group Ids
        Dim list_groupIds As ArrayList = New ArrayList()
        ' A trailing separator yields an empty entry: "3;7;" splits into "3", "7" and "", and only
        ' "3" and "7" are kept, still as strings. The parameter must be present, since Split is
        ' called on it directly.
        Dim strGroupIds() As String = Request.Params("GroupIds").Split(";"c)
        Dim i As Integer = 0
        For i = 0 To strGroupIds.Length - 1
            If (strGroupIds(i) = String.Empty) Then Continue For
            list_groupIds.Add(strGroupIds(i))
        Next i
        Dim list_plugInIds As ArrayList = New ArrayList()
        Dim strPlugInIds() As String = Request.Params("PlugInIds").Split(";"c)
        For i = 0 To strPlugInIds.Length - 1
            If (strPlugInIds(i) = String.Empty) Then Continue For
            list_plugInIds.Add(strPlugInIds(i))
        Next i

        'Export Translation
        Dim strFilePath As String = objTranslation.Export(list_groupIds, list_plugInIds)
        ' Export signals failure with an empty path. On success the file path is turned into a URL
        ' and prefixed with "../../../".
        If (strFilePath <> String.Empty) Then
            Me.m_nErrorId = 0
            Me.m_strErrorDescription = String.Empty
            Me.m_strTranslationFilePath = "../../../" & SyvonixCommon.AppContext.GetPathAsUrl(strFilePath)
        Else
            Me.m_nErrorId = -1
            ' Prefer the export's own exception text, HTML-encoded; otherwise fall back to the
            ' generic unknown-error message.
            If IsNothing(objTranslation.LastException) = False Then
                Me.m_strErrorDescription = System.Web.HttpUtility.HtmlEncode(objTranslation.LastException.Message)
            Else
                Me.m_strErrorDescription = New csError(csError.eCustomError.eUNKNOWN, "", "").MessageForJS
            End If
        End If
    End Sub
End Class
