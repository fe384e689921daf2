''' <summary>
''' Wraps one formatted measurement item as a renderable that draws it as a flat horizontal line
''' over a time span. The constructor fixes that span from a start time and a duration, and MinTime,
''' MaxTime and GetValueByTime all read it. The value bounds come from the wrapped item's source
''' value, split by sign. Render uses those bounds to skip items outside the view window and clips
''' the line to the window's time range.
''' </summary>
Public Class FormattedMeasurementItemRenderable
  Inherits AbstractRenderable

#Region "Members"

  Private _baseItem As FormattedMeasurementItem
  Private _duration As Double
  Private _startTime As Double

#End Region

#Region "Construction"

  ''' <summary>
  ''' The item is stored as given. BaseUnit, ItemType, MaxValue and MinValue all dereference it, so
  ''' a Nothing item makes them throw.
  ''' </summary>
  Public Sub New(ByVal formattedMeasurementItem As FormattedMeasurementItem, ByVal measurementDuration As Double, ByVal startTime As Double)
    Me._baseItem = formattedMeasurementItem
    Me._duration = measurementDuration
    Me._startTime = startTime
  End Sub

#End Region

#Region "Render Overloads"

  Public Overloads Overrides Function Render(ByVal ViewWindow As GraphRenderer.ViewWindow, _
                                             ByVal UnitFactor As Double, _
                                             ByVal UnitShiftValue As Double, _
                                             ByVal TimeFactor As Double, _
                                             ByVal Options As GraphRenderer.RenderOptions) As Windows.Media.PathFigureCollection
    ' Passes Nothing for the drawn-points list, so callers of the public overload get only the
    ' path figures.
    Return Me.Render(ViewWindow, UnitFactor, UnitShiftValue, TimeFactor, Options, Nothing)
  End Function

  Private Overloads Function Render(ByVal ViewWindow As GraphRenderer.ViewWindow, _
                                    ByVal UnitFactor As Double, _
                                    ByVal UnitShiftValue As Double, _
                                    ByVal TimeFactor As Double, _
                                    ByVal Options As GraphRenderer.RenderOptions, _
                                    ByRef DrawnPoints As Generic.List(Of System.Windows.Point)) As Windows.Media.PathFigureCollection

    Dim RetVal As New Windows.Media.PathFigureCollection

    'Exit if viewwindow is not in range
    If IIf(Me.MaxValue <> 0D, Me.MaxValue, Me.MinValue) < ViewWindow.ValueMin Or _
        IIf(Me.MaxValue <> 0D, Me.MaxValue, Me.MinValue) > ViewWindow.ValueMax Or _
        Me.MinTime > ViewWindow.EndTime Or _
        Me.MaxTime < ViewWindow.StartTime Then

      ' Reached when the item's value lies outside the window's value range, or its time span does
      ' not overlap the window. MaxValue is used if nonzero, else MinValue, and together these
      ' give the source value. An empty collection means nothing is drawn.
      Return RetVal
    End If

    'Create Pathfigure
    Dim PathFigure As New Windows.Media.PathFigure()

    Dim YPos As Double
    ' Example: with ValueMin 0, ValueMax 10, value 4 and UnitFactor 2, YPos is (10 - (0 + 4) + 0)
    ' * 2 = 12. The start and end points share this YPos, so the line is horizontal.
    YPos = (ViewWindow.ValueMax - (Math.Abs(ViewWindow.ValueMin) + IIf(Me.MaxValue <> 0D, Me.MaxValue, Me.MinValue)) + ViewWindow.ValueMin) * UnitFactor
    ' The line starts at the item's start time if that lies inside the window, else at the left
    ' edge. Example: window StartTime 0, MinTime 20 and TimeFactor 2 give x = 40.
    PathFigure.StartPoint = New Windows.Point(IIf(ViewWindow.StartTime < Me.MinTime, (Me.MinTime - ViewWindow.StartTime) * TimeFactor, 0), YPos)
    ' The line ends at MaxTime if the window extends past it, else at the right edge. Example:
    ' EndTime 100, MaxTime 50, StartTime 0 and TimeFactor 2 give x = 100.
    Dim LineSeg As New Windows.Media.LineSegment(New Windows.Point(IIf(ViewWindow.EndTime > Me.MaxTime, (Me.MaxTime - ViewWindow.StartTime) * TimeFactor, ViewWindow.Duration * TimeFactor), YPos), True)
    ' Freezing makes the WPF segment and figure immutable, so they can be shared across threads
    ' and skip change tracking.
    LineSeg.Freeze()

    PathFigure.Segments.Add(LineSeg)

    PathFigure.Freeze()

    RetVal.Add(PathFigure)

    Return RetVal

  End Function

#End Region

#Region "Properties"

  Public Overrides Property RenderableBaseObject() As Object
    Get
      Return Me._baseItem
    End Get
    Set(ByVal value As Object)
      ' Any object that is not a FormattedMeasurementItem makes CType throw an
      ' InvalidCastException.
      Me._baseItem = CType(value, FormattedMeasurementItem)
    End Set
  End Property

  Public Overrides ReadOnly Property BaseUnit() As RapiDoseFoundation.MeasurementItem.BaseUnits
    Get
      If Me._baseItem.BaseItem IsNot Nothing Then
        Return Me._baseItem.BaseItem.BaseUnit
      Else
        ' Without a source item the unit falls back to Gray.
        Return MeasurementItem.BaseUnits.Gray
      End If
    End Get
  End Property

  Public Overrides ReadOnly Property MinTime() As Double
    Get
      Return Me._startTime
    End Get
  End Property

  Public Overrides ReadOnly Property MaxTime() As Double
    Get
      ' Example: start 10 and duration 5 give a span of 10 to 15.
      Return Me._duration + Me._startTime
    End Get
  End Property

  Public Overrides ReadOnly Property ItemType() As RapiDoseFoundation.Measurement.ItemTypes
    Get
      Return Me._baseItem.ItemType
    End Get
  End Property

  Public Overrides ReadOnly Property MaxValue() As Double
    Get
      If Me._baseItem.BaseItem Is Nothing Then
        Return 0
      Else
        ' The value is split by sign. A value of 3 gives MaxValue 3 and MinValue 0, while -2 gives
        ' MaxValue 0 and MinValue -2.
        Return CDbl(IIf(Me._baseItem.BaseItem.Value > 0, Me._baseItem.BaseItem.Value, 0))
      End If
    End Get
  End Property

  Public Overrides ReadOnly Property MinValue() As Double
    Get
      If Me._baseItem.BaseItem Is Nothing Then
        Return 0
      Else
        Return CDbl(IIf(Me._baseItem.BaseItem.Value > 0, 0, Me._baseItem.BaseItem.Value))
      End If
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Reuses or creates the list and clears it. Inside the inclusive span it holds just the source
  ''' item, which may itself be Nothing.
  ''' </summary>
  Public Overrides Sub GetValueByTime(ByVal Time As Double, ByRef Value As Generic.List(Of MeasurementItem))
    If Value Is Nothing Then
      Value = New List(Of MeasurementItem)
    End If
    Value.Clear()
    If Time < Me.MinTime Or Time > Me.MaxTime Then
      ' Outside the span the caller's reference is replaced by Nothing, not left as an empty list.
      Value = Nothing
      Exit Sub
    End If

    'Add BaseItem
    Value.Add(Me._baseItem.BaseItem)
  End Sub
End Class
