' Stand-in for the MSChart ActiveX control that the chart form hosts (AxMSChart20Lib.AxMSChart and the
' MSChart20Lib types it uses). There is no COM here: the control draws what was set with ZedGraph, and
' EditCopy puts the chart on the clipboard through the user32 calls (stubs/user32).
Namespace AxMSChart20Lib
    Public Class AxMSChart
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Private ReadOnly Graph As New ZedGraphControl With {.Dock = DockStyle.Fill}
        Private ReadOnly DefaultColors() As Color = {Color.SteelBlue, Color.SeaGreen}
        Private m_ChartData As Object
        Private m_ChartType As MSChart20Lib.VtChChartType = MSChart20Lib.VtChChartType.VtChChartType2dBar
        Public ReadOnly Plot As New MSChart20Lib.Plot(Me)
        Public ReadOnly Legend As New MSChart20Lib.Legend(Me)
        Public Property ContainingControl As ContainerControl
        Public Property DataSource As Object
        ''' <summary>Kept as it is set; there is no OCX behind it.</summary>
        Public Property OcxState As AxHost.State

        Public Sub New()
            Controls.Add(Graph)
        End Sub

        ''' <summary>
        ''' The chart's grid: row 0 holds the series names from column 1 on, column 0 of the later rows
        ''' the category labels, and the other cells the values, as numbers or numeric text.
        ''' </summary>
        Public Property ChartData As Object
            Get
                Return m_ChartData
            End Get
            Set(ByVal value As Object)
                m_ChartData = value
                Draw()
            End Set
        End Property

        Public Property chartType As MSChart20Lib.VtChChartType
            Get
                Return m_ChartType
            End Get
            Set(ByVal value As MSChart20Lib.VtChChartType)
                m_ChartType = value
                Draw()
            End Set
        End Property

        ''' <summary>Puts a bitmap of the chart, as drawn, on the clipboard as CF_BITMAP.</summary>
        Public Sub EditCopy()
            Using chart As Bitmap = Graph.MasterPane.GetImage()
                OpenClipboard(IntPtr.Zero)
                EmptyClipboard()
                SetClipboardData(2, chart.GetHbitmap())
                CloseClipboard()
            End Using
        End Sub

        ''' <summary>Draws the grid again with every setting that was made.</summary>
        Friend Sub Draw()
            Dim pane As GraphPane = Graph.GraphPane
            Dim grid As Object(,) = TryCast(m_ChartData, Object(,))
            pane.CurveList.Clear()
            pane.GraphObjList.Clear()
            pane.Title.IsVisible = False
            pane.XAxis.Title.Text = Plot.Axis(MSChart20Lib.VtChAxisId.VtChAxisIdX).AxisTitle.Text
            pane.YAxis.Title.Text = Plot.Axis(MSChart20Lib.VtChAxisId.VtChAxisIdY).AxisTitle.Text
            pane.Legend.IsVisible = Legend.Location.Visible
            If Legend.Location.LocationType = MSChart20Lib.VtChLocationType.VtChLocationTypeBottomLeft Then pane.Legend.Position = LegendPos.BottomFlushLeft
            If grid IsNot Nothing Then
                Dim labels(grid.GetUpperBound(0) - 1) As String
                For row As Integer = 1 To grid.GetUpperBound(0)
                    labels(row - 1) = CStr(grid(row, 0))
                Next
                pane.XAxis.Type = AxisType.Text
                pane.XAxis.Scale.TextLabels = labels
                For column As Short = 1 To CShort(grid.GetUpperBound(1))
                    Dim values(grid.GetUpperBound(0) - 1) As Double
                    For row As Integer = 1 To grid.GetUpperBound(0)
                        values(row - 1) = Val(grid(row, column))
                    Next
                    Dim series As MSChart20Lib.Series = Plot.SeriesCollection(column)
                    Dim color As Color = series.DataPoints.Item(-1).Brush.FillColor.Value
                    If color.IsEmpty Then color = DefaultColors((column - 1) Mod DefaultColors.Length)
                    If series.SeriesType = MSChart20Lib.VtChSeriesType.VtChSeriesType2dLine Then
                        pane.AddCurve(CStr(grid(0, column)), Nothing, values, color, SymbolType.None).Line.Width = 2
                    Else
                        pane.AddBar(CStr(grid(0, column)), Nothing, values, color).Tag = series
                    End If
                Next
            End If
            Graph.AxisChange()
            pane.XAxis.Scale.SetupScaleData(pane, pane.XAxis)
            ' Value labels stand above the bars of each series that asks for them outside.
            Dim bars = pane.CurveList.OfType(Of BarItem)().ToList()
            Dim handler As New ValueHandler(pane, False)
            For Each bar As BarItem In bars
                If CType(bar.Tag, MSChart20Lib.Series).DataPoints.Item(-1).DataPointLabel.LocationType <> MSChart20Lib.VtChLabelLocationType.VtChLabelLocationTypeOutside Then Continue For
                For point As Integer = 0 To bar.Points.Count - 1
                    Dim x As Double = handler.BarCenterValue(bar, bar.GetBarWidth(pane), point, bar.Points(point).X, bars.IndexOf(bar))
                    Dim label As New TextObj(CStr(bar.Points(point).Y), x, bar.Points(point).Y, CoordType.AxisXYScale, AlignH.Center, AlignV.Bottom)
                    label.FontSpec.Border.IsVisible = False
                    label.FontSpec.Fill.IsVisible = False
                    pane.GraphObjList.Add(label)
                Next
            Next
            Graph.Invalidate()
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        <DllImport("user32")> Private Shared Function OpenClipboard(ByVal hWnd As IntPtr) As Boolean
        End Function
        <DllImport("user32")> Private Shared Function EmptyClipboard() As Boolean
        End Function
        <DllImport("user32")> Private Shared Function SetClipboardData(ByVal format As UInteger, ByVal handle As IntPtr) As IntPtr
        End Function
        <DllImport("user32")> Private Shared Function CloseClipboard() As Boolean
        End Function
    End Class
End Namespace
