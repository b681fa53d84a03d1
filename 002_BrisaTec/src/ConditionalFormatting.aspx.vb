Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Text

Partial Public Class ConditionalFormatting
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Separator between conditions in the "c" parameter. Each condition's fields are separated by
    ''' "|", and the colour entries are written as key=value.
    ''' </summary>
    Private Const SEPARATOR_CONDITION As String = "§"
    Private Const SEPARATOR_PROPERTIES As String = "|"
    Private Const SEPARATOR_KEY_VALUE As String = "="

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strConditionals As String = String.Empty
    Protected m_strCalculationKey As String = String.Empty
    ''' <summary>
    ''' Decides whether TreatAjaxCall writes the edited calculation back to "Calculation" or into
    ''' the "Calculations" collection.
    ''' </summary>
    Protected m_isComingFromContextMenu As Boolean = False
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()


    ''' <summary>
    ''' Running id given to each condition emitted as script. It starts at 0 for each request, so
    ''' the first condition gets id 1.
    ''' </summary>
    Private m_nLastId As Integer = 0

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
     Handles MyBase.Load
        ' A non-empty "k" holds a calculation's unique identifier, which means the page was opened
        ' from the context menu. A missing parameter is Nothing, which VB compares equal to
        ' String.Empty, so it falls to the Else branch.
        Dim strCalculationId As String = Request.Params("k")
        Dim currentCalculation As Analysis.XTab.ICalculation = Nothing

        If (strCalculationId <> String.Empty) Then
            'Set the calculation in cache
            Me.m_isComingFromContextMenu = True
            ' Finds the calculation in the cached collection and makes it the current
            ' "Calculation", so pages that read that key see the same object.
            currentCalculation = CType(SyvonixCommon.WebCache.GetValue("Calculations"), Analysis.XTab.ICalculationCollection).GetFromUniqueIdentifier(strCalculationId)
            SyvonixCommon.WebCache.SetValue("Calculation", currentCalculation)
        Else
            'Get the current calculation
            currentCalculation = CType(SyvonixCommon.WebCache.GetValue("Calculation"), Analysis.XTab.ICalculation)
        End If

        Dim isAsynch As Boolean = False

        ' In an asynchronous post the client sends "cm" back, and that value replaces the flag set
        ' from "k" above. The flag therefore follows what the client reports.
        If (Request.Params("asynch") <> String.Empty) Then
            isAsynch = CType(Request.Params("asynch"), Boolean)
            Me.m_isComingFromContextMenu = CType(Request.Params("cm"), Boolean)
        End If

        ' An asynchronous call saves the posted conditions and ends the response. A normal load
        ' fills the fields the page markup renders.
        If (isAsynch) Then
            TreatAjaxCall(currentCalculation)
        Else
            m_strCalculationKey = currentCalculation.UniqueIdentifier

            'Parsing data to define javascript data structure
            Me.m_strConditionals = GetConditionAsJavascript(currentCalculation.ConditionalFormattings)
        End If
    End Sub

    ''' <summary>
    ''' Replaces every condition on the calculation with those posted in "c", so an empty or missing
    ''' "c" leaves the calculation with no conditions. It then stores the result in the cache entry
    ''' chosen by m_isComingFromContextMenu.
    ''' </summary>
    Private Sub TreatAjaxCall(ByVal Calculation As Analysis.XTab.ICalculation)
        Dim aParamConditions() As String
        Dim i As Integer

        'Flush all condition setup before setting the new ones
        Calculation.ConditionalFormattings.Clear()

        'Parsing condition parameter to add each conditional type
        If (Request.Params("c") <> String.Empty) Then
            ' For example, "1|5||0|true,false,false|b§2|10|20|1|false,true,true|fC=#FF0000" gives
            ' two conditions. They are added in posted order.
            aParamConditions = Request.Params("c").Split((New Char() {CChar(SEPARATOR_CONDITION)}))
            For i = 0 To aParamConditions.Length - 1
                Calculation.ConditionalFormattings.Add(Me.GetCondition(aParamConditions(i)))
            Next
        End If

        ' Update the cache : calculation or calculations
        If (Not Me.m_isComingFromContextMenu) Then
            'The calculation in cache must be updated
            SyvonixCommon.WebCache.SetValue("Calculation", Calculation)
        Else
            'The calculations in cache must be updated
            Dim calculations As Analysis.XTab.ICalculationCollection = CType(SyvonixCommon.WebCache.GetValue("Calculations"), Analysis.XTab.ICalculationCollection)
            ' The edited calculation is pushed back into the collection, and the collection is
            ' stored again under "Calculations".
            calculations.Update(Calculation)
            SyvonixCommon.WebCache.SetValue("Calculations", calculations)
        End If

        ' Clears any buffered output, answers with a fixed "<r>0</r>" body, and ends the request
        ' so the page markup is never rendered for an async call.
        Response.Clear()
        Response.Write("<r>0</r>")
        Response.End()
    End Sub

    ''' <summary>
    ''' Parses one positional condition: type|valueA|valueB|extentTo|crossTab,totalRow,totalCol,
    ''' then any number of style tokens. An empty field keeps the factory default. With fewer than
    ''' five fields the default condition is returned and still added by TreatAjaxCall.
    ''' </summary>
    Private Function GetCondition(ByVal Param As String) As Analysis.XTab.IConditionalFormatting

        Dim newCondition As Analysis.XTab.IConditionalFormatting = Analysis.XTab.CalculationFactory.GetConditionalFormatting

        Dim aCondition() As String = Param.Split(CChar(SEPARATOR_PROPERTIES))

        'Check if condition array has the right length
        If (aCondition.Length < 5) Then
            Return newCondition
        End If

        If (aCondition(0) <> String.Empty) Then
            ' The type arrives as its integer value, matching how GetConditionAsJavascript writes
            ' it with CInt.
            newCondition.ConditionType = CType(CInt(aCondition(0)), Analysis.XTab.eConditionalFormattingType)
        End If
        If (aCondition(1) <> String.Empty) Then
            newCondition.ValueA = SyvonixCommon.Converter.ToDouble(aCondition(1))
        End If
        If (aCondition(2) <> String.Empty) Then
            newCondition.ValueB = SyvonixCommon.Converter.ToDouble(aCondition(2))
        End If
        If (aCondition(3) <> String.Empty) Then
            newCondition.ExtentTo = CType(CInt(aCondition(3)), Analysis.XTab.eConditionalFormattingExtentTo)
        End If
        If (aCondition(4) <> String.Empty) Then
            ' Three comma-separated booleans in a fixed order: cross tab, total row, total column.
            ' "true,false,true" sets cross tab and total column only.
            Dim calculateOn As String() = aCondition(4).Split(CChar(","))
            newCondition.IsCrossTab = SyvonixCommon.Converter.ToBoolean(calculateOn(0))
            newCondition.IsTotalRow = SyvonixCommon.Converter.ToBoolean(calculateOn(1))
            newCondition.IsTotalColumn = SyvonixCommon.Converter.ToBoolean(calculateOn(2))
        End If

        Dim i As Integer
        ' Fields after the fifth are style tokens in any order. "b", "i" and "u" turn on bold,
        ' italic and underline. "fC=" and "bC=" set the fore and back colours. Any other token is
        ' ignored, so "b|u|bC=#FFFF00" gives bold, underlined text on the given background.
        For i = 5 To aCondition.Length - 1
            If (aCondition(i) = "b") Then
                newCondition.Formatting.isBold = True
            ElseIf (aCondition(i) = "i") Then
                newCondition.Formatting.isItalic = True
            ElseIf (aCondition(i) = "u") Then
                newCondition.Formatting.isUnderline = True
            ElseIf (aCondition(i).IndexOf("=") <> -1) Then
                Dim splitted() As String = aCondition(i).Split(CChar(SEPARATOR_KEY_VALUE))
                If (splitted.Length > 1) Then
                    If (splitted(0) = "fC") Then
                        newCondition.Formatting.HexaForeColor = splitted(1)
                    ElseIf (splitted(0) = "bC") Then
                        newCondition.Formatting.HexaBackColor = splitted(1)
                    End If
                End If
            End If
        Next

        Return newCondition
    End Function

    ''' <summary>
    ''' Concatenates one script statement per condition in collection order. Each call raises
    ''' m_nLastId, so the ids run 1, 2, 3 and so on.
    ''' </summary>
    Private Function GetConditionAsJavascript(ByVal Conditions As Analysis.XTab.IConditionalFormattingCollection) As String
        Dim results As New StringBuilder()

        Dim condition As Analysis.XTab.IConditionalFormatting
        For Each condition In Conditions
            results.Append(Me.GetConditionAsJavascript(condition))
        Next condition

        Return results.ToString()
    End Function

    Private Function GetConditionAsJavascript(ByVal Condition As Analysis.XTab.IConditionalFormatting) As String
        Dim strConditionals As String = String.Empty
        Dim conditionFormatting As SyvonixSurvey.IItemFormatting = Condition.Formatting
        ' Booleans are lower-cased to become script literals. The colours are escaped because they
        ' are placed inside single-quoted script strings.
        strConditionals = String.Format("new ConditionalStyle({0},{1},{2},'{3}','{4}')", conditionFormatting.isBold.ToString().ToLower(), conditionFormatting.isItalic.ToString().ToLower(), conditionFormatting.isUnderline.ToString().ToLower(), HttpUtility.JavaScriptStringEncode(conditionFormatting.HexaForeColor), HttpUtility.JavaScriptStringEncode(conditionFormatting.HexaBackColor))
        conditionFormatting = Nothing

        Me.m_nLastId += 1
        ' Arguments follow the same order GetCondition parses. The values use culture formatting,
        ' so a comma decimal becomes a dot: 2,5 is written as the literal 2.5.
        Return String.Format("ConditionalHandler.add(new Conditional({0},{1},{2},{3},{4},new ConditionalCalculateOn({5},{6},{7}),{8}));" & ControlChars.CrLf,
                                         m_nLastId,
                                         CInt(Condition.ConditionType),
                                         Condition.ValueA.ToString.Replace(",", "."),
                                         Condition.ValueB.ToString.Replace(",", "."),
                                         CInt(Condition.ExtentTo),
                                         Condition.IsCrossTab.ToString().ToLower(),
                                         Condition.IsTotalRow.ToString().ToLower(),
                                         Condition.IsTotalColumn.ToString().ToLower(),
                                         strConditionals)
    End Function


End Class
