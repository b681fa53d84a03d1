''' <summary>
''' Loads a language and prepares the language properties form, whose markup reads the protected
''' string fields. The language is looked up by the LanguageId query string value, or the default
''' one is taken when that value is missing or empty. The Action parameter then selects the form
''' title. In Add mode, it also sets default separators, marks the new language disabled, and builds
''' the culture drop-down through LoadLCID and LCIDComparer. The header control MyBaseline receives
''' the title and icon only after the action has been handled, so every action gets its own title.
''' </summary>
Public Class LanguageProperties
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected MyLanguage As SyvonixCommon.ILanguage = Nothing
    ''' <summary>
    ''' Field default only; Page_Load always overwrites it from the Action parameter.
    ''' </summary>
    Protected m_nActionId As eAction = eAction.Edit
    Protected m_strFormTitle As String = String.Empty
    Protected m_strLCID As String = String.Empty
    ''' <summary>
    ''' Either empty or " checked" with a leading space, so the markup can append it directly inside
    ''' a checkbox input tag.
    ''' </summary>
    Protected m_strIsRightToLeft As String = String.Empty
    Protected m_strIsDisabled As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Public Enum eAction
        Add
        Edit
        Import
        Export
    End Enum

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Request.QueryString("LanguageId") <> String.Empty Then
            MyLanguage = SyvonixCommon.LanguageFactory.GetLanguage(CInt(Request.QueryString("LanguageId")))
        Else
            MyLanguage = SyvonixCommon.LanguageFactory.GetLanguage()
        End If

        ' The parameter must hold the numeric enum value (0 Add, 1 Edit, 2 Import, 3 Export); a
        ' non-numeric value throws an InvalidCastException.
        m_nActionId = CType(Request.Params("Action"), eAction)
        Select Case m_nActionId
            Case eAction.Add
                m_strFormTitle = m_MyTranslation("mnuAddLanguage")
                ' A new language starts with comma thousands and dot decimals, and stays disabled
                ' until it is switched on.
                MyLanguage.ThousandSeparator = ","
                MyLanguage.DecimalSymbol = "."
                MyLanguage.IsDisabled = True
                LoadLCID()
            Case eAction.Edit
                m_strFormTitle = m_MyTranslation("frmLanguageProperties")
            Case eAction.Import
                m_strFormTitle = m_MyTranslation("mnuImportTranslation")
            Case eAction.Export
                m_strFormTitle = m_MyTranslation("mnuExportTranslation")
        End Select

        ' Runs after the Select, so in Add mode the disabled box is always pre-checked.
        If MyLanguage.IsDisabled Then m_strIsDisabled = " checked"
        If MyLanguage.IsRightToLeft Then m_strIsRightToLeft = " checked"

        MyBaseline.Title = m_strFormTitle
        MyBaseline.Description = String.Empty
        MyBaseline.IconSrc = "../../../Styles/Images/Icon32x/Language.png"

    End Sub

    Private Sub LoadLCID()
        Dim query As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery()
        Dim query_string As String = "SELECT LanguageId FROM AV_Language"
        Dim my_reader As System.Data.IDataReader = query.GetReader(query_string)
        ' Keys are the LanguageId values already stored, so each culture can be checked against
        ' them with one lookup.
        Dim existing_lang As New Hashtable

        ' On récupère dans la table des langues, les langues déjà présentes
        While my_reader.Read()
            existing_lang.Add(my_reader("LanguageId"), True)
        End While

        my_reader.Close()

        ' Reset so that the option list holds only the cultures found by this call.
        m_strLCID = String.Empty

        ' Récupération des langues non présentes
        Dim cult_info() As System.Globalization.CultureInfo
        cult_info = System.Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.AllCultures)
        ' Sorted before filtering so that the options come out alphabetically by English name.
        Array.Sort(cult_info, New LCIDComparer())

        Dim nLoop As Integer = 0
        For nLoop = 0 To cult_info.Length - 1
            Dim cult As System.Globalization.CultureInfo = cult_info(nLoop)
            ' Neutral cultures (language without region, such as plain English) are left out.
            ' Cultures whose LCID already exists as a LanguageId are also left out, so only
            ' addable cultures are offered.
            If Not existing_lang.ContainsKey(cult.LCID) AndAlso Not cult.IsNeutralCulture Then
                m_strLCID += csFormatting.GetSelectOption(cult.LCID, cult.EnglishName & " " & cult.NativeName, False, "")
                cult = Nothing
            End If
        Next

    End Sub


    Private Class LCIDComparer
        Implements System.Collections.IComparer
        ''' <summary>
        ''' Orders cultures by EnglishName, then by NativeName as a tie-break. It returns 0 only
        ''' when both names match. The string comparisons follow the module's Option Compare
        ''' setting, which is binary by default.
        ''' </summary>
        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim culX As System.Globalization.CultureInfo = CType(x, System.Globalization.CultureInfo)
            Dim culY As System.Globalization.CultureInfo = CType(y, System.Globalization.CultureInfo)

            If culX.EnglishName < culY.EnglishName Then
                Return -1
            ElseIf culX.EnglishName > culY.EnglishName Then
                Return 1
            ElseIf culX.NativeName < culY.NativeName Then
                Return -1
            ElseIf culX.NativeName > culY.NativeName Then
                Return 1
            Else
                Return 0
            End If

        End Function
    End Class

End Class
