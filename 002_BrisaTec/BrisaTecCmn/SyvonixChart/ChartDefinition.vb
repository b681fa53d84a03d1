Imports System.Xml

Namespace SyvonixChart

    ''' <summary>
    ''' Indexes ChartDefinition's two axes: X is element 0, Y is element 1.
    ''' </summary>
    Public Enum eAxis
        X = 0
        Y = 1
    End Enum

    ''' <summary>
    ''' ChartBuilder only tells JPEG apart; every other value is written as a .png file.
    ''' </summary>
    Public Enum eImageFormat
        PNG = 0
        JPEG = 1
        FLASH = 2
        SVG = 3
    End Enum

    Public Enum eTemplateType
        Face = 0
        Custom = 1
        Tooltip = 2
    End Enum

    Public Enum eChartEngine
        Nevron = 0
        Dundas = 1
    End Enum

    ''' <summary>
    ''' Saved in the template XML as the integer attribute "t".
    ''' </summary>
    Public Enum eChartType
        Column = 0
        Bar = 1
        Line = 2
        Pie = 3
    End Enum

    ''' <summary>Reads and writes the attributes of the template XML.</summary>
    Friend Module ChartXml
        ''' <summary>
        ''' A missing element or attribute gives def. An attribute that is present but empty returns
        ''' "", not def.
        ''' </summary>
        Function Att(ByVal el As XmlElement, ByVal name As String, ByVal def As String) As String
            If el Is Nothing OrElse Not el.HasAttribute(name) Then Return def
            Return el.GetAttribute(name)
        End Function
        ''' <summary>
        ''' Parsed with the invariant culture, so "1.5" gives 1.5, while a missing value, "1,5" or
        ''' "abc" gives def.
        ''' </summary>
        Function Num(ByVal el As XmlElement, ByVal name As String, ByVal def As Double) As Double
            Dim v As Double
            Return If(Double.TryParse(Att(el, name, ""), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v), v, def)
        End Function
        ''' <summary>
        ''' Returns the first direct child with that name. Passing Nothing along lets Read calls on
        ''' an absent part keep their current values.
        ''' </summary>
        Function Child(ByVal el As XmlElement, ByVal name As String) As XmlElement
            Return If(el Is Nothing, Nothing, CType(el.SelectSingleNode(name), XmlElement))
        End Function
        ''' <summary>
        ''' pairs alternate attribute name and value, so its length must be even; an odd count makes
        ''' pairs(i + 1) out of range. Booleans are written as 1 or 0 and numbers in the invariant
        ''' culture, so ("auto", True, "min", 2.5) gives auto="1" min="2.5".
        ''' </summary>
        Function Add(ByVal parent As XmlNode, ByVal name As String, ByVal ParamArray pairs() As Object) As XmlElement
            ' The parent may be the document itself, which has no owner document, so the document
            ' is taken directly in that case.
            Dim doc As XmlDocument = If(TypeOf parent Is XmlDocument, CType(parent, XmlDocument), parent.OwnerDocument)
            Dim el As XmlElement = CType(parent.AppendChild(doc.CreateElement(name)), XmlElement)
            For i As Integer = 0 To pairs.Length - 1 Step 2
                el.SetAttribute(CStr(pairs(i)), Convert.ToString(If(TypeOf pairs(i + 1) Is Boolean, If(CBool(pairs(i + 1)), 1, 0), pairs(i + 1)), Globalization.CultureInfo.InvariantCulture))
            Next
            Return el
        End Function
    End Module

    ''' <summary>A font; Style: 1 bold + 2 italic; Align: 0 centre, 1 near, 2 far.</summary>
    Public Class ChartFont
        Public Property Name As String = "Arial"
        Public Property Size As Single = 9
        Public Property Style As Integer
        Public Property HexaColor As String = "000000"
        Public Property Align As Integer

        ''' <summary>
        ''' Reads the attributes n, sz, st, cr and al. Each missing attribute, or a Nothing element,
        ''' keeps the current value, so a Read over absent XML leaves the defaults in place.
        ''' </summary>
        Friend Sub Read(ByVal el As XmlElement)
            Name = Att(el, "n", Name) : Size = CSng(Num(el, "sz", Size)) : Style = CInt(Num(el, "st", Style))
            HexaColor = Att(el, "cr", HexaColor) : Align = CInt(Num(el, "al", Align))
        End Sub
        ''' <summary>
        ''' Writes a child element named tag. Read later finds it through Child with the same name,
        ''' such as "tf" or "gf".
        ''' </summary>
        Friend Sub Write(ByVal parent As XmlNode, ByVal tag As String)
            Add(parent, tag, "n", Name, "sz", Size, "st", Style, "cr", HexaColor, "al", Align)
        End Sub
    End Class

    ''' <summary>A line or border; LineType 0 none, 1 solid, 2 dash, 3 dot.</summary>
    Public Class ChartLine
        Public Property LineType As Integer = 1
        Public Property HexaColor As String = "000000"
        Public Property Size As Integer = 1

        ''' <summary>
        ''' The attributes sit on the given element, named with the prefix: "brd" reads brdst, brdcr
        ''' and brdsz. An empty prefix is used when the line has an element of its own.
        ''' </summary>
        Friend Sub Read(ByVal el As XmlElement, ByVal prefix As String)
            LineType = CInt(Num(el, prefix & "st", LineType)) : HexaColor = Att(el, prefix & "cr", HexaColor) : Size = CInt(Num(el, prefix & "sz", Size))
        End Sub
        Friend Sub Write(ByVal el As XmlElement, ByVal prefix As String)
            el.SetAttribute(prefix & "st", LineType) : el.SetAttribute(prefix & "cr", HexaColor) : el.SetAttribute(prefix & "sz", Size)
        End Sub
    End Class

    ''' <summary>A fill: Type 0 solid, 1 gradient (style 0 horizontal, 1 vertical, 2/3 diagonals; odd variants reversed), 2 predefined gradient.</summary>
    Public Interface IChartFillEffect
        Property Type As Integer
        Property HexaColor As String
        Property HexaColorBegin As String
        Property HexaColorEnd As String
        Property GradientStyle As Integer
        Property GradientVariant As Integer
        Property AdvancedGradientId As Integer
        Property Border As ChartLine
        Property Transparency As Integer
    End Interface

    Public Class ChartFillEffect
        Implements IChartFillEffect
        Public Property Type As Integer Implements IChartFillEffect.Type
        Public Property HexaColor As String = "FFFFFF" Implements IChartFillEffect.HexaColor
        Public Property HexaColorBegin As String = "FFFFFF" Implements IChartFillEffect.HexaColorBegin
        Public Property HexaColorEnd As String = "000000" Implements IChartFillEffect.HexaColorEnd
        Public Property GradientStyle As Integer Implements IChartFillEffect.GradientStyle
        Public Property GradientVariant As Integer Implements IChartFillEffect.GradientVariant
        Public Property AdvancedGradientId As Integer Implements IChartFillEffect.AdvancedGradientId
        Public Property Border As New ChartLine() Implements IChartFillEffect.Border
        Public Property Transparency As Integer Implements IChartFillEffect.Transparency

        ''' <summary>The attributes of the series list (grV counts from 1).</summary>
        Friend Sub Read(ByVal el As XmlElement)
            Type = CInt(Num(el, "tp", Type)) : HexaColor = Att(el, "cr", HexaColor) : GradientStyle = CInt(Num(el, "grT", GradientStyle))
            ' grV is stored one higher than GradientVariant: grV="3" gives 2. When grV is missing,
            ' the default GradientVariant + 1, minus 1, leaves the value unchanged.
            GradientVariant = CInt(Num(el, "grV", GradientVariant + 1)) - 1 : HexaColorBegin = Att(el, "bCr", HexaColorBegin)
            HexaColorEnd = Att(el, "eCr", HexaColorEnd) : AdvancedGradientId = CInt(Num(el, "pGr", AdvancedGradientId))
            ' The border is read from the same element, with the "brd" prefix.
            Border.Read(el, "brd") : Transparency = CInt(Num(el, "tranp", Transparency))
        End Sub
        Friend Function Write(ByVal parent As XmlNode, ByVal tag As String) As XmlElement
            ' Returns the new element so callers such as ChartAnnotation can add their own
            ' attributes to it. grV is written +1 to match Read.
            Write = Add(parent, tag, "tp", Type, "cr", HexaColor, "grT", GradientStyle, "grV", GradientVariant + 1, "bCr", HexaColorBegin, "eCr", HexaColorEnd, "pGr", AdvancedGradientId, "tranp", Transparency)
            Border.Write(Write, "brd")
        End Function
    End Class

    ''' <summary>The fills of the series, in order.</summary>
    Public Class FillEffects
        Inherits List(Of IChartFillEffect)
    End Class

    Public Interface IChartAxis
        Property Title As String
        Property TitleFont As ChartFont
        Property GraduationFont As ChartFont
        Property Line As ChartLine
        Property UnitsLine As ChartLine
        Property SubUnitsLine As ChartLine
        Property IsAutoScale As Boolean
        Property IsGraduation As Boolean
        Property ScaleMin As Double
        Property ScaleMax As Double
        Property MaxOfUnits As Integer
        Property MaxOfSubUnits As Integer
    End Interface

    Public Class ChartAxis
        Implements IChartAxis
        Public Property Title As String = "" Implements IChartAxis.Title
        Public Property TitleFont As New ChartFont() With {.Style = 1} Implements IChartAxis.TitleFont
        Public Property GraduationFont As New ChartFont() With {.Size = 8} Implements IChartAxis.GraduationFont
        Public Property Line As New ChartLine() Implements IChartAxis.Line
        Public Property UnitsLine As New ChartLine() With {.HexaColor = "C0C0C0"} Implements IChartAxis.UnitsLine
        Public Property SubUnitsLine As New ChartLine() With {.LineType = 0, .HexaColor = "E0E0E0"} Implements IChartAxis.SubUnitsLine
        Public Property IsAutoScale As Boolean = True Implements IChartAxis.IsAutoScale
        Public Property IsGraduation As Boolean = True Implements IChartAxis.IsGraduation
        Public Property ScaleMin As Double Implements IChartAxis.ScaleMin
        Public Property ScaleMax As Double = 100 Implements IChartAxis.ScaleMax
        Public Property MaxOfUnits As Integer = 5 Implements IChartAxis.MaxOfUnits
        Public Property MaxOfSubUnits As Integer Implements IChartAxis.MaxOfSubUnits

        Friend Sub Read(ByVal el As XmlElement)
            ' Unlike the other values, auto and grad fall back to 1 (True) when missing, whatever
            ' their current value. Any nonzero number reads as True.
            Title = Att(el, "t", Title) : IsAutoScale = Num(el, "auto", 1) <> 0 : IsGraduation = Num(el, "grad", 1) <> 0
            ScaleMin = Num(el, "min", ScaleMin) : ScaleMax = Num(el, "max", ScaleMax)
            ' CInt rounds half to even, so u="2.5" gives 2.
            MaxOfUnits = CInt(Num(el, "u", MaxOfUnits)) : MaxOfSubUnits = CInt(Num(el, "su", MaxOfSubUnits))
            ' Each part lives in its own child element (tf, gf, l, ul, sul). A missing child
            ' leaves that part unchanged.
            TitleFont.Read(Child(el, "tf")) : GraduationFont.Read(Child(el, "gf"))
            Line.Read(Child(el, "l"), "") : UnitsLine.Read(Child(el, "ul"), "") : SubUnitsLine.Read(Child(el, "sul"), "")
        End Sub
        Friend Sub Write(ByVal parent As XmlNode)
            ' Add writes the Booleans as 1 or 0, which Read's "<> 0" test turns back into the same
            ' values.
            Dim el As XmlElement = Add(parent, "axis", "t", Title, "auto", IsAutoScale, "grad", IsGraduation, "min", ScaleMin, "max", ScaleMax, "u", MaxOfUnits, "su", MaxOfSubUnits)
            TitleFont.Write(el, "tf") : GraduationFont.Write(el, "gf")
            ' Each line gets its own child element and an empty prefix, matching Read.
            Line.Write(Add(el, "l"), "") : UnitsLine.Write(Add(el, "ul"), "") : SubUnitsLine.Write(Add(el, "sul"), "")
        End Sub
    End Class

    ''' <summary>A text box of the chart: the legend, or the annotation (the values written on the data).</summary>
    Public Interface IChartAnnotation
        Property Visible As Boolean
        Property DataFont As ChartFont
        Property FillEffect As IChartFillEffect
    End Interface

    Public Class ChartAnnotation
        Implements IChartAnnotation
        Public Property Visible As Boolean = True Implements IChartAnnotation.Visible
        Public Property DataFont As New ChartFont() With {.Size = 8} Implements IChartAnnotation.DataFont
        Public Property FillEffect As IChartFillEffect = New ChartFillEffect() Implements IChartAnnotation.FillEffect

        Friend Overridable Sub Read(ByVal el As XmlElement)
            ' The fill's attributes share the element that holds v. FillEffect must be a
            ' ChartFillEffect or the cast throws InvalidCastException. Visible reads as True when
            ' v is missing.
            Visible = Num(el, "v", 1) <> 0 : CType(FillEffect, ChartFillEffect).Read(el) : DataFont.Read(Child(el, "df"))
        End Sub
        Friend Overridable Function Write(ByVal parent As XmlNode, ByVal tag As String) As XmlElement
            ' The element is made by the fill's Write, then v and the df child are added to it.
            Write = CType(FillEffect, ChartFillEffect).Write(parent, tag)
            Write.SetAttribute("v", If(Visible, "1", "0")) : DataFont.Write(Write, "df")
        End Function
    End Class

    Public Class ChartLegend
        Inherits ChartAnnotation
        Public Property HeaderFont As New ChartFont() With {.Style = 1}
        Public Property FooterFont As New ChartFont() With {.Size = 7}
        Public Property Header As String = ""
        Public Property Footer As String = ""

        Friend Overrides Sub Read(ByVal el As XmlElement)
            ' The base part is read first, then the header and footer fonts and texts from the
            ' same element.
            MyBase.Read(el) : HeaderFont.Read(Child(el, "hf")) : FooterFont.Read(Child(el, "ff"))
            Header = Att(el, "h", Header) : Footer = Att(el, "f", Footer)
        End Sub
        Friend Overrides Function Write(ByVal parent As XmlNode, ByVal tag As String) As XmlElement
            Write = MyBase.Write(parent, tag)
            HeaderFont.Write(Write, "hf") : FooterFont.Write(Write, "ff") : Write.SetAttribute("h", Header) : Write.SetAttribute("f", Footer)
        End Function
    End Class

    ''' <summary>What a face template draws; kept as the XML of ToXml.</summary>
    Public Class ChartDefinition
        ''' <summary>
        ''' The six colours give a new definition one solid fill per series, in this order.
        ''' </summary>
        Private Shared ReadOnly Colors As String() = "4F81BD C0504D 9BBB59 8064A2 4BACC6 F79646".Split(" "c)
        Private ReadOnly _axis As IChartAxis() = {New ChartAxis(), New ChartAxis()}
        Public Property ChartType As eChartType
        Public Property Style As Integer
        Public Property StackStyle As Integer
        Public Property IsStack As Boolean
        Public Property Is3dView As Boolean
        Public Property FillEffects As New FillEffects()
        Public Property Legend As New ChartLegend()
        ''' <summary>
        ''' A new definition shows the legend and hides the values written on the data.
        ''' </summary>
        Public Property Annotation As IChartAnnotation = New ChartAnnotation() With {.Visible = False}

        Public Sub New()
            For Each c As String In Colors
                ' The border line type 0 means the default fills are drawn without a border.
                FillEffects.Add(New ChartFillEffect() With {.HexaColor = c, .Border = New ChartLine() With {.LineType = 0}})
            Next
        End Sub

        ''' <summary>
        ''' Any index other than X or Y is out of range. The setter accepts any IChartAxis, but
        ''' ToXml needs a ChartAxis.
        ''' </summary>
        Public Property Axis(ByVal index As eAxis) As IChartAxis
            Get
                Return _axis(index)
            End Get
            Set(ByVal value As IChartAxis)
                _axis(index) = value
            End Set
        End Property

        Public Function ToXml() As String
            Dim doc As New XmlDocument()
            Dim root As XmlElement = Add(doc, "chart", "t", CInt(ChartType), "s", Style, "stck", IsStack, "stckSt", StackStyle, "is3d", Is3dView)
            ' Axes, fills and the annotation are cast to their concrete classes, so other
            ' implementations make ToXml throw InvalidCastException. The X axis is written first
            ' and the Y axis second, the order FromXml relies on.
            CType(_axis(0), ChartAxis).Write(root) : CType(_axis(1), ChartAxis).Write(root)
            Dim series As XmlElement = Add(root, "chartSeries")
            For Each f As IChartFillEffect In FillEffects
                CType(f, ChartFillEffect).Write(series, "item")
            Next
            Legend.Write(root, "legend") : CType(Annotation, ChartAnnotation).Write(root, "annotation")
            ' Returns the XML text without a declaration.
            Return doc.OuterXml
        End Function

        Public Shared Function FromXml(ByVal xml As String) As ChartDefinition
            Dim definition As New ChartDefinition()
            ' Anything that does not start with "<", including Nothing or "", gives a default
            ' definition. Text that starts with "<" but is not well-formed XML makes LoadXml throw
            ' XmlException.
            If Not (xml & "").StartsWith("<") Then Return definition
            Dim doc As New XmlDocument()
            doc.LoadXml(xml)
            Dim root As XmlElement = doc.DocumentElement
            ' Missing root attributes give the Column type, style 0 and no stacking or 3D view.
            definition.ChartType = CType(Num(root, "t", 0), eChartType) : definition.Style = CInt(Num(root, "s", 0)) : definition.IsStack = Num(root, "stck", 0) <> 0
            definition.StackStyle = CInt(Num(root, "stckSt", 0)) : definition.Is3dView = Num(root, "is3d", 0) <> 0
            Dim axes As XmlNodeList = root.SelectNodes("axis")
            ' Math.Min(1, count - 1) reads at most two axis elements. With none, the loop runs
            ' from 0 to -1 and the default axes stay; with three, the third is ignored.
            For i As Integer = 0 To Math.Min(1, axes.Count - 1)
                definition.Axis(CType(i, eAxis)) = ChartTemplateFactory.GetChartAxis(axes(i), CType(i, eAxis))
            Next
            ' Parts that are absent keep the constructor's defaults, for example the six colour
            ' fills.
            If Child(root, "chartSeries") IsNot Nothing Then definition.FillEffects = ChartTemplateFactory.GetFillEffects(Child(root, "chartSeries"))
            If Child(root, "legend") IsNot Nothing Then definition.Legend = ChartTemplateFactory.GetLegend(Child(root, "legend"))
            If Child(root, "annotation") IsNot Nothing Then definition.Annotation = ChartTemplateFactory.GetAnnotation(Child(root, "annotation"))
            Return definition
        End Function
    End Class

End Namespace
