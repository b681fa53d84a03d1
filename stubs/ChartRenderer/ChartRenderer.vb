' Stands in for the chart engines (Nevron, Dundas): draws the chart a template describes (type, stacking, 3D,
' series fills, axes, legend, annotation) over the numbers of a ChartData into a PNG or JPEG with System.Drawing.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace SyvonixChart

    Public Class ChartRenderer
        Private Shared ReadOnly Gradients As String() = ("FFFFFF000000 FFFFFFC00000 FFFFFF008000 FFFFFF0000C0 FF8080C00000 80FF80008000 8080FF0000C0 FFD700FF4500 191970000000 483D8B191970 00CED1000080 87CEEB4682B4 " &
            "40E0D0008B8B B0E0E61E90FF E0FFFF5F9EA0 AFEEEE4682B4 F5DEB3D2691E FFE4B5A0522D FFFF00FF0000 FFA5008B0000 F5F5F5A9A9A9 DCDCDC696969 CD5C5C800000 D2691E4B0000").Split(" "c)

        Private Shared Function Col(ByVal hexa As String, Optional ByVal alpha As Integer = 255) As Color
            Dim v As Integer
            Integer.TryParse((hexa & "").TrimStart("#"c), Globalization.NumberStyles.HexNumber, Nothing, v)
            Return Color.FromArgb(alpha, Color.FromArgb(v))
        End Function

        Private Shared Function Fill(ByVal f As IChartFillEffect, ByVal r As RectangleF) As Brush
            Dim a As Integer = 255 * (100 - Math.Max(0, Math.Min(100, f.Transparency))) \ 100
            If f.Type = 0 OrElse r.Width < 1 OrElse r.Height < 1 Then Return New SolidBrush(Col(f.HexaColor, a))
            Dim pair As String = If(f.Type = 2, Gradients(Math.Abs(f.AdvancedGradientId) Mod 24), f.HexaColorBegin & f.HexaColorEnd)
            Dim c1 As Color = Col(pair.Substring(0, pair.Length \ 2), a), c2 As Color = Col(pair.Substring(pair.Length \ 2), a)
            If f.GradientVariant Mod 2 = 1 Then
                Dim c As Color = c1 : c1 = c2 : c2 = c
            End If
            Return New LinearGradientBrush(RectangleF.Inflate(r, 1, 1), c1, c2, {90, 0, 45, 135}(Math.Abs(f.GradientStyle) Mod 4))
        End Function

        Private Shared Function Stroke(ByVal l As ChartLine) As Pen
            If l Is Nothing OrElse l.LineType = 0 Then Return Nothing
            Return New Pen(Col(l.HexaColor), Math.Max(1, l.Size)) With {.DashStyle = {DashStyle.Solid, DashStyle.Solid, DashStyle.Dash, DashStyle.Dot}(Math.Min(3, l.LineType))}
        End Function

        Private Shared Function Face(ByVal f As ChartFont) As Font
            Return New Font(f.Name, Math.Max(4, f.Size), CType(f.Style And 3, FontStyle))
        End Function

        Private Shared Sub Box(ByVal g As Graphics, ByVal f As IChartFillEffect, ByVal r As RectangleF)
            g.FillRectangle(Fill(f, r), r)
            Dim p As Pen = Stroke(f.Border)
            If p IsNot Nothing Then g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height)
        End Sub

        Private Shared Sub Text(ByVal g As Graphics, ByVal s As String, ByVal f As ChartFont, ByVal r As RectangleF, ByVal align As StringAlignment, Optional ByVal vertical As Boolean = False)
            Using sf As New StringFormat() With {.Alignment = align, .LineAlignment = StringAlignment.Center}
                Dim state As GraphicsState = g.Save()
                If vertical Then
                    ' Turned a quarter left about the box's centre: Mono ignores StringFormatFlags.DirectionVertical
                    g.TranslateTransform(r.X + r.Width / 2, r.Y + r.Height / 2)
                    g.RotateTransform(-90)
                    r = New RectangleF(-r.Height / 2, -r.Width / 2, r.Height, r.Width)
                End If
                g.DrawString(s, Face(f), New SolidBrush(Col(f.HexaColor)), r, sf)
                g.Restore(state)
            End Using
        End Sub

        ''' <summary>Writes through a stream: a path given to GDI+ itself would keep its backslashes.</summary>
        Private Shared Sub Save(ByVal bmp As Bitmap, ByVal path As String)
            Using s As New FileStream(path, FileMode.Create)
                bmp.Save(s, If(path.EndsWith(".jpg"), Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png))
            End Using
        End Sub

        ''' <summary>The chart of d over data, width x height pixels, written to path (.jpg as JPEG, else PNG).</summary>
        Public Shared Sub Render(ByVal d As ChartDefinition, ByVal data As ChartData, ByVal width As Integer, ByVal height As Integer, ByVal path As String)
            Using bmp As New Bitmap(width, height), g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.Clear(Color.White)
                Dim pie As Boolean = d.ChartType = eChartType.Pie, horizontal As Boolean = d.ChartType = eChartType.Bar
                Dim n As Integer = data.Categories.Count, fills As List(Of IChartFillEffect) = d.FillEffects.DefaultIfEmpty(New ChartFillEffect()).ToList()
                Dim names As List(Of String) = If(pie, data.Categories, data.SeriesNames)
                Dim plot As New RectangleF(50, 12, width - 62, height - 64)
                If d.Legend.Visible Then
                    Dim lg As New RectangleF(width - 118, 12, 108, 30 + names.Count * 16)
                    plot.Width -= 120
                    Box(g, d.Legend.FillEffect, lg)
                    Text(g, d.Legend.Header, d.Legend.HeaderFont, New RectangleF(lg.X, lg.Y, lg.Width, 14), StringAlignment.Center)
                    For i As Integer = 0 To names.Count - 1
                        Dim sq As New RectangleF(lg.X + 4, lg.Y + 18 + i * 16, 10, 10)
                        g.FillRectangle(Fill(fills(i Mod fills.Count), sq), sq)
                        Text(g, names(i), d.Legend.DataFont, New RectangleF(sq.Right + 4, sq.Y - 3, lg.Width - 20, 16), StringAlignment.Near)
                    Next
                    Text(g, d.Legend.Footer, d.Legend.FooterFont, New RectangleF(lg.X, lg.Bottom - 12, lg.Width, 12), StringAlignment.Center)
                End If
                If pie Then
                    Dim total As Double = data.Values(0).Sum(), start As Single = -90, side As Single = Math.Min(plot.Width, plot.Height)
                    Dim r As New RectangleF(plot.X + (plot.Width - side) / 2, plot.Y + (plot.Height - side) / 2, side, side)
                    For i As Integer = 0 To n - 1
                        Dim sweep As Single = CSng(If(total = 0, 0, 360 * data.Values(0)(i) / total))
                        If d.Is3dView Then g.FillPie(Brushes.Gray, r.X + 4, r.Y + 6, r.Width, r.Height, start, sweep)
                        g.FillPie(Fill(fills(i Mod fills.Count), r), r.X, r.Y, r.Width, r.Height, start, sweep)
                        Dim bp As Pen = Stroke(fills(i Mod fills.Count).Border)
                        If bp IsNot Nothing Then g.DrawPie(bp, r.X, r.Y, r.Width, r.Height, start, sweep)
                        start += sweep
                    Next
                    Save(bmp, path)
                    Return
                End If
                Dim xa As IChartAxis = d.Axis(eAxis.X), ya As IChartAxis = d.Axis(eAxis.Y)
                If xa.Title <> "" Then plot.Height -= 16
                Text(g, xa.Title, xa.TitleFont, New RectangleF(plot.X, height - 20, plot.Width, 18), {StringAlignment.Center, StringAlignment.Near, StringAlignment.Far}(xa.TitleFont.Align Mod 3))
                Text(g, ya.Title, ya.TitleFont, New RectangleF(2, plot.Y, 16, plot.Height), {StringAlignment.Center, StringAlignment.Near, StringAlignment.Far}(ya.TitleFont.Align Mod 3), True)
                ' Stacked values (100% for stack style 1), then the value scale
                Dim s As Integer = data.Values.Count, tops(s - 1)() As Double, bases(s - 1)() As Double
                For k As Integer = 0 To s - 1
                    tops(k) = New Double(n - 1) {} : bases(k) = New Double(n - 1) {}
                    For i As Integer = 0 To n - 1
                        Dim v As Double = data.Values(k)(i)
                        If d.IsStack AndAlso d.StackStyle = 1 Then
                            Dim sum As Double = data.Values.Sum(Function(x) x(i))
                            v = If(sum = 0, 0, 100 * v / sum)
                        End If
                        bases(k)(i) = If(d.IsStack AndAlso k > 0, tops(k - 1)(i), 0)
                        tops(k)(i) = bases(k)(i) + v
                    Next
                Next
                Dim min As Double = ya.ScaleMin, max As Double = ya.ScaleMax, units As Integer = Math.Max(1, ya.MaxOfUnits)
                If ya.IsAutoScale Then
                    min = Math.Min(0, tops.Min(Function(t) t.DefaultIfEmpty(0).Min()))
                    max = Math.Max(min + 1, tops.Max(Function(t) t.DefaultIfEmpty(0).Max()))
                    Dim stp As Double = Math.Pow(10, Math.Floor(Math.Log10((max - min) / units)))
                    stp = {1, 2, 2.5, 5, 10}.Select(Function(m) m * stp).First(Function(x) x * units >= max - min)
                    max = min + stp * units
                End If
                If max <= min Then max = min + 1
                Dim catLen As Single = If(horizontal, plot.Height, plot.Width), valLen As Single = If(horizontal, plot.Width, plot.Height)
                Dim P As Func(Of Double, Double, PointF) = Function(c, v)
                                                              Dim a As Single = CSng(c * catLen / Math.Max(1, n)), b As Single = CSng((Math.Max(min, Math.Min(max, v)) - min) / (max - min) * valLen)
                                                              Return If(horizontal, New PointF(plot.X + b, plot.Y + a), New PointF(plot.X + a, plot.Bottom - b))
                                                          End Function
                ' Grid, graduations and axis lines
                Dim subUnits As Integer = Math.Max(0, ya.MaxOfSubUnits), gridPen As Pen = Stroke(ya.UnitsLine), subPen As Pen = Stroke(ya.SubUnitsLine)
                For u As Integer = 0 To units * (subUnits + 1)
                    Dim v As Double = min + (max - min) * u / (units * (subUnits + 1)), p1 As PointF = P(0, v), p2 As PointF = P(n, v)
                    Dim pen As Pen = If(u Mod (subUnits + 1) = 0, gridPen, subPen)
                    If pen IsNot Nothing Then g.DrawLine(pen, p1, p2)
                    If ya.IsGraduation AndAlso u Mod (subUnits + 1) = 0 Then
                        Text(g, v.ToString("0.##"), ya.GraduationFont, If(horizontal, New RectangleF(p1.X - 25, plot.Bottom + 1, 50, 14), New RectangleF(p1.X - 48, p1.Y - 7, 46, 14)), If(horizontal, StringAlignment.Center, StringAlignment.Far))
                    End If
                Next
                For i As Integer = 0 To n - 1
                    If xa.IsGraduation Then
                        Dim a As PointF = P(i, min), b As PointF = P(i + 1, min)
                        Text(g, data.Categories(i), xa.GraduationFont, If(horizontal, New RectangleF(2, a.Y, plot.X - 4, b.Y - a.Y), New RectangleF(a.X, plot.Bottom + 1, b.X - a.X, 26)), If(horizontal, StringAlignment.Far, StringAlignment.Center))
                    End If
                Next
                ' Series: columns/bars side by side (or stacked), or lines through the category centres
                Dim slots As Integer = If(d.IsStack, 1, s), depth As Single = If(d.Is3dView, 5, 0)
                For k As Integer = 0 To s - 1
                    Dim f As IChartFillEffect = fills(k Mod fills.Count), border As Pen = Stroke(f.Border), points As New List(Of PointF)
                    For i As Integer = 0 To n - 1
                        Dim slot As Integer = If(d.IsStack, 0, k), c0 As Double = i + 0.15 + 0.7 * slot / slots, c1 As Double = i + 0.15 + 0.7 * (slot + 1) / slots
                        Dim a As PointF = P(c0, bases(k)(i)), b As PointF = P(c1, tops(k)(i))
                        Dim r As RectangleF = RectangleF.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y))
                        If d.ChartType = eChartType.Line Then
                            points.Add(P(i + 0.5, tops(k)(i)))
                        Else
                            If depth > 0 Then g.FillRectangle(Brushes.DarkGray, r.X + depth, r.Y - depth, r.Width, r.Height)
                            Box(g, f, r)
                            If border IsNot Nothing Then g.DrawRectangle(border, r.X, r.Y, r.Width, r.Height)
                        End If
                        If d.Annotation.Visible Then
                            Dim at As PointF = P(If(d.ChartType = eChartType.Line, i + 0.5, (c0 + c1) / 2), tops(k)(i)), label As String = data.Values(k)(i).ToString("0.##")
                            Dim sz As SizeF = g.MeasureString(label, Face(d.Annotation.DataFont))
                            Dim lr As New RectangleF(If(horizontal, at.X + 2, at.X - sz.Width / 2), If(horizontal, at.Y - sz.Height / 2, at.Y - sz.Height - 2), sz.Width, sz.Height)
                            Box(g, d.Annotation.FillEffect, lr)
                            Text(g, label, d.Annotation.DataFont, lr, StringAlignment.Center)
                        End If
                    Next
                    If points.Count > 1 Then g.DrawLines(New Pen(Col(If(f.Type = 0, f.HexaColor, f.HexaColorBegin)), Math.Max(2, f.Border.Size)), points.ToArray())
                    If d.ChartType = eChartType.Line AndAlso d.Style = 1 Then points.ForEach(Sub(pt) g.FillEllipse(Fill(f, New RectangleF(pt.X - 4, pt.Y - 4, 8, 8)), pt.X - 4, pt.Y - 4, 8, 8))
                Next
                Dim xl As Pen = Stroke(xa.Line), yl As Pen = Stroke(ya.Line)
                If yl IsNot Nothing Then g.DrawLine(yl, P(0, min), P(0, max))
                If xl IsNot Nothing Then g.DrawLine(xl, P(0, Math.Max(min, Math.Min(max, 0))), P(n, Math.Max(min, Math.Min(max, 0))))
                Save(bmp, path)
            End Using
        End Sub
    End Class

End Namespace
