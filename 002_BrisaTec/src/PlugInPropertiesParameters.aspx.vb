''' <summary>
''' Shows and saves which parameters a plugin uses. The plugin is built once in Page_Load. On
''' postback SaveParameters sets each parameter's isOnPlugIn flag from a checkbox named "chk" plus
''' its ParamId and persists them all. LoadParameters then reads the same object and binds three
''' repeaters. Each repeater row is a Hashtable with Id, Caption and a Checked fragment (" checked"
''' or "") that is written straight into the checkbox tag. Because save runs before load on the same
''' object, the page shows the posted state.
''' </summary>
Public Class PlugInPropertiesParameters
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents rptUserParams As System.Web.UI.WebControls.Repeater
    Protected WithEvents rptSurveyParams As System.Web.UI.WebControls.Repeater
    Protected WithEvents rptOtherParams As System.Web.UI.WebControls.Repeater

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
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_nPlugInId = CInt(Request.Params("PlugId"))
        If IsPostBack Then
            m_nPlugInId = CInt(Request.Params("PlugInId"))
        End If
        ' Must come before SaveParameters, which walks this object's parameter list.
        m_MyPlugIn = New csPlugIn(m_nPlugInId)
        If IsPostBack Then
            SaveParameters()
        End If
        LoadParameters()

    End Sub

    Private Sub LoadParameters()
        'Reset list
        Dim arrUsersParams As ArrayList = New ArrayList
        Dim arrSurveyParams As ArrayList = New ArrayList
        Dim arrOthersParams As ArrayList = New ArrayList
        Dim oParamList As Hashtable

        ' A plugin with zero parameters skips the loop and binds all three repeaters to empty
        ' lists.
        For i As Integer = 0 To m_MyPlugIn.ParametersCount - 1
            oParamList = New Hashtable()
            With m_MyPlugIn(i)
                oParamList.Add("Id", .ParamId)
                oParamList.Add("Caption", .Caption)
                oParamList.Add("Checked", IIf(.isOnPlugIn, " checked", ""))
            End With
            ' Type picks the repeater. Types other than the four listed are dropped.
            Select Case m_MyPlugIn(i).Type
                Case csPlugInParameter.eParamType.UserInfos
                    arrUsersParams.Add(oParamList)
                Case csPlugInParameter.eParamType.SurveyInfos
                    arrSurveyParams.Add(oParamList)
                ' Custom and OtherInfos share the "other" repeater. A Custom parameter shows its
                ' Name instead of its Caption, and one with an empty Name is left out.
                Case csPlugInParameter.eParamType.Custom, csPlugInParameter.eParamType.OtherInfos
                    Dim bValid As Boolean = True
                    'Check is free Custom parameter
                    If m_MyPlugIn(i).Type = csPlugInParameter.eParamType.Custom Then
                        oParamList("Caption") = m_MyPlugIn(i).Name
                    End If
                    ' And evaluates both sides, but both are plain property reads, so the result
                    ' is the same as AndAlso.
                    If m_MyPlugIn(i).Type = csPlugInParameter.eParamType.Custom And m_MyPlugIn(i).Name = "" Then
                        bValid = False
                    End If
                    If bValid Then
                        arrOthersParams.Add(oParamList)
                    End If
            End Select
        Next

        With rptUserParams
            .DataSource = arrUsersParams
            .DataBind()
        End With

        With rptSurveyParams
            .DataSource = arrSurveyParams
            .DataBind()
        End With

        With rptOtherParams
            .DataSource = arrOthersParams
            .DataBind()
        End With
    End Sub

    Private Sub SaveParameters()
        For i As Integer = 0 To m_MyPlugIn.ParametersCount - 1
            With m_MyPlugIn(i)
                ' Unchecked boxes are not posted, so Nothing <> "" is False and the parameter is
                ' cleared; e.g. ParamId 7 is on only if "chk7" was sent non-empty.
                .isOnPlugIn = IIf(Request.Params("chk" & .ParamId) <> "", True, False)
            End With
        Next
        ' Persisted once, after every flag has been set.
        m_MyPlugIn.SaveParameters()
    End Sub

End Class
