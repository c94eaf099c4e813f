' Drives the real chart form, as the host joins it, through the host framework stand-in's station files
' and events, the chart control and clipboard stand-ins, and the printer stand-in (stubs/printer.sh).
Imports System.Reflection

''' <summary>
''' xUnit makes a new instance for each test and calls Dispose after it, so every test gets its own
''' working folder. Data and Station are process-wide singletons, but Data reads customdata.ini from
''' the current directory on each call, so saved custom data does not carry over between tests.
''' </summary>
Public Class ChartTests
    Implements IDisposable

    ''' <summary>
    ''' Start of the clock hour when the test object is made. Finish counts whole hours back from
    ''' it, so each logged time falls on the first second of its hour, and GetUnitThroughPut counts
    ''' it in that hour's row.
    ''' </summary>
    Private ReadOnly ThisHour As Date = Now.Date.AddHours(Now.Hour)
    Private ReadOnly Data As DashboardData = DashboardData.GetDashboardData()
    Private ReadOnly Station As FFEvents = FFEvents.GetFFEvents()
    ''' <summary>
    ''' Set by Open; Dispose detaches and disposes it only when a test opened one.
    ''' </summary>
    Private Chart As EfficiencyChart.EfficiencyChart

    ''' <summary>Each test starts in a new working directory holding the sample station settings, with 3 hours.</summary>
    Public Sub New()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "station.ini"), Path.Combine(folder, "station.ini"))
        ' Station, unit and custom data files are opened by relative path, so changing the current
        ' directory points everything at this test's fresh files.
        Directory.SetCurrentDirectory(folder)
        ' With NOOFHOURS at 3 the grid has four hour rows, oldest first: rows 1 to 4 hold three,
        ' two, one and zero hours ago, so GetUpperBound(0) is 4.
        Setting("NOOFHOURS=8", "NOOFHOURS=3")
        ' Under Mono a label under the pointer is raised and reset over and over, so the pointer stays off the forms.
        Cursor.Position = Point.Empty
    End Sub

    ''' <summary>
    ''' Replaces every occurrence as plain text. If the sample is absent, the file stays as it was
    ''' and nothing fails.
    ''' </summary>
    Private Shared Sub Setting(ByVal sample As String, ByVal value As String)
        File.WriteAllText("station.ini", File.ReadAllText("station.ini").Replace(sample, value))
    End Sub

    ''' <summary>
    ''' Appends one line per unit, all with the same time, in a format CDate reads back. For
    ''' example, Finish(0, 4) puts four units in the current hour.
    ''' </summary>
    Private Sub Finish(ByVal hoursAgo As Integer, Optional ByVal units As Integer = 1)
        For unit As Integer = 1 To units
            File.AppendAllText(FlexFlowMgr.UnitLogFile, ThisHour.AddHours(-hoursAgo).ToString("yyyy-MM-dd HH:mm:ss") & vbLf)
        Next
    End Sub

    Private Sub Open()
        Chart = New EfficiencyChart.EfficiencyChart
        ' Load runs within Show; DoEvents then handles the messages queued meanwhile, so the form
        ' has painted before the asserts.
        Chart.Show()
        Application.DoEvents()
    End Sub

    Private Function Produced(ByVal row As Integer) As Integer
        ' Row 0 holds the headings Hour, Target and Units Produced, so column 2 is the produced
        ' count. CInt takes it as a number or numeric text. With 3 hours, row 4 is the current
        ' hour.
        Return CInt(CType(Chart.MSCEffChart.ChartData, Object(,))(row, 2))
    End Function

    Private Function Pane() As ZedGraph.GraphPane
        ' The chart control's only child is the ZedGraphControl it adds when made.
        Return CType(Chart.MSCEffChart.Controls(0), ZedGraph.ZedGraphControl).GraphPane
    End Function

    Private Shared Function ErrorShown() As String
        ' Joins the message label texts of the visible error windows with line feeds. A window the
        ' user closed only hides, so it is left out, and an empty string means no error is
        ' showing.
        Return String.Join(vbLf, Application.OpenForms.OfType(Of ErrorMessage_Form.ErrorMessageForm).Where(Function(f) f.Visible).Select(Function(f) f.Controls(0).Text))
    End Function

    Private Shared Sub Raise(ByVal control As Control, ByVal handler As String, Optional ByVal e As EventArgs = Nothing)
        ' Calls the protected On... method by name through reflection, which raises the event as
        ' user input would. e must be of the type that method takes, for example MouseEventArgs
        ' for OnMouseMove.
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {If(e, EventArgs.Empty)})
    End Sub

    ''' <summary>Answers the next modal dialog, as a user would, once it shows.</summary>
    Private Shared Sub Answer(ByVal act As Action(Of Form))
        ' A Forms timer ticks on the UI thread, and the modal dialog's own message loop keeps it
        ' ticking, so the answer runs while ShowDialog blocks. Answer must therefore be called
        ' before the click that opens the dialog.
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   ' Takes the most recently opened modal form. Until one shows,
                                   ' each tick returns and waits another 300 ms.
                                   Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal)
                                   If dialog Is Nothing Then Return
                                   ' Disposing stops the timer before act runs, so the dialog is
                                   ' answered only once.
                                   timer.Dispose()
                                   act(dialog)
                               End Sub
        timer.Start()
    End Sub

    Private Shared Function Button(ByVal dialog As Form, ByVal text As String) As Button
        ' First throws when no button has exactly that text.
        Return AllControls(dialog).OfType(Of Button).First(Function(b) b.Text = text)
    End Function

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        ' Goes depth-first, each control before its children, so controls nested in containers are
        ' found too.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    <Fact>
    Public Sub OpeningChartsTheLastHoursFromTheStationFiles()
        ' The unit four hours ago lies outside the three-hour window and is not counted, so rows 1
        ' to 4 get 1, 0, 2 and 4.
        Finish(4) : Finish(3) : Finish(1, 2) : Finish(0, 4)
        Setting("1200244=Save Chart", "1200244=Save As Image")
        Open()

        Dim grid = CType(Chart.MSCEffChart.ChartData, Object(,))
        Assert.Equal(4, grid.GetUpperBound(0))
        Assert.Equal({"Hour", "Target", "Units Produced"}, {grid(0, 0), grid(0, 1), grid(0, 2)})
        Assert.Equal({ThisHour.AddHours(-3).Hour & ":00", "20", "1"}, {grid(1, 0), grid(1, 1), CStr(grid(1, 2))})
        Assert.Equal({ThisHour.Hour & ":00", "20", "4"}, {grid(4, 0), grid(4, 1), CStr(grid(4, 2))})
        Assert.Equal(0, Produced(2))
        Assert.Equal("Save As Image", Chart.lblSave.Text)

        Dim graph As ZedGraph.GraphPane = Pane()
        Assert.Equal({"Target", "Units Produced"}, graph.CurveList.Select(Function(c) c.Label.Text))
        Assert.True(graph.CurveList.All(Function(c) TypeOf c Is ZedGraph.BarItem))
        ' CurveList(1) is the Units Produced series; its bar heights match grid rows 1 to 4.
        Assert.Equal({1.0, 0, 2, 4}, Enumerable.Range(0, 4).Select(Function(i) graph.CurveList(1).Points(i).Y))
        Assert.Equal(Enumerable.Range(0, 4).Select(Function(h) ThisHour.AddHours(h - 3).Hour & ":00"), graph.XAxis.Scale.TextLabels)
        Assert.Equal({"Hour", "Units Produced"}, {graph.XAxis.Title.Text, graph.YAxis.Title.Text})
        Assert.True(graph.Legend.IsVisible)
        Assert.Equal(ZedGraph.LegendPos.BottomFlushLeft, graph.Legend.Position)
        ' Only one series has outside labels, so there are four value labels, not eight. On a text
        ' axis ZedGraph places the categories at 1 to 4, hence the rounded X values.
        Dim labels = graph.GraphObjList.OfType(Of ZedGraph.TextObj)()
        Assert.Equal({"1", "0", "2", "4"}, labels.Select(Function(t) t.Text))
        Assert.Equal({1.0, 2, 3, 4}, labels.Select(Function(t) Math.Round(t.Location.X)))
    End Sub

    <Fact>
    Public Sub NoOfHoursThatIsNotNumericGivesEightHours()
        ' A value that is not numeric falls back to 8 hours: eight hours back plus the current
        ' hour gives rows 1 to 9.
        Setting("NOOFHOURS=3", "NOOFHOURS=eight")
        Open()
        Assert.Equal(9, CType(Chart.MSCEffChart.ChartData, Object(,)).GetUpperBound(0))
    End Sub

    <Fact>
    Public Sub FinishedUnitRereadsOnlyTheCurrentHourAndRemovesReset()
        Finish(1)
        Data.AddCustomData("RESET", 1)
        Open()
        ' These finishes come after Open. The refresh rereads only the current hour, so row 4
        ' becomes 1, while row 3 keeps the 1 it had at opening although the log now holds two
        ' units for that hour.
        Finish(1) : Finish(0)
        Station.RaiseLastTGFinish()
        Assert.Equal({1, 1}, {Produced(3), Produced(4)})
        Assert.Equal(1.0, Pane().CurveList(1).Points(3).Y)
        Assert.Null(Data.GetCustomData("RESET"))
    End Sub

    <Fact>
    Public Sub FinishedUnitWithStoredCountKeepsReset()
        ' Custom data is saved as text, so True and 3 are kept as "True" and "3", and RESET reads
        ' back as the string "1".
        Data.AddCustomData("UPDTTLOLY", True)
        Data.AddCustomData("STOREDCOUNT", 3)
        Data.AddCustomData("RESET", 1)
        Open()
        Finish(0)
        Station.RaiseLastTGFinish()
        Assert.Equal(1, Produced(4))
        Assert.Equal("1", Data.GetCustomData("RESET"))
    End Sub

    <Fact>
    Public Sub FirstRefreshInANewClockHourRebuildsTheWholeGrid()
        Open()
        Dim entered As FieldInfo = GetType(EfficiencyChart.EfficiencyChart).GetField("m_EnterTime", BindingFlags.NonPublic Or BindingFlags.Instance)
        Finish(2) : Finish(0)
        ' m_EnterTime is private. Setting it an hour back makes the next finish fall in a later
        ' clock hour than the window's, so the whole grid is reread and the unit logged two hours
        ' ago shows in row 2.
        entered.SetValue(Chart, Now.AddHours(-1))
        Station.RaiseLastTGFinish()
        Assert.Equal({1, 1}, {Produced(2), Produced(4)})
        ' A window built in a clock hour of a larger number, as at 23:00 before midnight, is rebuilt too.
        Finish(3)
        ' An enter time in the next clock hour also forces a rebuild, so the unit logged three
        ' hours ago now shows in row 1.
        entered.SetValue(Chart, ThisHour.AddHours(1))
        Station.RaiseLastTGFinish()
        Assert.Equal(1, Produced(1))
    End Sub

    <Fact>
    Public Sub CustomEventsIncrementLaterOrRefreshAtOnceAndOthersAreIgnored()
        Data.AddCustomData("STOREDCOUNT", 3)
        Data.AddCustomData("NOOFINCREMENT", 2)
        Open()
        Finish(0)
        ' The mixed-case name still counts as the delay event: STOREDCOUNT grows by NOOFINCREMENT,
        ' 3 + 2 = 5. No refresh happens, so the unit finished after Open is not yet in row 4.
        Station.RaiseCustomEvent("increment_Efficiency_Delay", GetType(ChartTests))
        Assert.Equal("5", Data.GetCustomData("STOREDCOUNT"))
        Station.RaiseCustomEvent("SHIFT_CHANGE", GetType(ChartTests))
        ' An unknown name and data that is not a string are both ignored, as row 4 still shows 0
        ' below.
        Station.RaiseCustomEvent(42, GetType(ChartTests))
        Assert.Equal(0, Produced(4))
        ' This event refreshes at once and leaves STOREDCOUNT unchanged.
        Station.RaiseCustomEvent("INCREMENT_EFFICIENCY", GetType(ChartTests))
        Assert.Equal(1, Produced(4))
        Assert.Equal("5", Data.GetCustomData("STOREDCOUNT"))
    End Sub

    <Fact>
    Public Sub ChartTypeSwitchesCombinationAndBarViews()
        Open()
        ' The first click switches to the combination view, with Target drawn as a red line over
        ' the produced bars.
        Raise(Chart.lblChartType, "OnClick")
        Dim target = Pane().CurveList(0)
        Assert.IsType(Of ZedGraph.LineItem)(target)
        Assert.Equal(Color.FromArgb(255, 0, 0), target.Color)
        Assert.IsType(Of ZedGraph.BarItem)(Pane().CurveList(1))
        ' Back in the bar chart type, Target stays a line, now blue, because Draw picks line or
        ' bar from each series' SeriesType and uses the chart type only to trigger a redraw.
        Raise(Chart.lblChartType, "OnClick")
        Assert.Equal(MSChart20Lib.VtChChartType.VtChChartType2dBar, Chart.MSCEffChart.chartType)
        Assert.IsType(Of ZedGraph.LineItem)(Pane().CurveList(0))
        Assert.Equal(Color.FromArgb(0, 128, 255), Pane().CurveList(0).Color)
    End Sub

    <Fact>
    Public Sub SaveChartWritesTheChosenFileEachTimeCancelWritesNothingAndAFailedSaveClosesTheClipboard()
        Open()
        ' Saves twice with different extensions; each written image must have the chart control's
        ' size in pixels.
        For Each name As String In {"first.jpg", "second.bmp"}
            Dim chosen As String = Path.GetFullPath(name)
            SaveAs(chosen)
            Using saved As Image = Image.FromFile(chosen)
                Assert.Equal(Chart.MSCEffChart.Size, saved.Size)
            End Using
        Next
        ' Cancel must write no file and show no error.
        Answer(Sub(dialog) Button(dialog, "Cancel").PerformClick())
        Raise(Chart.lblSave, "OnClick")
        Assert.Equal(2, Directory.GetFiles(".").Count(Function(f) f.EndsWith(".jpg") OrElse f.EndsWith(".bmp")))
        Assert.Equal("", ErrorShown())
        ' No file can be created under /proc, so this save fails. The error names the click
        ' handler, and a false CloseClipboard shows the handler did not leave the clipboard open.
        SaveAs("/proc/chart.jpg")
        Assert.Contains("lblSave_Click", ErrorShown())
        Assert.False(CloseClipboard(), "the clipboard was left open")
    End Sub

    Private Sub SaveAs(ByVal chosen As String)
        Answer(Sub(dialog)
                   ' Types the full path into the first combo box with empty text, taken as the
                   ' file name box, then presses Save.
                   AllControls(dialog).OfType(Of ComboBox).First(Function(c) c.Text = "").Text = chosen
                   Button(dialog, "Save").PerformClick()
               End Sub)
        Raise(Chart.lblSave, "OnClick")
    End Sub

    ''' <summary>
    ''' Win32 CloseClipboard returns false when this thread holds no open clipboard.
    ''' </summary>
    Private Declare Function CloseClipboard Lib "user32" () As Boolean

    <Fact>
    Public Sub HoverRaisesOneLabelAndLeavingResetsIt()
        Open()
        Dim move As New MouseEventArgs(MouseButtons.None, 0, 5, 5, 0)
        ' Moving onto lblPrint after lblSave must leave only lblPrint raised, Fixed3D and light
        ' gray, with the other labels flat and white.
        Raise(Chart.lblSave, "OnMouseMove", move)
        Raise(Chart.lblPrint, "OnMouseMove", move)
        Assert.Equal({BorderStyle.None, BorderStyle.Fixed3D, BorderStyle.None, BorderStyle.None}, {Chart.lblSave.BorderStyle, Chart.lblPrint.BorderStyle, Chart.lblPreview.BorderStyle, Chart.lblChartType.BorderStyle})
        Assert.Equal({Color.White, Color.LightGray}, {Chart.lblSave.BackColor, Chart.lblPrint.BackColor})
        Raise(Chart.lblPrint, "OnMouseLeave")
        Assert.Equal(BorderStyle.None, Chart.lblPrint.BorderStyle)
        Assert.Equal(Color.White, Chart.lblPrint.BackColor)
    End Sub

    <Fact>
    Public Sub ErrorInAHandlerShowsInTheErrorForm()
        ' A line CDate cannot parse makes the unit count throw while the chart data is set at
        ' load. The error window shows the source, a colon, then the message.
        File.WriteAllText(FlexFlowMgr.UnitLogFile, "not a time" & vbLf)
        Open()
        Assert.StartsWith("EfficiencyChart.SetChartData: ", ErrorShown())
    End Sub

    <Fact>
    Public Sub PrintPreviewShowsOneLandscapePageWithTheChartAtTheOrigin()
        Open()
        Dim landscape As New List(Of Boolean)
        ' Records Landscape for each printed page, so both the page count and the orientation are
        ' checked.
        AddHandler Chart.PrintDocument1.PrintPage, Sub(sender, e) landscape.Add(e.PageSettings.Landscape)
        Dim pages As New List(Of Bitmap)
        Answer(Sub(dialog)
                   ' Mono's preview control keeps the pages it drew in page_infos.
                   Dim shown = GetType(PrintPreviewControl).GetField("page_infos", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(CType(dialog, PrintPreviewDialog).PrintPreviewControl)
                   ' New Bitmap copies each preview page so the image stays usable after the
                   ' dialog closes.
                   pages.AddRange(CType(shown, Drawing.Printing.PreviewPageInfo()).Select(Function(p) New Bitmap(p.Image)))
                   dialog.Close()
               End Sub)
        Raise(Chart.lblPreview, "OnClick")
        Assert.Equal({True}, landscape)
        Dim page As Bitmap = pages.Single()
        ' Samples every fourth pixel. The non-white pixels must start near the page origin and end
        ' near the chart control's size, with a margin for the sampling step.
        Dim inked = (From x In Enumerable.Range(0, page.Width \ 4) From y In Enumerable.Range(0, page.Height \ 4)
                     Where page.GetPixel(x * 4, y * 4).ToArgb() <> Color.White.ToArgb() Select New Point(x * 4, y * 4)).ToList()
        Assert.InRange(inked.Min(Function(p) p.X), 0, 4)
        Assert.InRange(inked.Min(Function(p) p.Y), 0, 4)
        Assert.InRange(inked.Max(Function(p) p.X), Chart.MSCEffChart.Width - 12, Chart.MSCEffChart.Width + 4)
        Assert.InRange(inked.Max(Function(p) p.Y), Chart.MSCEffChart.Height - 12, Chart.MSCEffChart.Height + 4)
        Assert.Equal("", ErrorShown())
    End Sub

    <Fact>
    Public Sub PrintChartPrintsOneLandscapePageOnTheDefaultPrinter()
        ' The printer writes each job as a PDF into the profile's PDF folder; files already there
        ' before the test are left out.
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim before() As String = If(Directory.Exists(folder), Directory.GetFiles(folder), {})
        Open()
        Answer(Sub(dialog) Button(dialog, "OK").PerformClick())
        Raise(Chart.lblPrint, "OnClick")
        Assert.Equal("", ErrorShown())
        Dim pdf As String = ""
        ' Polls up to 60 times at 500 ms each, 30 seconds in all, until the new file contains the
        ' PDF end marker %%EOF.
        For wait As Integer = 1 To 60
            Threading.Thread.Sleep(500)
            Dim printed = If(Directory.Exists(folder), Directory.GetFiles(folder).Except(before), {})
            If printed.Any() Then pdf = File.ReadAllText(printed.Single())
            If pdf.Contains("%%EOF") Then Exit For
        Next
        ' [^s] keeps the page tree, /Type /Pages, out of the count. A MediaBox wider than it is
        ' high means landscape.
        Assert.Single(Text.RegularExpressions.Regex.Matches(pdf, "/Type\s*/Page[^s]"))
        Dim box = Text.RegularExpressions.Regex.Match(pdf, "/MediaBox\s*\[\s*0 0 (\d+) (\d+)")
        Assert.True(CInt(box.Groups(1).Value) > CInt(box.Groups(2).Value), "landscape: " & box.Value)
    End Sub

    <Fact>
    Public Sub WithoutAPrinterPrintChartEndsInAnErrorMessage()
        ' No CUPS server answers a new domain's first printing, on a new thread: as on a machine without a printer.
        Dim domain As AppDomain = AppDomain.CreateDomain("no printer", Nothing, AppDomain.CurrentDomain.SetupInformation)
        ' Set before the new domain prints for the first time, and cleared in Finally so later
        ' tests print normally.
        Environment.SetEnvironmentVariable("CUPS_SERVER", "/nonexistent")
        Try
            domain.DoCallBack(AddressOf PrintWithoutPrinter)
            ' The error text is handed back through the domain's data, which the other domain
            ' sets.
            Assert.Equal("EfficiencyChart.lblPrint_Click: No printers are installed.", domain.GetData("error"))
        Finally
            Environment.SetEnvironmentVariable("CUPS_SERVER", Nothing)
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>
    ''' Shared because DoCallBack runs it in the other domain without an instance. It builds its own
    ''' ChartTests there, with its own working folder, and Using disposes it on that thread.
    ''' </summary>
    Private Shared Sub PrintWithoutPrinter()
        Dim thread As New Threading.Thread(Sub()
                                               Using test As New ChartTests
                                                   test.Open()
                                                   Answer(Sub(dialog) Button(dialog, "OK").PerformClick())
                                                   Raise(test.Chart.lblPrint, "OnClick")
                                                   AppDomain.CurrentDomain.SetData("error", ErrorShown())
                                               End Using
                                           End Sub)
        thread.Start()
        thread.Join()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Error windows are disposed even when no form was opened, so none shows in the next
        ' test's ErrorShown.
        For Each shown In Application.OpenForms.OfType(Of ErrorMessage_Form.ErrorMessageForm).ToList()
            shown.Dispose()
        Next
        If Chart Is Nothing Then Return
        ' The form never lets go of the host's events; a test's form must, so later tests' events miss it.
        GetType(EfficiencyChart.EfficiencyChart).GetProperty("m_FFSystemEvent", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Chart, Nothing)
        Chart.Dispose()
    End Sub
End Class
