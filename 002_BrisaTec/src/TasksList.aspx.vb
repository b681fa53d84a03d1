Option Explicit On 
Option Strict On

Imports SyvonixCommon.AppContext
Imports SyvonixCommon.AppConstants
Imports SyvonixCommon.WebAppHelper

''' <summary>
''' Summary description for TasksList
''' </summary>
Partial Public Class TasksList
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = GetTranslation()
    Protected m_nSurveyId As Integer = 0

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub
    
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        VBaselineTasksList.Title = m_MyTranslation("frmTasksList")
        VBaselineTasksList.Description = m_MyTranslation("lblTasksListDescription")
        VBaselineTasksList.IconSrc = "../../../Styles/Images/Icon32x/TasksFolder.png"

        m_nSurveyId = CInt(Request.Params("SurveyId"))

    End Sub

End Class
