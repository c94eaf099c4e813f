' Displays hourly unit throughput against a configured target in an MSChart control, and lets the
' user switch chart style, save, preview and print it. Loading builds a grid: its first row holds
' captions, and each later row holds an hour label, the target and the counted units. A later
' refresh rebuilds the whole grid when the hour rolls over; otherwise it overwrites only the
' grid's last row. Saving and printing both copy the chart to the clipboard, read it back as a
' bitmap through user32 calls, then write or draw that bitmap. Custom-event strings either refresh
' at once or add to a stored count in shared dashboard data, which OnLastTGFinish later hands to
' the refresh.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Printing
Imports FlexFlow
Imports FlexFlow.ffInterfaces
Imports ErrorMessage_Form
Public Class EfficiencyChart

#Region " Functions "

    ''' <summary>
    ''' Assigning the WithEvents fields here connects the OnLastTGFinish and OnCustomEvent handlers,
    ''' so events can reach the form from construction on, before Load has built the chart grid.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        m_FFSystemEvent = FFEvents.GetFFEvents()
        m_DashboardData = FlexFlow.DashboardData.GetDashboardData()
    End Sub

#End Region

#Region " Clipboard API "

    ''' <summary>
    ''' Returns a handle that is read while the clipboard is open, so callers turn it into a managed
    ''' Bitmap before CloseClipboard runs.
    ''' </summary>
    Public Declare Function GetClipboardData Lib "user32" (ByVal wFormat As UInteger) As IntPtr

    ''' <summary>
    ''' Holds the user32 clipboard entry points and the CF_BITMAP format number used by both the
    ''' save path and the print path.
    ''' </summary>
    Private Class Win32ClipboardAPI
        ' Standard clipboard formats. This list is not exhaustive.
        Public Const CF_BITMAP As UInteger = 2

        <DllImport("user32.dll", _
        CallingConvention:=CallingConvention.StdCall, _
        CharSet:=CharSet.Ansi, ExactSpelling:=True, _
        SetLastError:=True)> _
        Public Shared Function OpenClipboard(ByVal hWnd As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll", _
        CallingConvention:=CallingConvention.StdCall, _
        CharSet:=CharSet.Ansi, ExactSpelling:=True, _
        SetLastError:=True)> _
        Public Shared Function CloseClipboard() As Boolean
        End Function

        <DllImport("user32.dll", _
        CharSet:=CharSet.Auto, ExactSpelling:=True)> _
        Public Shared Function IsClipboardFormatAvailable(ByVal Format As UInteger) As Boolean
        End Function
    End Class

#End Region

#Region " Declaration "
    ''' <summary>
    ''' Source of the OnLastTGFinish and OnCustomEvent notifications handled near the end of the
    ''' class.
    ''' </summary>
    Private WithEvents m_FFSystemEvent As FFEvents
    ''' <summary>
    ''' Only CheckPrinter assigns this; printing itself goes through PrintDocument1.
    ''' </summary>
    Private WithEvents Printer As PrintDocument
    ''' <summary>
    ''' Time of the last full rebuild; RefreshChartData compares the current time with it to decide
    ''' whether the hour has rolled over.
    ''' </summary>
    Private m_EnterTime As Date
    ''' <summary>
    ''' True until SetChartData first completes; it gates the one-time ReDim of the grid and forces
    ''' a full build on the first refresh.
    ''' </summary>
    Private m_FirstLoaded As Boolean = True
    ''' <summary>
    ''' Maps a grid row index to the unit count last written there; it is cleared before every
    ''' hourly rebuild.
    ''' </summary>
    Private m_ValueHashtable As New Hashtable
    ''' <summary>
    ''' Grid handed to MSCEffChart.ChartData. Row 0 carries captions; each later row carries an hour
    ''' label, target and count in columns 0, 1 and 2.
    ''' </summary>
    Private m_QtyProcessed As Object(,)
    ''' <summary>
    ''' Number of hours requested from the throughput source, taken from the NOOFHOURS setting or 8
    ''' when that is not numeric; it also sizes the grid.
    ''' </summary>
    Private m_FromHoursAgo As Integer
    Private m_oErrForm As IFFErrorMessageForm = ErrorMessageFormLoader.GetErrorMessageForm
    Private m_DashboardData As DashboardData
    ''' <summary>
    ''' Working copy of the STOREDCOUNT value while IncrementEfficiency adds to it.
    ''' </summary>
    Private StoredNo As Integer = 0
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' The entry time is recorded before the first refresh so RefreshChartData sees the same hour
    ''' and takes the first-load branch, building the full grid through SetChartData.
    ''' </summary>
    Private Sub EfficiencyChart_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            GetLanguage()
            m_EnterTime = Now
            RefreshChartData()
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.EfficiencyChart_Load")
        End Try
    End Sub

    ''' <summary>
    ''' Caption text comes from configuration label codes. A failure here is reported inside this
    ''' method, so Load still goes on to refresh the chart.
    ''' </summary>
    Private Sub GetLanguage()
        Try
            With Me
                .lblChartType.Text = ConfigurationMgr.GetEnglishLabelTextFromCode(1200243)
                .lblPreview.Text = ConfigurationMgr.GetEnglishLabelTextFromCode(1200245)
                .lblPrint.Text = ConfigurationMgr.GetEnglishLabelTextFromCode(1200246)
                .lblSave.Text = ConfigurationMgr.GetEnglishLabelTextFromCode(1200244)
            End With
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.GetLanguage")
        End Try
    End Sub
#End Region

#Region "Event Procedures"

    ''' <summary>
    ''' The four MouseMove handlers share one pattern: the hovered label gets a sunken border, gray
    ''' back colour and white text, and the other three are reset to flat white. The border test
    ''' stops the work repeating on every mouse movement once the label is already highlighted.
    ''' </summary>
    Private Sub lblChartType_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblChartType.MouseMove
        Try
            If Not lblChartType.BorderStyle = BorderStyle.Fixed3D Then

                lblChartType.BorderStyle = BorderStyle.Fixed3D
                lblChartType.BackColor = Color.LightGray
                lblChartType.ForeColor = Color.White

                lblPrint.BorderStyle = BorderStyle.None
                lblPrint.BackColor = Color.White

                lblSave.BorderStyle = BorderStyle.None
                lblSave.BackColor = Color.White

                lblPreview.BorderStyle = BorderStyle.None
                lblPreview.BackColor = Color.White

            End If

        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblChartType_MouseMove")
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the dialog leaves FileName empty, and that empty name is what skips the save
    ''' below.
    ''' </summary>
    Private Sub lblSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSave.Click
        Dim FileBrowse As SaveFileDialog
        Dim ChartFile As String
        Dim ClpHandle As IntPtr
        Dim BitmapImage As Bitmap
        Try
            FileBrowse = New System.Windows.Forms.SaveFileDialog()

            With FileBrowse
                .Filter = "JPeg Image|*.jpg|Bitmap Image|*.bmp|Gif Image|*.gif"
                .DefaultExt = "jpg"
                .Title = "Save Flexflow Efficiency Chart"
                .RestoreDirectory = True
                .ShowDialog()

                ChartFile = .FileName
            End With
            ' EditCopy places the chart on the system clipboard, and DoEvents lets pending
            ' messages run before the clipboard is opened and read back. This copy happens before
            ' the file name is tested.
            MSCEffChart.EditCopy()
            System.Windows.Forms.Application.DoEvents()

            If ChartFile <> "" Then
                ' CloseClipboard in the Finally block runs only once opening has succeeded, and
                ' from then on it releases the clipboard even if saving throws.
                If (Win32ClipboardAPI.OpenClipboard(Nothing) <> 0) Then
                    Try

                        ' Determine if clipboard contains data in the CF_BITMAP format.
                        If (Win32ClipboardAPI.IsClipboardFormatAvailable(Win32ClipboardAPI.CF_BITMAP) <> 0) Then

                            ' Get a handle to the bitmap data stored in the Clipboard.
                            ClpHandle = GetClipboardData(Win32ClipboardAPI.CF_BITMAP)
                            ' A zero handle means no bitmap could be read, so nothing is saved.
                            If ClpHandle <> IntPtr.Zero Then

                                ' FromHbitmap makes a managed copy, so the image stays usable
                                ' after the clipboard is closed in the Finally block.
                                BitmapImage = Image.FromHbitmap(ClpHandle)

                                picChart.Image = BitmapImage
                                ' The format follows the extension regardless of case. "Chart.BMP"
                                ' is saved as bitmap and "chart.gif" as GIF; anything else, such
                                ' as "chart.png", gets JPEG data.
                                picChart.Image.Save(ChartFile, If(ChartFile.ToLower.EndsWith(".bmp"), Imaging.ImageFormat.Bmp, If(ChartFile.ToLower.EndsWith(".gif"), Imaging.ImageFormat.Gif, Imaging.ImageFormat.Jpeg)))

                                ' The picture box only holds the bitmap for the save; the bitmap
                                ' is disposed and the box cleared so no disposed image stays
                                ' attached.
                                BitmapImage.Dispose()
                                picChart.Image = Nothing
                            End If
                        End If
                    Finally
                        Win32ClipboardAPI.CloseClipboard()
                    End Try
                End If
            End If
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblSave_Click")
        End Try
    End Sub

    Private Sub lblSave_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblSave.MouseMove
        Try
            If lblSave.BorderStyle <> BorderStyle.Fixed3D Then
                lblChartType.BorderStyle = BorderStyle.None
                lblChartType.BackColor = Color.White

                lblPrint.BorderStyle = BorderStyle.None
                lblPrint.BackColor = Color.White

                lblSave.BorderStyle = BorderStyle.Fixed3D
                lblSave.BackColor = Color.LightGray
                lblSave.ForeColor = Color.White

                lblPreview.BorderStyle = BorderStyle.None
                lblPreview.BackColor = Color.White
            End If

        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblSave_MouseMove")
        End Try
    End Sub

    ''' <summary>
    ''' CheckPrinter returns False when no default printer exists and also when it throws; either
    ''' case shows the configured message instead of the print dialog.
    ''' </summary>
    Private Sub lblPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPrint.Click
        Try
            If CheckPrinter() Then
                ' Landscape is set before the dialog, so the settings the user sees and the
                ' printed page both use it; the drawing itself happens in
                ' PrintDocument1_PrintPage.
                PrintDocument1.DefaultPageSettings.Landscape = True
                PrintDialog1.Document = PrintDocument1
                PrintDocument1.DocumentName = "Flexflow -- Efficiency Chart"
                If PrintDialog1.ShowDialog() = DialogResult.OK Then
                    PrintDocument1.Print()
                End If
            Else
                m_oErrForm.RaiseError(1000056, "", ConfigurationMgr.GetMessageFromCode(1000026))
            End If
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblPrint_Click")
        End Try
    End Sub

    Private Sub lblPrint_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblPrint.MouseMove
        Try
            If lblPrint.BorderStyle <> BorderStyle.Fixed3D Then
                lblChartType.BorderStyle = BorderStyle.None
                lblChartType.BackColor = Color.White

                lblPrint.BorderStyle = BorderStyle.Fixed3D
                lblPrint.BackColor = Color.LightGray

                lblSave.BorderStyle = BorderStyle.None
                lblSave.BackColor = Color.White
                lblPrint.ForeColor = Color.White

                lblPreview.BorderStyle = BorderStyle.None
                lblPreview.BackColor = Color.White
            End If

        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblPrint_MouseMove")
        End Try
    End Sub

    ''' <summary>
    ''' Toggles between a plain bar chart and a combination chart. In both states series 1 is a line
    ''' and series 2 is bars; only the chart type and the colour of series 1 change, red in
    ''' combination mode and blue (0, 128, 255) in bar mode.
    ''' </summary>
    Private Sub lblChartType_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblChartType.Click
        Try
            If Me.MSCEffChart.chartType = MSChart20Lib.VtChChartType.VtChChartType2dBar Then
                Me.MSCEffChart.chartType = MSChart20Lib.VtChChartType.VtChChartType2dCombination
                With Me.MSCEffChart.Plot
                    .SeriesCollection(1).SeriesType = MSChart20Lib.VtChSeriesType.VtChSeriesType2dLine
                    .SeriesCollection(2).SeriesType = MSChart20Lib.VtChSeriesType.VtChSeriesType2dBar
                    ' Index -1 applies the brush to the whole series rather than to one point.
                    .SeriesCollection(1).DataPoints.Item(-1).Brush.FillColor.Set(255, 0, 0)
                End With
            Else
                Me.MSCEffChart.chartType = MSChart20Lib.VtChChartType.VtChChartType2dBar
                With Me.MSCEffChart.Plot
                    .SeriesCollection(1).SeriesType = MSChart20Lib.VtChSeriesType.VtChSeriesType2dLine
                    .SeriesCollection(2).SeriesType = MSChart20Lib.VtChSeriesType.VtChSeriesType2dBar
                    .SeriesCollection(1).DataPoints.Item(-1).Brush.FillColor.Set(0, 128, 255)
                End With
            End If

        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblChartType_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Preview runs the same PrintPage handler as printing but skips the default-printer check.
    ''' </summary>
    Private Sub lblPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPreview.Click
        Try
            PrintDocument1.DefaultPageSettings.Landscape = True
            PrintPreviewDialog1.Document = PrintDocument1
            PrintPreviewDialog1.ShowDialog()
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblPreview_Click")
        End Try
    End Sub

    Private Sub lblPreview_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblPreview.MouseMove
        Try
            If lblPreview.BorderStyle <> BorderStyle.Fixed3D Then
                lblChartType.BorderStyle = BorderStyle.None
                lblChartType.BackColor = Color.White

                lblPreview.BorderStyle = BorderStyle.Fixed3D
                lblPreview.BackColor = Color.LightGray

                lblSave.BorderStyle = BorderStyle.None
                lblSave.BackColor = Color.White

                lblPrint.BorderStyle = BorderStyle.None
                lblPrint.BackColor = Color.White

                lblPreview.ForeColor = Color.White
            End If
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblPreview_MouseMove")
        End Try
    End Sub

    ''' <summary>
    ''' Each MouseLeave handler restores only its own label's border and back colour to the
    ''' unhovered look.
    ''' </summary>
    Private Sub lblChartType_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblChartType.MouseLeave
        Try
            lblChartType.BorderStyle = BorderStyle.None
            lblChartType.BackColor = Color.White
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblChartType_MouseLeave")
        End Try
    End Sub

    Private Sub lblPreview_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPreview.MouseLeave
        Try
            lblPreview.BorderStyle = BorderStyle.None
            lblPreview.BackColor = Color.White
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblPreview_MouseLeave")
        End Try
    End Sub

    Private Sub lblPrint_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPrint.MouseLeave
        Try
            lblPrint.BorderStyle = BorderStyle.None
            lblPrint.BackColor = Color.White
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblPrint_MouseLeave")
        End Try
    End Sub

    Private Sub lblSave_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSave.MouseLeave
        Try
            lblSave.BorderStyle = BorderStyle.None
            lblSave.BackColor = Color.White
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.lblSave_MouseLeave")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Chooses between a full rebuild and an in-place update of the latest count. Example: with
    ''' entry at 09:40, a refresh at 10:05 sees a different hour and rebuilds, while a refresh at
    ''' 09:55 after the first load only rereads the latest count.
    ''' </summary>
    Private Sub RefreshChartData(Optional ByVal NoOfUnit As Integer = 1)
        Try
            Dim Now As Date = Date.Now
            Dim LastCount As Integer
            Dim HourCount As KeyValue
            Dim ThroughPut As KeyValueCollection
            ' The hour comparison catches crossing a clock hour. The DateDiff test catches a gap
            ' that spans whole hours but lands on the same hour value, such as exactly a day later
            ' (24 hours).
            If Now.Hour <> m_EnterTime.Hour OrElse DateDiff(DateInterval.Hour, m_EnterTime, Now) >= 1 Then
                m_EnterTime = Now
                ' Clearing first keeps the hashtable in step with the rebuilt grid, since
                ' SetChartData adds a new entry for the last row it writes.
                m_ValueHashtable.Clear()
                SetChartData()
            Else
                If m_FirstLoaded = True Then
                    SetChartData()
                Else
                    ' Asks for one hour of throughput and keeps the value of the last pair
                    ' enumerated; with no pairs, LastCount stays 0.
                    ThroughPut = FlexFlowMgr.GetUnitThroughPut(Nothing, 1)
                    For Each HourCount In ThroughPut
                        LastCount = CInt(HourCount.Value)
                    Next HourCount
                    ' Only the count column of the grid's bottom row is overwritten. With 8 hours
                    ' the upper bound is 9, so cell (9, 2) and hashtable key 9 receive the new
                    ' count, and the other rows stay as built.
                    m_QtyProcessed(m_QtyProcessed.GetUpperBound(0), 2) = LastCount
                    m_ValueHashtable(m_QtyProcessed.GetUpperBound(0)) = LastCount

                    MSCEffChart.Refresh()
                    ' The grid is assigned again so the control picks up the changed cell.
                    MSCEffChart.ChartData = m_QtyProcessed

                End If
            End If
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.RefreshChartData")
        End Try
    End Sub


    ''' <summary>
    ''' Renders the chart by the same clipboard route as saving, drawing the bitmap at its own size
    ''' at (0, 0) of the page graphics. HasMorePages is left False, so one page is produced.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim ClpHandle As IntPtr
        Dim BitmapImage As Bitmap
        Try
            MSCEffChart.EditCopy()
            System.Windows.Forms.Application.DoEvents()
            If (Win32ClipboardAPI.OpenClipboard(Nothing) <> 0) Then
                Try
                    ' Determine if clipboard contains data in the CF_BITMAP format.
                    If (Win32ClipboardAPI.IsClipboardFormatAvailable(Win32ClipboardAPI.CF_BITMAP) <> 0) Then

                        ' Get a handle to the bitmap data stored in the Clipboard.
                        ClpHandle = GetClipboardData(Win32ClipboardAPI.CF_BITMAP)
                        If ClpHandle <> IntPtr.Zero Then
                            ' The bitmap is copied out before the Finally block closes the
                            ' clipboard, and disposed once drawn.
                            BitmapImage = Image.FromHbitmap(ClpHandle)
                            e.Graphics.DrawImage(BitmapImage, 0, 0)
                            BitmapImage.Dispose()
                        End If
                    End If
                Finally
                    Win32ClipboardAPI.CloseClipboard()
                End Try
            End If
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.PrintDocument1_PrintPage")
        End Try
    End Sub


    ' Check if there is a default printer
    Private Function CheckPrinter() As Boolean
        ' If anything here throws, the error is reported and the function ends, returning the
        ' default False.
        Try
            Printer = New PrintDocument
            Printer.DocumentName = "Flexflow -- Efficiency Chart"
            ' PrinterSettings reports this literal name when the system has no default printer.
            If Printer.PrinterSettings.PrinterName = "<no default printer>" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.CheckPrinter")
        End Try
    End Function


    ''' <summary>
    ''' Builds the whole grid from configuration and the throughput source, then sets the legend,
    ''' axis titles and label placement.
    ''' </summary>
    Private Sub SetChartData()
        Try


            Dim ThroughPut As KeyValueCollection
            Dim HourCount As New KeyValue
            Dim HoursSetting As String
            Dim Row As Integer

            ' Example: NOOFHOURS "6" gives 6 hours and a grid with rows 0 to 7, while a
            ' non-numeric value such as "abc" falls back to 8 hours and rows 0 to 9.
            HoursSetting = ConfigurationMgr.GetStationConfigSetting("NOOFHOURS", "DASHBOARDNAME")
            If IsNumeric(HoursSetting) = True Then
                m_FromHoursAgo = CType(HoursSetting, Integer)
            Else
                m_FromHoursAgo = 8
            End If
            ' The grid is sized only on first load; later hourly rebuilds reuse it at that size,
            ' and rows not rewritten keep their earlier values.
            If m_FirstLoaded = True Then
                ReDim m_QtyProcessed(m_FromHoursAgo + 1, 2)
            End If

            ThroughPut = FlexFlowMgr.GetUnitThroughPut(Nothing, m_FromHoursAgo)

            Row = 0

            ' Row 0 holds caption strings, which MSChart takes as series and category labels
            ' rather than data.
            m_QtyProcessed(Row, 0) = ConfigurationMgr.GetLabelTextFromCode(1200043)
            m_QtyProcessed(Row, 1) = ConfigurationMgr.GetLabelTextFromCode(1200200)
            m_QtyProcessed(Row, 2) = ConfigurationMgr.GetLabelTextFromCode(1200201)

            For Each HourCount In ThroughPut
                Row += 1

                ' An hour key of 14 becomes the row label "14:00". Column 1 gets the same TARGET
                ' setting on every row, and column 2 gets that hour's count.
                m_QtyProcessed(Row, 0) = HourCount.Key & ":00"
                m_QtyProcessed(Row, 1) = ConfigurationMgr.GetStationConfigSetting("TARGET", "DASHBOARDNAME")
                m_QtyProcessed(Row, 2) = HourCount.Value
            Next HourCount
            ' Row is now the index of the last row written. If no rows came back, it is still 0.
            m_ValueHashtable.Add(Row, HourCount.Value)
            MSCEffChart.ChartData = m_QtyProcessed
            With MSCEffChart
                .Legend.Location.LocationType = MSChart20Lib.VtChLocationType.VtChLocationTypeBottomLeft
                .Legend.Location.Visible = True
            End With


            With MSCEffChart.Plot


                ' The axis titles reuse the hour and count captions written into row 0.
                .Axis(MSChart20Lib.VtChAxisId.VtChAxisIdX).AxisTitle.Text = ConfigurationMgr.GetLabelTextFromCode(1200043)
                .Axis(MSChart20Lib.VtChAxisId.VtChAxisIdY).AxisTitle.Text = ConfigurationMgr.GetLabelTextFromCode(1200201)

                .SeriesCollection.Item(2).DataPoints.Item(-1).DataPointLabel.LocationType = MSChart20Lib.VtChLabelLocationType.VtChLabelLocationTypeOutside
            End With

            ' Cleared only after the grid and its formatting succeed. An exception before this
            ' point leaves it True, so the next refresh repeats the full build, including sizing
            ' the grid.
            m_FirstLoaded = False
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.SetChartData")
        End Try
    End Sub

    ''' <summary>
    ''' When UPDTTLOLY converts to True, the refresh is passed the accumulated STOREDCOUNT.
    ''' Otherwise a plain refresh runs and the RESET custom entry is removed.
    ''' </summary>
    Private Sub OnLastTGFinish() Handles m_FFSystemEvent.OnLastTGFinish
        Dim IsStored As Boolean = False

        IsStored = m_DashboardData.GetCustomData("UPDTTLOLY")
        If IsStored Then
            RefreshChartData(CInt(m_DashboardData.GetCustomData("STOREDCOUNT")))
        Else
            RefreshChartData()
            UtilityMgr.RemoveCustomData("RESET")
        End If

    End Sub
    ''' <summary>
    ''' Reacts only to string payloads, compared without regard to case. "increment_efficiency"
    ''' applies NOOFINCREMENT at once, and the _DELAY form stores it instead; other strings and
    ''' non-string data are ignored.
    ''' </summary>
    Private Sub Efficiency_OnCustomEvent(ByVal data As Object, ByVal sender As System.Type) Handles m_FFSystemEvent.OnCustomEvent
        Dim DataStr As String
        Dim incrementCount As Integer
        Try
            If TypeOf data Is String Then
                DataStr = data.ToString.ToUpper
                If DataStr = "INCREMENT_EFFICIENCY" Then
                    incrementCount = m_DashboardData.GetCustomData("NOOFINCREMENT")
                    Call IncrementEfficiency(incrementCount, False)
                ElseIf DataStr = "INCREMENT_EFFICIENCY_DELAY" Then
                    incrementCount = m_DashboardData.GetCustomData("NOOFINCREMENT")
                    Call IncrementEfficiency(incrementCount, True)
                End If
            End If
        Catch ex As Exception
            m_oErrForm.RaiseError(ex, "", "EfficiencyChart.OnTGFinish")
        End Try
    End Sub

    ''' <summary>
    ''' Example: with STOREDCOUNT at 3 and an increment of 2, the delayed path stores 5 back and
    ''' leaves the chart alone until a later refresh.
    ''' </summary>
    Private Sub IncrementEfficiency(ByVal incrementCount As Integer, ByVal isDelay As Boolean)
        If isDelay = True Then
            StoredNo = CInt(m_DashboardData.GetCustomData("STOREDCOUNT"))
            StoredNo += incrementCount
            m_DashboardData.AddCustomData("STOREDCOUNT", StoredNo)
        Else
            Call RefreshChartData(incrementCount)
        End If
    End Sub
End Class
