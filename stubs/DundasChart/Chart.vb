' Stands in for the Dundas chart: Dundas.Charting.WinControl.Chart, a control that binds its series to its DataSource
' (DataBind) and draws them as columns in its first chart area, with the axis labels, value labels and legend asked for.
Namespace Dundas.Charting.WinControl

    Public Class Chart
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Private ReadOnly Shared Colors_ As Color() = {Color.SteelBlue, Color.DarkOrange, Color.SeaGreen, Color.Firebrick,
                                                      Color.MediumPurple, Color.Goldenrod, Color.Teal, Color.IndianRed}

        Public Sub New()
            MyBase.New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            ChartAreas.Owner = Me
            Legends.Owner = Me
            Series.Owner = Me
        End Sub

#Region " Properties "
        Public ReadOnly Property ChartAreas As New NamedCollection(Of ChartArea)
        Public ReadOnly Property Legends As New NamedCollection(Of Legend)
        Public ReadOnly Property Series As New NamedCollection(Of Series)
        Public ReadOnly Property BorderSkin As New BorderSkin
        Public ReadOnly Property UI As New ChartUI
        ''' <summary>A DataTable or DataView (or anything a BindingSource takes) that DataBind reads.</summary>
        Public Property DataSource As Object
        Public Property Palette As ChartColorPalette = ChartColorPalette.None
        Public Property BackGradientEndColor As Color = Color.Empty
        Public Property BackGradientType As GradientType = GradientType.None
        Public Property BorderLineColor As Color = Color.Empty
        Public Property BorderLineStyle As ChartDashStyle = ChartDashStyle.NotSet
        Public Property AlwaysRecreateHotregions As Boolean = False
#End Region

#Region " ISupportInitialize "
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            Invalidate()
        End Sub
#End Region

#Region " DataBind "
        ''' <summary>Fills each series' points from DataSource: one point a row, X from ValueMemberX, Y from the
        ''' first column named in ValueMembersY. A column that is not there throws.</summary>
        Public Sub DataBind()
            ' Only a DataTable, a DataView or the first table of a DataSet is read here; any other
            ' DataSource leaves every series with no points, whereas the Dundas chart also binds
            ' other enumerable sources.
            Dim view As DataView = Nothing
            If TypeOf DataSource Is DataTable Then
                view = CType(DataSource, DataTable).DefaultView
            ElseIf TypeOf DataSource Is DataView Then
                view = CType(DataSource, DataView)
            ElseIf TypeOf DataSource Is DataSet AndAlso CType(DataSource, DataSet).Tables.Count > 0 Then
                view = CType(DataSource, DataSet).Tables(0).DefaultView
            End If
            For Each s As Series In Series
                s.Points.Clear()
                If view Is Nothing Then Continue For
                Dim yName As String = s.ValueMembersY.Split(","c)(0).Trim()
                If Not view.Table.Columns.Contains(yName) Then Throw New ArgumentException("Column '" & yName & "' does not exist in the data source.")
                If s.ValueMemberX.Length > 0 AndAlso Not view.Table.Columns.Contains(s.ValueMemberX) Then Throw New ArgumentException("Column '" & s.ValueMemberX & "' does not exist in the data source.")
                For Each r As DataRowView In view
                    Dim x As String = If(s.ValueMemberX.Length > 0, Convert.ToString(r(s.ValueMemberX)), (s.Points.Count + 1).ToString())
                    Dim y As Double? = Nothing
                    If Not IsDBNull(r(yName)) Then y = Convert.ToDouble(r(yName))
                    s.Points.Add(New KeyValuePair(Of String, Double?)(x, y))
                Next
            Next
            Invalidate()
        End Sub
#End Region

#Region " Drawing "
        ''' <summary>
        ''' Only the first chart area and the first legend are drawn, always as columns; BorderSkin,
        ''' the shadow offsets, the secondary axes, the minor grids and the toolbar are kept but
        ''' never drawn, whereas the Dundas chart draws all of its chart areas and these settings.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim bounds As New Rectangle(0, 0, Math.Max(1, Width - 1), Math.Max(1, Height - 1))
            If BackGradientType <> GradientType.None AndAlso Not BackGradientEndColor.IsEmpty Then
                Using b As New Drawing2D.LinearGradientBrush(bounds, BackColor, BackGradientEndColor, Drawing2D.LinearGradientMode.ForwardDiagonal)
                    g.FillRectangle(b, bounds)
                End Using
            Else
                g.Clear(BackColor)
            End If
            If BorderLineStyle <> ChartDashStyle.NotSet Then
                Using p As New Pen(If(BorderLineColor.IsEmpty, Color.Black, BorderLineColor))
                    g.DrawRectangle(p, bounds)
                End Using
            End If
            If ChartAreas.Count = 0 Then Return
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

            Dim area As ChartArea = ChartAreas(0)
            Dim legend As Legend = If(Legends.Count > 0, Legends(0), Nothing)
            Dim shown As List(Of Series) = Series.Where(Function(s) s.Points.Count > 0).ToList()

            ' The categories are the X texts of the first bound series, in their order.
            Dim categories As New List(Of String)
            If shown.Count > 0 Then categories = shown(0).Points.Select(Function(p) p.Key).ToList()
            Dim maxY As Double = 0, minY As Double = 0
            For Each s As Series In shown
                For Each p In s.Points
                    If p.Value.HasValue Then maxY = Math.Max(maxY, p.Value.Value) : minY = Math.Min(minY, p.Value.Value)
                Next
            Next
            If maxY = minY Then maxY = minY + 1
            Dim stepY As Double = NiceStep((maxY - minY) / 5)
            maxY = Math.Ceiling(maxY / stepY) * stepY
            minY = Math.Floor(minY / stepY) * stepY

            ' Room for the Y labels at the left, the X labels below and the legend at the right.
            Dim yLabelWidth As Single = 0
            For v As Double = minY To maxY + stepY / 2 Step stepY
                yLabelWidth = Math.Max(yLabelWidth, g.MeasureString(FormatValue(v, area.AxisY.LabelStyle.Format), area.AxisY.LabelStyle.Font).Width)
            Next
            Dim xLabelSize As Single = 0
            For Each c As String In categories
                Dim sz As SizeF = g.MeasureString(c, area.AxisX.LabelStyle.Font)
                xLabelSize = Math.Max(xLabelSize, If(area.AxisX.LabelStyle.FontAngle <> 0, sz.Width, sz.Height))
            Next
            xLabelSize = Math.Min(xLabelSize, Height / 3.0F)
            Dim legendWidth As Single = 0
            If legend IsNot Nothing AndAlso legend.Enabled Then
                For Each s As Series In shown
                    legendWidth = Math.Max(legendWidth, g.MeasureString(LegendTextOf(s), Font).Width + 24)
                Next
            End If

            Dim plot As New RectangleF(8 + yLabelWidth, 10, Width - 24 - yLabelWidth - legendWidth, Height - 22 - xLabelSize)
            If plot.Width < 10 OrElse plot.Height < 10 Then Return
            Using b As New SolidBrush(area.BackColor)
                g.FillRectangle(b, plot)
            End Using

            Dim yOf = Function(v As Double) CSng(plot.Bottom - (v - minY) / (maxY - minY) * plot.Height)
            ' Y grid and labels.
            Using gridPen As New Pen(area.AxisY.MajorGrid.LineColor), textBrush As New SolidBrush(ForeColor)
                For v As Double = minY To maxY + stepY / 2 Step stepY
                    Dim y As Single = yOf(v)
                    If area.AxisY.MajorGrid.Enabled Then g.DrawLine(gridPen, plot.Left, y, plot.Right, y)
                    Dim t As String = FormatValue(v, area.AxisY.LabelStyle.Format)
                    Dim sz As SizeF = g.MeasureString(t, area.AxisY.LabelStyle.Font)
                    g.DrawString(t, area.AxisY.LabelStyle.Font, textBrush, plot.Left - sz.Width - 2, y - sz.Height / 2)
                Next
            End Using

            ' Columns: each category gets a slot, split between the series.
            If categories.Count > 0 Then
                Dim slotWidth As Single = plot.Width / categories.Count
                Dim barWidth As Single = slotWidth * 0.8F / shown.Count
                Dim interval As Integer = CInt(Math.Max(1, area.AxisX.Interval))
                If area.AxisX.Interval <= 0 Then interval = Math.Max(1, CInt(Math.Ceiling(categories.Count * area.AxisX.LabelStyle.Font.Height / plot.Width)))
                Using gridPen As New Pen(area.AxisX.MajorGrid.LineColor), textBrush As New SolidBrush(ForeColor)
                    For i As Integer = 0 To categories.Count - 1
                        Dim slotLeft As Single = plot.Left + i * slotWidth
                        If area.AxisX.MajorGrid.Enabled Then g.DrawLine(gridPen, slotLeft, plot.Top, slotLeft, plot.Bottom)
                        If i Mod interval = 0 Then DrawXLabel(g, categories(i), area.AxisX.LabelStyle, textBrush, slotLeft + slotWidth / 2, plot.Bottom + 2, xLabelSize)
                    Next
                End Using
                Dim lastLabelRight(shown.Count - 1) As Single
                For si As Integer = 0 To shown.Count - 1
                    Dim s As Series = shown(si)
                    Using b As New SolidBrush(ColorOf(si)), border As New Pen(If(s.BorderColor.IsEmpty, ColorOf(si), s.BorderColor)), textBrush As New SolidBrush(ForeColor)
                        lastLabelRight(si) = Single.MinValue
                        For i As Integer = 0 To Math.Min(categories.Count, s.Points.Count) - 1
                            If Not s.Points(i).Value.HasValue Then Continue For
                            Dim v As Double = s.Points(i).Value.Value
                            Dim left As Single = plot.Left + i * slotWidth + slotWidth * 0.1F + si * barWidth
                            Dim top As Single = Math.Min(yOf(v), yOf(0)), bottom As Single = Math.Max(yOf(v), yOf(0))
                            Dim r As New RectangleF(left, top, Math.Max(1, barWidth - 1), Math.Max(1, bottom - top))
                            g.FillRectangle(b, r)
                            g.DrawRectangle(border, r.X, r.Y, r.Width, r.Height)
                            If s.ShowLabelAsValue Then
                                Dim t As String = FormatValue(v, s.LabelFormat)
                                Dim sz As SizeF = g.MeasureString(t, s.Font)
                                Dim lx As Single = left + barWidth / 2 - sz.Width / 2
                                ' Smart labels leave out a label that would run into the one before it.
                                If s.SmartLabels.Enabled AndAlso lx < lastLabelRight(si) Then Continue For
                                g.DrawString(t, s.Font, textBrush, lx, Math.Max(plot.Top, top - sz.Height))
                                lastLabelRight(si) = lx + sz.Width
                            End If
                        Next
                    End Using
                Next
            End If

            Using p As New Pen(If(area.BorderStyle = ChartDashStyle.NotSet, Color.Gray, area.BorderColor))
                g.DrawRectangle(p, plot.X, plot.Y, plot.Width, plot.Height)
            End Using

            ' Legend: a swatch and the text of each series.
            If legendWidth > 0 Then
                Dim lr As New RectangleF(plot.Right + 8, plot.Top, legendWidth, shown.Count * (Font.Height + 4) + 6)
                Using b As New SolidBrush(legend.BackColor), p As New Pen(legend.BorderColor), textBrush As New SolidBrush(ForeColor)
                    g.FillRectangle(b, lr)
                    g.DrawRectangle(p, lr.X, lr.Y, lr.Width, lr.Height)
                    For si As Integer = 0 To shown.Count - 1
                        Dim y As Single = lr.Top + 4 + si * (Font.Height + 4)
                        Using sb As New SolidBrush(ColorOf(si))
                            g.FillRectangle(sb, lr.Left + 4, y + 2, 14, Font.Height - 4)
                        End Using
                        g.DrawString(LegendTextOf(shown(si)), Font, textBrush, lr.Left + 22, y)
                    Next
                End Using
            End If
        End Sub

        Private Sub DrawXLabel(ByVal g As Graphics, ByVal text As String, ByVal style As LabelStyle, ByVal brush As Brush, ByVal centerX As Single, ByVal top As Single, ByVal room As Single)
            Dim sz As SizeF = g.MeasureString(text, style.Font)
            If style.FontAngle = 0 Then
                g.DrawString(text, style.Font, brush, centerX - sz.Width / 2, top)
                Return
            End If
            Dim state As Drawing2D.GraphicsState = g.Save()
            g.TranslateTransform(centerX, top)
            g.RotateTransform(style.FontAngle)
            ' Turned by -90 the text runs upwards from its end, so it is drawn to the left of the origin.
            If style.FontAngle < 0 Then
                g.DrawString(text, style.Font, brush, -Math.Min(sz.Width, room), -sz.Height / 2)
            Else
                g.DrawString(text, style.Font, brush, 0, -sz.Height / 2)
            End If
            g.Restore(state)
        End Sub

        ''' <summary>
        ''' Colours come from the fixed list by series index, so Palette and each series'
        ''' PaletteCustomColors change nothing here, unlike the Dundas chart, where they choose the
        ''' series colours.
        ''' </summary>
        Private Function ColorOf(ByVal index As Integer) As Color
            Return Colors_(index Mod Colors_.Length)
        End Function

        Private Shared Function LegendTextOf(ByVal s As Series) As String
            Return If(s.LegendText.Length > 0, s.LegendText, s.Name)
        End Function

        Private Shared Function FormatValue(ByVal v As Double, ByVal format As String) As String
            Return If(String.IsNullOrEmpty(format), v.ToString(), v.ToString(format))
        End Function

        ''' <summary>A round step (1, 2 or 5 times a power of ten) at least as large as raw.</summary>
        Private Shared Function NiceStep(ByVal raw As Double) As Double
            If raw <= 0 Then Return 1
            Dim p As Double = Math.Pow(10, Math.Floor(Math.Log10(raw)))
            For Each m As Double In {1, 2, 5, 10}
                If m * p >= raw Then Return m * p
            Next
            Return 10 * p
        End Function
#End Region

    End Class

End Namespace
