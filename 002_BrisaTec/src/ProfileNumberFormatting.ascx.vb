Partial Class ProfileNumberFormatting
	Inherits System.Web.UI.Page

	''' <summary>
	''' Set once per page instance, before Page_Load reads it.
	''' </summary>
	Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
	Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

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
	''' Runs on every request, postbacks included, as there is no IsPostBack check. Each editor
	''' gets a different suffix, 0, 1 or 2, and a translated title.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		With Me.nbrCount
			.NameSuffix = "0"
			.Title = m_MyTranslation("lblCounts")
		End With
		With Me.nbrPerc
			.NameSuffix = "1"
			.Title = m_MyTranslation("lblPercentage")
		End With
		With Me.nbrReal
			.NameSuffix = "2"
			.Title = m_MyTranslation("lblOtherNumbers")
		End With
	End Sub

End Class
