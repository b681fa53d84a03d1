''' <summary>
''' Shows and saves the groups and surveys from which a plug-in may be accessed. On first load the
''' plug-in id comes from PlugId, and on postback from the posted PlugInId field. On postback, the
''' access type and the posted group and survey id lists are stored before both lists are rebuilt,
''' so the checkboxes reflect the saved state. Each list binds a repeater to hashtables with Id,
''' Caption and Checked keys.
''' </summary>
Public Class PlugInPropertiesAccessMode
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_MyPlugIn As csPlugIn
    Protected m_nPlugInId As Integer = 0
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_nPlugInId = CInt(Request.Params("PlugId"))
        ' The postback form carries the id in its own field, so PlugId is not needed after the
        ' first request.
        If IsPostBack Then m_nPlugInId = CInt(Request.Params("PlugInId"))
        m_MyPlugIn = New csPlugIn(m_nPlugInId)
        If Me.IsPostBack Then
            ' cmbAccessType must post the numeric value of csPlugIn.eAccessType.
            m_MyPlugIn.AccessType = CType(Request.Params("cmbAccessType"), csPlugIn.eAccessType)
            ' The group and survey lists are passed to csPlugIn as posted; Save is then called to
            ' store the plug-in.
            m_MyPlugIn.SaveGroupsAndSurveys(Request.Params("GroupIds"), Request.Params("SurveyIds"))
            m_MyPlugIn.Save()
        End If
        Me.LoadGroups()
        Me.LoadSurveys()
    End Sub

    Private Sub LoadGroups()
        Dim arrGroups As ArrayList = New ArrayList
        Dim strSQLSelectGroups As String = "Select * from AV_Groups where isDeleted=0 order by GroupName"
        Dim rsGroups As System.Data.IDataReader = SyvonixDAL.QueryFactory.GetQuery.GetReader(strSQLSelectGroups)
        Dim MyGroupHash As Hashtable
        ' A missing reader leaves the list empty, but the repeater is still bound, so it renders
        ' no rows.
        If Not IsNothing(rsGroups) Then
            While rsGroups.Read
                MyGroupHash = New Hashtable
                MyGroupHash.Add("Id", rsGroups("GroupId"))
                MyGroupHash.Add("Caption", rsGroups("GroupName"))
                ' Checked holds " checked" or an empty string, pasted into the checkbox tag by the
                ' repeater template.
                MyGroupHash.Add("Checked", IIf(m_MyPlugIn.isAccessAllowForGroup(CInt(rsGroups("GroupId"))), " checked", ""))
                arrGroups.Add(MyGroupHash)
            End While
            rsGroups.Close()
        End If
        ' Bound after any postback save, so the boxes show the access rules just stored.
        rptGroups.DataSource = arrGroups
        rptGroups.DataBind()
    End Sub

    Private Sub LoadSurveys()
        Dim arrSurveys As ArrayList = New ArrayList
        Dim strSQLSelectSurveys As String = "Select * from AV_Surveys where isDeleted=0 order by Name"
        Dim rsSurveys As System.Data.IDataReader = SyvonixDAL.QueryFactory.GetQuery.GetReader(strSQLSelectSurveys)
        Dim MySurveyHash As Hashtable
        If Not IsNothing(rsSurveys) Then
            While rsSurveys.Read
                MySurveyHash = New Hashtable
                MySurveyHash.Add("Id", rsSurveys("SurveyId"))
                MySurveyHash.Add("Caption", rsSurveys("Name"))
                ' Only surveys not flagged deleted are listed, ordered by name, mirroring the
                ' group list.
                MySurveyHash.Add("Checked", IIf(m_MyPlugIn.isAccessAllowForSurvey(CInt(rsSurveys("SurveyId"))), " checked", ""))
                arrSurveys.Add(MySurveyHash)
            End While
            rsSurveys.Close()
        End If
        rptSurveys.DataSource = arrSurveys
        rptSurveys.DataBind()
    End Sub


End Class
