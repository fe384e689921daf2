''' <summary>
''' Draws one dose pulse as a box from its start to its end time, as high as the main sensor's dose
''' rate, and reports the pulse's number, duration, dose and dose rate under the cursor.
''' </summary>
Public Class PulseSectionRenderable
    Inherits AbstractRenderable

    ''' <summary>
    ''' Holds the pulse this renderable reads all its times, values and unit from. It can be
    ''' replaced through RenderableBaseObject.
    ''' </summary>
    Private _pulse As PulseSection

    Public Sub New(ByVal pulse As PulseSection)
        _pulse = pulse
    End Sub

    ''' <summary>
    ''' Returns whatever the pulse carries. The PulseSection constructor sets Gray and PulseSection,
    ''' so these are the values unless a caller changes the fields afterwards.
    ''' </summary>
    Public Overrides ReadOnly Property BaseUnit() As MeasurementItem.BaseUnits
        Get
            Return _pulse.BaseUnit
        End Get
    End Property

    Public Overrides ReadOnly Property ItemType() As Measurement.ItemTypes
        Get
            Return _pulse.ItemType
        End Get
    End Property

    Public Overrides ReadOnly Property MinTime() As Double
        Get
            Return _pulse.StartTime
        End Get
    End Property

    Public Overrides ReadOnly Property MaxTime() As Double
        Get
            Return _pulse.EndTime
        End Get
    End Property

    ''' <summary>
    ''' The value range always includes 0, so the baseline stays on the scale. For a rate of 2.5,
    ''' MaxValue is 2.5 and MinValue is 0; for a rate of -1, MaxValue is 0 and MinValue is -1.
    ''' </summary>
    Public Overrides ReadOnly Property MaxValue() As Double
        Get
            Return CDbl(IIf(_pulse.MainSensorDoseRate > 0, _pulse.MainSensorDoseRate, 0))
        End Get
    End Property

    Public Overrides ReadOnly Property MinValue() As Double
        Get
            Return CDbl(IIf(_pulse.MainSensorDoseRate > 0, 0, _pulse.MainSensorDoseRate))
        End Get
    End Property

    Public Overrides Property RenderableBaseObject() As Object
        Get
            Return _pulse
        End Get
        Set(ByVal value As Object)
            ' CType throws InvalidCastException when the object is not a PulseSection. Nothing is
            ' stored as Nothing.
            _pulse = CType(value, PulseSection)
        End Set
    End Property

    ''' <summary>
    ''' Up at the start, across at the dose rate, down at the end; pulses outside the window's time
    ''' span give an empty collection.
    ''' </summary>
    Public Overrides Function Render(ByVal ViewWindow As GraphRenderer.ViewWindow, ByVal UnitFactor As Double, ByVal UnitShiftValue As Double, ByVal TimeFactor As Double, ByVal Options As GraphRenderer.RenderOptions) As System.Windows.Media.PathFigureCollection
        Dim result As New System.Windows.Media.PathFigureCollection
        ' Uses an overlap test, so a pulse that is only partly inside the window is still drawn.
        ' Its x values can then fall below 0 or beyond the window width.
        If ViewWindow Is Nothing OrElse MinTime > ViewWindow.EndTime OrElse MaxTime < ViewWindow.StartTime Then Return result
        ' Converts times to x positions relative to the window start. For a window starting at 1
        ' s, a pulse starting at 2 s and a TimeFactor of 100, x1 is 100.
        Dim x1 As Double = (MinTime - ViewWindow.StartTime) * TimeFactor
        Dim x2 As Double = (MaxTime - ViewWindow.StartTime) * TimeFactor
        ' Computes the baseline. When ValueMin is 0 or more, this reduces to ValueMax; for
        ' ValueMax 10 and ValueMin 0 with a UnitFactor of 20, yZero is 200. When ValueMin is
        ' negative, it becomes ValueMax + 2 × ValueMin, so ValueMax 10 and ValueMin -2 give 6 ×
        ' UnitFactor.
        Dim yZero As Double = (ViewWindow.ValueMax - Math.Abs(ViewWindow.ValueMin) + ViewWindow.ValueMin) * UnitFactor
        ' Screen y grows downward, so a positive rate puts the top above the baseline. With yZero
        ' 200, a rate of 3 and a UnitFactor of 20, yTop is 140.
        Dim yTop As Double = yZero - _pulse.MainSensorDoseRate * UnitFactor
        Dim figure As New System.Windows.Media.PathFigure With {.StartPoint = New System.Windows.Point(x1, yZero)}
        Dim points As New System.Windows.Media.PointCollection From {New System.Windows.Point(x1, yTop), New System.Windows.Point(x2, yTop), New System.Windows.Point(x2, yZero)}
        ' The figure is left open, so no stroke is drawn along the baseline between the end and
        ' the start.
        figure.Segments.Add(New System.Windows.Media.PolyLineSegment(points, True))
        ' Freezing makes the figure read-only, which lets it be handed to another thread.
        figure.Freeze()
        result.Add(figure)
        Return result
    End Function

    Public Overrides Sub GetValueByTime(ByVal Time As Double, ByRef Value As List(Of MeasurementItem))
        If Value Is Nothing Then Value = New List(Of MeasurementItem)
        ' The list is cleared before the time test, so a time outside the pulse leaves the caller
        ' with an empty list rather than old values. Both bounds are inclusive.
        Value.Clear()
        If Time < MinTime Or Time > MaxTime Then Exit Sub
        With _pulse
            ' Reports six items. The two dose-rate items differ from the others only in their
            ' fifth argument, True. The optional sensor's values are reported in Gray like the
            ' main sensor's.
            Value.Add(New MeasurementItem(Measurement.ItemTypes.PulseIndex, .PulseIndex, MeasurementItem.BaseUnits.None, 0, False, True, True))
            Value.Add(New MeasurementItem(Measurement.ItemTypes.PulseDuration, .Duration, MeasurementItem.BaseUnits.Second, 4, False, True, True))
            Value.Add(New MeasurementItem(Measurement.ItemTypes.InternalDoseChannelPulseDose, .MainSensorDose, MeasurementItem.BaseUnits.Gray, 4, False, True, True))
            Value.Add(New MeasurementItem(Measurement.ItemTypes.InternalDoseChannelPulseDoseRate, .MainSensorDoseRate, MeasurementItem.BaseUnits.Gray, 4, True, True, True))
            Value.Add(New MeasurementItem(Measurement.ItemTypes.ExternalDoseChannelPulseDose, .OptionalSensorDose, MeasurementItem.BaseUnits.Gray, 4, False, True, True))
            Value.Add(New MeasurementItem(Measurement.ItemTypes.ExternalDoseChannelPulseDoseRate, .OptionalSensorRate, MeasurementItem.BaseUnits.Gray, 4, True, True, True))
        End With
    End Sub
End Class
