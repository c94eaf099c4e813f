' Stand-in for the MSChart control's type library (MSChart20Lib): the enums and the parts of the chart
' that the chart form sets. Each change draws the chart again (AxMSChart.Draw).
Namespace MSChart20Lib
    ''' <summary>
    ''' The chart parts nest under one control: Plot holds two axes, looked up by the VtChAxisId
    ''' value used as an array index, and a SeriesCollection; each Series has one DataPoints with a
    ''' Brush and a label, and Legend has one Location. Every part keeps the control it was made
    ''' with. Each property setter, and VtColor.Set, calls Draw through ChartPart.Changed, even when
    ''' the value does not change. VtColor.Value is a plain field, so assigning it directly draws
    ''' nothing.
    ''' </summary>
    Public Enum VtChChartType
        VtChChartType2dBar = 1
        VtChChartType2dCombination = 2
    End Enum

    Public Enum VtChSeriesType
        VtChSeriesType2dBar = 1
        VtChSeriesType2dLine = 2
    End Enum

    Public Enum VtChLabelLocationType
        VtChLabelLocationTypeOutside = 1
    End Enum

    Public Enum VtChLocationType
        VtChLocationTypeBottomLeft = 1
    End Enum

    Public Enum VtChAxisId
        VtChAxisIdX = 0
        VtChAxisIdY = 1
    End Enum

    ''' <summary>A part of the chart: a change to it draws the chart again.</summary>
    Public MustInherit Class ChartPart
        Protected ReadOnly Chart As AxMSChart20Lib.AxMSChart

        Protected Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            Me.Chart = chart
        End Sub

        Protected Sub Changed()
            Chart.Draw()
        End Sub
    End Class

    Public Class Plot
        Inherits ChartPart
        Private ReadOnly Axes() As Axis = {New Axis(Chart), New Axis(Chart)}
        Public ReadOnly SeriesCollection As New SeriesCollection(Chart)

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub

        Public ReadOnly Property Axis(ByVal id As VtChAxisId) As Axis
            Get
                Return Axes(id)
            End Get
        End Property
    End Class

    Public Class SeriesCollection
        Inherits ChartPart
        Private ReadOnly Series As New List(Of Series)

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub

        ''' <summary>The series counted from 1; a series is made when it is first asked for.</summary>
        Default Public ReadOnly Property Item(ByVal index As Short) As Series
            Get
                Do While Series.Count < index
                    Series.Add(New Series(Chart))
                Loop
                Return Series(index - 1)
            End Get
        End Property
    End Class

    Public Class Series
        Inherits ChartPart
        Private m_SeriesType As VtChSeriesType = VtChSeriesType.VtChSeriesType2dBar
        Public ReadOnly DataPoints As New DataPoints(Chart)

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub

        Public Property SeriesType As VtChSeriesType
            Get
                Return m_SeriesType
            End Get
            Set(ByVal value As VtChSeriesType)
                m_SeriesType = value
                Changed()
            End Set
        End Property
    End Class

    Public Class DataPoints
        Inherits ChartPart
        Public ReadOnly Brush As New Brush(Chart)
        Public ReadOnly DataPointLabel As New DataPointLabel(Chart)

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub

        ''' <summary>The series' points: only -1, every point, is used, so all share one setting.</summary>
        Public ReadOnly Property Item(ByVal index As Integer) As DataPoints
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class Brush
        Inherits ChartPart
        Public ReadOnly FillColor As New VtColor(Chart)

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub
    End Class

    Public Class VtColor
        Inherits ChartPart
        Public Value As Color = Color.Empty

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub

        Public Sub [Set](ByVal red As Short, ByVal green As Short, ByVal blue As Short)
            Value = Color.FromArgb(red, green, blue)
            Changed()
        End Sub
    End Class

    Public Class DataPointLabel
        Inherits ChartPart
        Private m_LocationType As VtChLabelLocationType

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub

        Public Property LocationType As VtChLabelLocationType
            Get
                Return m_LocationType
            End Get
            Set(ByVal value As VtChLabelLocationType)
                m_LocationType = value
                Changed()
            End Set
        End Property
    End Class

    Public Class Axis
        Inherits ChartPart
        Public ReadOnly AxisTitle As New AxisTitle(Chart)

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub
    End Class

    Public Class AxisTitle
        Inherits ChartPart
        Private m_Text As String = ""

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(ByVal value As String)
                m_Text = value
                Changed()
            End Set
        End Property
    End Class

    Public Class Legend
        Inherits ChartPart
        Public ReadOnly Location As New Location(Chart)

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub
    End Class

    Public Class Location
        Inherits ChartPart
        Private m_LocationType As VtChLocationType
        Private m_Visible As Boolean

        Public Sub New(ByVal chart As AxMSChart20Lib.AxMSChart)
            MyBase.New(chart)
        End Sub

        Public Property LocationType As VtChLocationType
            Get
                Return m_LocationType
            End Get
            Set(ByVal value As VtChLocationType)
                m_LocationType = value
                Changed()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal value As Boolean)
                m_Visible = value
                Changed()
            End Set
        End Property
    End Class
End Namespace
