Imports SyvonixUsers
Imports Analysis
Imports Analysis.Common
Imports Analysis.UserData
Imports SyvonixCommon
Imports SyvonixAnalysis.Server
Imports SyvonixAnalysis.UserData
Imports SyvonixSurvey

''' <summary>
''' Lists the loading options of one portfolio item in a repeater, one row per option with a select
''' showing Dynamic or Static.
''' </summary>
Public Class SavePortfolioLoadingOptions
    Inherits System.Web.UI.Page

#Region "Page Components"
    Protected WithEvents rptLoadingOptions As System.Web.UI.WebControls.Repeater
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance
#End Region

#Region "Sub classes"
    ''' <summary>
    ''' One repeater row: the option key, its loading type stored as an Integer, a translated
    ''' caption and a Display string that LoadRepeater always leaves empty.
    ''' </summary>
    Public Structure DataItem
        Public Key As String
        Public Value As Integer
        Public Caption As String
        Public Display As String

        Public Sub New(ByVal Key As String, ByVal Value As ePortfolioItemLoadingType, ByVal Caption As String, ByVal Display As String)
            Me.Key = Key
            Me.Value = Value
            Me.Display = Display
            Me.Caption = Caption
        End Sub

        ''' <summary>
        ''' Builds two option tags, Dynamic then Static, marking as selected the one equal to Value;
        ''' a Value that matches neither marks none.
        ''' </summary>
        Public Function ValueToHTML() As String
            Dim MyTranslation As Translation = AppContext.GetTranslation()
            Return csFormatting.GetSelectOption(ePortfolioItemLoadingType.ePortfolioItemLoadingOptionsDynamic, MyTranslation("optLoadingOptionsDynamic"), Me.Value = ePortfolioItemLoadingType.ePortfolioItemLoadingOptionsDynamic, "") & csFormatting.GetSelectOption(ePortfolioItemLoadingType.ePortfolioItemLoadingOptionsStatic, MyTranslation("optLoadingOptionsStatic"), Me.Value = ePortfolioItemLoadingType.ePortfolioItemLoadingOptionsStatic, "")
        End Function
    End Structure
#End Region

#Region "WebForm variables"
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_nPortfolioItemId As Integer = 0
#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The "pId" parameter is the portfolio item id; 0 means no existing item, so defaults are
        ' shown.
        m_nPortfolioItemId = Request.Params("pId")
        LoadRepeater()
    End Sub

    Private Sub LoadRepeater()

        Dim MyEnum As System.Collections.Generic.IEnumerator(Of System.Collections.Generic.KeyValuePair(Of String, ePortfolioItemLoadingType)) = Nothing
        ' An existing item shows its own stored options, while a new one shows the options derived
        ' from the current user's settings for the current survey.
        If m_nPortfolioItemId <> 0 Then
            MyEnum = PortfolioFactory.GetPortfolioItem(m_nPortfolioItemId).LoadingOptions.GetEnumerator()
        Else
            MyEnum = PortfolioFactory.GetPortfolioItemLoadingOptions(SurveySettingsFactory.GetByUser(AppContext.GetSurvey.Id, AppContext.GetUser).LoadingOptions).GetEnumerator
        End If
        Dim DataList As New ArrayList
        While MyEnum.MoveNext
            ' The caption key is "lblLoadOpt" followed by the option key, so an option keyed "k1"
            ' uses the translation "lblLoadOpt" & "k1".
            DataList.Add(New DataItem(MyEnum.Current.Key, MyEnum.Current.Value, m_MyTranslation("lblLoadOpt" & MyEnum.Current.Key), String.Empty))
        End While

        ' The ArrayList holds boxed DataItem values, in the order the enumerator returned them.
        rptLoadingOptions.DataSource = DataList

        rptLoadingOptions.DataBind()

    End Sub

End Class
