' Stand-in for the host framework (FlexFlow) that the chart form imports. The station's data are plain
' files in the working directory: station.ini (settings by [SECTION], with label and message texts),
' units.log (one finish time a line) and customdata.ini (the saved custom data, one name=value a line).
Namespace FlexFlow

    Public Class KeyValue
        Public Key As Object
        Public Value As Object
    End Class

    Public Class KeyValueCollection
        Inherits List(Of KeyValue)
    End Class

    Public Class FlexFlowMgr
        Public Const UnitLogFile As String = "units.log"

        ''' <summary>
        ''' One item for each clock hour from the given hours before the current hour up to the current
        ''' hour, oldest first: the hour of the day and the units finished in it.
        ''' </summary>
        Public Shared Function GetUnitThroughPut(ByVal station As Object, ByVal hours As Integer) As KeyValueCollection
            Dim finished = If(File.Exists(UnitLogFile), File.ReadAllLines(UnitLogFile), New String() {}).Where(Function(line) line.Trim <> "").Select(Function(line) CDate(line)).ToArray()
            Dim hourStart As Date = Now
            hourStart = hourStart.Date.AddHours(hourStart.Hour - hours)
            GetUnitThroughPut = New KeyValueCollection
            For i As Integer = 0 To hours
                Dim from As Date = hourStart.AddHours(i)
                GetUnitThroughPut.Add(New KeyValue With {.Key = from.Hour, .Value = finished.Count(Function(t) t >= from AndAlso t < from.AddHours(1))})
            Next
        End Function
    End Class

    Public Class ConfigurationMgr
        ''' <summary>The setting's value from station.ini; an empty string when it is missing.</summary>
        Public Shared Function GetStationConfigSetting(ByVal name As String, ByVal section As String) As String
            Dim value As String = ""
            SettingsFile.Read("station.ini").TryGetValue(section & "." & name, value)
            Return value
        End Function

        Public Shared Function GetLabelTextFromCode(ByVal code As Integer) As String
            Return GetStationConfigSetting(CStr(code), "LABELS")
        End Function

        Public Shared Function GetEnglishLabelTextFromCode(ByVal code As Integer) As String
            Return GetLabelTextFromCode(code)
        End Function

        Public Shared Function GetMessageFromCode(ByVal code As Integer) As String
            Return GetStationConfigSetting(CStr(code), "MESSAGES")
        End Function
    End Class

    ''' <summary>The custom data that the station's parts share, kept in customdata.ini.</summary>
    Public Class DashboardData
        Private Shared ReadOnly Instance As New DashboardData

        Public Shared Function GetDashboardData() As DashboardData
            Return Instance
        End Function

        ''' <summary>The saved value, or Nothing when there is none.</summary>
        Public Function GetCustomData(ByVal key As String) As Object
            Dim value As String = Nothing
            SettingsFile.Read(SettingsFile.CustomData).TryGetValue(key, value)
            Return value
        End Function

        Public Sub AddCustomData(ByVal key As String, ByVal value As Object)
            Dim data = SettingsFile.Read(SettingsFile.CustomData)
            data(key) = CStr(value)
            SettingsFile.Write(data)
        End Sub
    End Class

    Public Class UtilityMgr
        Public Shared Sub RemoveCustomData(ByVal key As String)
            Dim data = SettingsFile.Read(SettingsFile.CustomData)
            data.Remove(key)
            SettingsFile.Write(data)
        End Sub
    End Class

    Public Class FFEvents
        Private Shared ReadOnly Instance As New FFEvents

        Public Event OnLastTGFinish()
        Public Event OnCustomEvent(ByVal data As Object, ByVal sender As System.Type)

        Public Shared Function GetFFEvents() As FFEvents
            Return Instance
        End Function

        Public Sub RaiseLastTGFinish()
            RaiseEvent OnLastTGFinish()
        End Sub

        Public Sub RaiseCustomEvent(ByVal data As Object, ByVal sender As System.Type)
            RaiseEvent OnCustomEvent(data, sender)
        End Sub
    End Class

    Friend Module SettingsFile
        Public Const CustomData As String = "customdata.ini"

        ''' <summary>Reads name=value lines; after a [SECTION] line the names read as SECTION.name.</summary>
        Public Function Read(ByVal path As String) As Dictionary(Of String, String)
            Dim section As String = ""
            Dim settings As New Dictionary(Of String, String)
            If Not File.Exists(path) Then Return settings
            For Each line As String In File.ReadAllLines(path)
                line = line.Trim
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2) & "."
                ElseIf line.Contains("=") Then
                    settings(section & line.Substring(0, line.IndexOf("="c)).Trim) = line.Substring(line.IndexOf("="c) + 1).Trim
                End If
            Next
            Return settings
        End Function

        Public Sub Write(ByVal data As Dictionary(Of String, String))
            File.WriteAllLines(CustomData, data.Select(Function(pair) pair.Key & "=" & pair.Value))
        End Sub
    End Module

End Namespace
