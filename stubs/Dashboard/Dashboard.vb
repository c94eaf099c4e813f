' Stand-in for the host program that loads the dashboard form: it runs the chart and plays the station
' from lines typed on standard input. "finish" records a unit finished now in the unit log and raises
' OnLastTGFinish; "event TEXT" raises OnCustomEvent with TEXT. Each reaches the form on its UI thread.
Module Dashboard
    Sub Main()
        Dim chart As New EfficiencyChart.EfficiencyChart
        AddHandler chart.Load, Sub() Call New Threading.Thread(Sub() Play(chart)) With {.IsBackground = True}.Start()
        Application.Run(chart)
    End Sub

    Private Sub Play(ByVal chart As Form)
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            If line = "finish" Then
                File.AppendAllText(FlexFlowMgr.UnitLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & vbLf)
                chart.Invoke(Sub() FFEvents.GetFFEvents().RaiseLastTGFinish())
            ElseIf line.StartsWith("event ") Then
                chart.Invoke(Sub() FFEvents.GetFFEvents().RaiseCustomEvent(line.Substring(6), GetType(Dashboard)))
            End If
            line = Console.ReadLine()
        Loop
    End Sub
End Module
