Imports Analysis.XTab
Imports BrisaTec.Analysis.Variables
Imports BrisaTec.Studies
Public Class MainCalculationProperties
    Inherits System.Web.UI.Page

#Region "Constants"
    ''' <summary>
    ''' Passing "nF" or "nC" as "k" requests a new flat or cross calculation instead of looking up
    ''' an existing key.
    ''' </summary>
    Const KEY_NEW_FLAT As String = "nF"
    Const KEY_NEW_CROSS As String = "nC"
#End Region
#Region "Webcontrol"
    Protected WithEvents VBaselineProperties As VBaseline
#End Region
#Region "Protected variables"
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strCalculationKey As String = String.Empty
    ''' <summary>
    ''' When "kBef" is set, the asynch save inserts the edited calculation relative to that
    ''' calculation instead of updating it in place.
    ''' </summary>
    Protected m_strCalculationKeyBefore As String = String.Empty
    Protected m_nCalculationType As Integer = 0
#End Region
#Region "Privates variables"
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance
#End Region
#Region "Initialisation"
    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Cet appel de méthode est requis par le Concepteur Web Form.
        'Ne le modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub
#End Region
#Region "Page_Load"
    ''' <summary>
    ''' The page runs in two modes. The first load resolves a calculation and parks it in the web
    ''' cache under "Calculation". A later request with "asynch" set applies the posted values to
    ''' that cached calculation and saves it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        m_strCalculationKeyBefore = Request.Params("kBef")
        Dim bAsynch As Boolean = False
        If Request.Params("asynch") <> String.Empty Then
            bAsynch = CBool(Request.Params("asynch"))
        End If
        If bAsynch Then
            'AJAX call
            TreatAsynchCall()
        Else
            'Php or first call
            VBaselineProperties.Title = m_MyTranslation("frmCalculationProperties")
            VBaselineProperties.IconSrc = "../../../Styles/Images/Icon32x/Settings.png"
            m_strCalculationKey = Request.Params("k")
            Dim MyCalculation As Analysis.XTab.ICalculation = Nothing


            ' A new calculation is created by the factory with the matching structure, and the key
            ' is replaced by its unique identifier. An existing key is looked up in the cached
            ' "Calculations" collection.
            If m_strCalculationKey = KEY_NEW_FLAT Or m_strCalculationKey = KEY_NEW_CROSS Then
                'New calculation
                MyCalculation = Analysis.XTab.CalculationFactory.GetCalculation(IIf(m_strCalculationKey = KEY_NEW_FLAT, eCalculationStructure.Flat, eCalculationStructure.Cross))
                m_strCalculationKey = MyCalculation.UniqueIdentifier
            Else
                'Existing calculation
                Dim colCalculations As Analysis.XTab.ICalculationCollection = SyvonixCommon.WebCache.GetValue("Calculations")
                MyCalculation = colCalculations.GetFromUniqueIdentifier(m_strCalculationKey)
            End If
            ' The numeric calculation type is kept in a protected field for the page to use.
            m_nCalculationType = CInt(MyCalculation.GetCalculationType)

            'Save in cache
            SyvonixCommon.WebCache.SetValue("Calculation", MyCalculation)
        End If
    End Sub
#End Region
#Region "Asynch call"
    ''' <summary>
    ''' This requires an earlier first load that stored "Calculation" in the web cache. Each flag is
    ''' converted with CBool, so every flag parameter must carry boolean text.
    ''' </summary>
    Private Sub TreatAsynchCall()
        'Treat the asynchrone call
        Dim MyCalculation As Analysis.XTab.ICalculation = CType(SyvonixCommon.WebCache.GetValue("Calculation"), Analysis.XTab.ICalculation)
        MyCalculation.Name = Request.Params("n")
        MyCalculation.IsCrossTab = CBool(Request.Params("ct"))
        MyCalculation.IsRow = CBool(Request.Params("r"))
        MyCalculation.IsColumn = CBool(Request.Params("c"))
        MyCalculation.IsTotalImplicit = CBool(Request.Params("imp"))
        MyCalculation.IsHidden = CBool(Request.Params("h"))

        'Options
        Dim i As Integer = 0
        ' Indexes 0 to 2 are cast to eSubCalculationIndex. Only sub-calculations whose "c{i}"
        ' parameter is non-empty are changed. For example, "c1=5" sets sub-calculation 1's code to
        ' 5 and loads its properties from "lswu1".
        For i = 0 To 2
            If Request.Params("c" & CStr(i)) <> String.Empty Then
                MyCalculation(CType(i, Analysis.XTab.eSubCalculationIndex)).CalculationCode = CInt(Request.Params("c" & CStr(i)))
                MyCalculation(CType(i, Analysis.XTab.eSubCalculationIndex)).Properties.FromKey(Request.Params("lswu" & CStr(i)))
            End If
        Next

        SaveCalculationInCollection(MyCalculation)
    End Sub
#End Region
#Region "Save"
    ''' <summary>
    ''' The calculation is stored under "Calculation" only, without touching the collection, and the
    ''' response ends with "&lt;r&gt;0&lt;/r&gt;".
    ''' </summary>
    Private Sub SaveTemporary(ByVal Calculation As Analysis.XTab.ICalculation)
        SyvonixCommon.WebCache.SetValue("Calculation", Calculation)
        Response.Clear()
        Response.Write("<r>0</r>")
        Response.End()
    End Sub

    ''' <summary>
    ''' With "kBef", the calculation is marked selected and inserted relative to the calculation
    ''' with that key. Otherwise the collection updates it. The collection is then written back, the
    ''' working "Calculation" entry is removed, and the AJAX caller receives "&lt;r&gt;0&lt;/r&gt;".
    ''' </summary>
    Private Sub SaveCalculationInCollection(ByVal Calculation As Analysis.XTab.ICalculation)
        Dim MyCalculation As Analysis.XTab.ICalculation = Calculation
        Dim colCalculation As Analysis.XTab.ICalculationCollection = CType(SyvonixCommon.WebCache.GetValue("Calculations"), Analysis.XTab.ICalculationCollection)

        If m_strCalculationKeyBefore <> String.Empty Then
            Dim MyCalculationBefore As Analysis.XTab.ICalculation = colCalculation.GetFromUniqueIdentifier(m_strCalculationKeyBefore)
            MyCalculation.IsSelected = True
            colCalculation.Insert(MyCalculationBefore, MyCalculation)
        Else
            colCalculation.Update(MyCalculation)
        End If
        SyvonixCommon.WebCache.SetValue("Calculations", colCalculation)
        SyvonixCommon.WebCache.RemoveValue("Calculation")

        Response.Clear()
        Response.Write("<r>0</r>")
        Response.End()
    End Sub

    Private Sub DisplayCollection(ByVal Collection As Analysis.XTab.ICalculationCollection)
        Dim [Enum] As IEnumerator(Of Analysis.XTab.ICalculation) = Collection.GetEnumerator
        Do While [Enum].MoveNext
        Loop

    End Sub
#End Region
End Class
