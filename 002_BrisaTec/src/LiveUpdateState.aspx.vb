Partial Class LiveUpdateState
    Inherits System.Web.UI.Page

#Region " Fields "
    'creation des variables visibles pour toutes les méthodes...
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_isManualUpdate As Boolean = False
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
        'on recupere le type d'update 
        If Request.Params("isManualUpdate") <> "0" Then m_isManualUpdate = True
        CheckStateOfUpdate()
    End Sub

    Private Sub CheckStateOfUpdate()
        If GetStateOfUpdate() = SyvonixCommon.Constants.eUpdateState.ATERMINER Then
            cleanServerResources()
        End If
    End Sub

#End Region

End Class
