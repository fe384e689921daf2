''' <summary>
''' Marks a time-trigger section with a vertical line at its start and at its end, and reports
''' both times under the cursor. It spans no values, so it leaves the value scale alone.
''' </summary>
Public Class TimeTriggerSectionRenderable
    Inherits AbstractRenderable

    ''' <summary>
    ''' Holds the section whose start and end times are drawn and reported.
    ''' </summary>
    Private _section As Section

    Public Sub New(ByVal section As Section)
        _section = section
    End Sub

    Public Overrides ReadOnly Property BaseUnit() As MeasurementItem.BaseUnits
        Get
            Return _section.BaseUnit
        End Get
    End Property

    Public Overrides ReadOnly Property ItemType() As Measurement.ItemTypes
        Get
            Return _section.ItemType
        End Get
    End Property

    Public Overrides ReadOnly Property MinTime() As Double
        Get
            Return _section.StartTime
        End Get
    End Property

    Public Overrides ReadOnly Property MaxTime() As Double
        Get
            Return _section.EndTime
        End Get
    End Property

    Public Overrides ReadOnly Property MaxValue() As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property MinValue() As Double
        Get
            Return 0
        End Get
    End Property

    Public Overrides Property RenderableBaseObject() As Object
        Get
            Return _section
        End Get
        Set(ByVal value As Object)
            ' CType throws InvalidCastException when the object is not a Section.
            _section = CType(value, Section)
        End Set
    End Property

    Public Overrides Function Render(ByVal ViewWindow As GraphRenderer.ViewWindow, ByVal UnitFactor As Double, ByVal UnitShiftValue As Double, ByVal TimeFactor As Double, ByVal Options As GraphRenderer.RenderOptions) As System.Windows.Media.PathFigureCollection
        Dim result As New System.Windows.Media.PathFigureCollection
        ' Tests each edge on its own, unlike the pulse box. A section that starts before the
        ' window and ends after it therefore draws no line at all.
        If ViewWindow Is Nothing Then Return result
        For Each t As Double In New Double() {MinTime, MaxTime}
            ' Both ends of the test are inclusive. For a section from 5 s to 8 s in a window from
            ' 6 s to 20 s, only the end line is drawn, at x = (8 − 6) × TimeFactor.
            If t < ViewWindow.StartTime Or t > ViewWindow.EndTime Then Continue For
            Dim x As Double = (t - ViewWindow.StartTime) * TimeFactor
            Dim figure As New System.Windows.Media.PathFigure With {.StartPoint = New System.Windows.Point(x, 0)}
            ' Draws the line from y 0 down to the window height scaled by UnitFactor, so it spans
            ' the whole plot height whatever the values.
            figure.Segments.Add(New System.Windows.Media.LineSegment(New System.Windows.Point(x, ViewWindow.Height * UnitFactor), True))
            figure.Freeze()
            result.Add(figure)
        Next
        Return result
    End Function

    Public Overrides Sub GetValueByTime(ByVal Time As Double, ByRef Value As List(Of MeasurementItem))
        If Value Is Nothing Then Value = New List(Of MeasurementItem)
        Value.Clear()
        ' Both items report the section's own start and end times, not the cursor time, so every
        ' cursor position inside the section gives the same two values.
        If Time < MinTime Or Time > MaxTime Then Exit Sub
        Value.Add(New MeasurementItem(Measurement.ItemTypes.TimeTriggerStartTime, MinTime, MeasurementItem.BaseUnits.Second, 4, False, True, True))
        Value.Add(New MeasurementItem(Measurement.ItemTypes.TimeTriggerEndTime, MaxTime, MeasurementItem.BaseUnits.Second, 4, False, True, True))
    End Sub
End Class
