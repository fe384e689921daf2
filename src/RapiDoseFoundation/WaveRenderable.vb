''' <summary>
''' Wraps a uniformly sampled Wave so a graph renderer can read its time and value bounds, draw it
''' and query it at a given time. Render walks the samples that fall in the view window, converts
''' each to pixel space and hands them to DrawSinglePoint, which builds the current PathFigure. The
''' curve splits into a new figure each time it leaves the window. Render passes the current figure,
''' a rendered-point counter and the last drawn point by reference through every helper. A figure
''' whose StartPoint is NaN counts as not started. GetNewPathFigure thins, freezes and stores the
''' finished figure before it hands out a fresh one. GetValueByTime returns the sample that covers a
''' given time.
''' </summary>
Public Class WaveRenderable
    Inherits AbstractRenderable
    ''' <summary>
    ''' Every bound property, Render and GetValueByTime read this field directly, and
    ''' RenderableBaseObject can replace it.
    ''' </summary>
    Private _wave As Wave
    Public Sub New(ByVal wave As Wave)
        _wave = wave
    End Sub
    ''' <summary>
    ''' These overrides pass the wave's own values through unchanged, so the bounds cover the whole
    ''' wave and not only the part that is visible.
    ''' </summary>
    Public Overrides ReadOnly Property BaseUnit() As MeasurementItem.BaseUnits
        Get
            Return _wave.SourceBaseUnit
        End Get
    End Property
    Public Overrides ReadOnly Property MaxTime() As Double
        Get
            Return _wave.StopTime
        End Get
    End Property
    Public Overrides ReadOnly Property MaxValue() As System.Double
        Get
            Return _wave.MaxValue
        End Get
    End Property
    Public Overrides ReadOnly Property MinTime() As System.Double
        Get
            Return _wave.StartTime
        End Get
    End Property
    Public Overrides ReadOnly Property MinValue() As System.Double
        Get
            Return _wave.MinValue
        End Get
    End Property
    Public Overrides ReadOnly Property ItemType() As Measurement.ItemTypes
        Get
            Return _wave.SourceItemType
        End Get
    End Property

    Public Overrides Property RenderableBaseObject() As Object
        Get
            Return _wave
        End Get
        Set(ByVal value As Object)
            ' CType throws InvalidCastException when the assigned object is not a Wave.
            _wave = CType(value, Wave)
        End Set
    End Property

#Region "Rendering"

    ''' <summary>
    ''' Inclusive first and last indices of a run of polyline points that LowDoseOptimizing removes,
    ''' walking from Last down to First.
    ''' </summary>
    Private Class Range
        Public Property Last() As Integer
        Public Property First() As Integer
    End Class

    ''' <summary>
    ''' Column of the 3x3 grid around the view window that holds a pixel-space point; undef marks a
    ''' NaN or infinite point.
    ''' </summary>
    Public Enum HorizontalLocation
        undef
        left
        center
        right
    End Enum

    ''' <summary>
    ''' Row of that grid; top means Y &lt; 0, because pixel Y grows downward, so larger values sit
    ''' nearer the top.
    ''' </summary>
    Public Enum VerticalLocation
        undef
        top
        middle
        bottom
    End Enum


    ''' <summary>
    ''' Returns frozen figures in pixel space, one per continuous stretch of the curve inside the
    ''' window; an empty collection means nothing is visible or the inputs are unusable.
    ''' </summary>
    Public Overrides Function Render(ByVal ViewWindow As GraphRenderer.ViewWindow, ByVal UnitFactor As Double, ByVal UnitShiftValue As Double, ByVal TimeFactor As Double, ByVal Options As GraphRenderer.RenderOptions) As System.Windows.Media.PathFigureCollection
        Dim PathCollection As New System.Windows.Media.PathFigureCollection()
        ' Bails out before any sample is touched when there is no window, a zero interval would
        ' divide by zero below, or the wave's time or value span misses the window entirely.
        If (ViewWindow Is Nothing Or Options Is Nothing) Then Return PathCollection
        If _wave.SampleInterval = 0.0 Then Return PathCollection
        If _wave.StartTime > ViewWindow.EndTime Then Return PathCollection
        If _wave.StopTime < ViewWindow.StartTime Then Return PathCollection
        If _wave.MinValue > ViewWindow.ValueMax Then Return PathCollection
        If _wave.MaxValue < ViewWindow.ValueMin Then Return PathCollection
        Dim ThisPointPixelspace As System.Windows.Point
        Dim LastDrawnPointPixelspace As System.Windows.Point
        Dim LastPointPixelspace As System.Windows.Point
        Dim PointsRenderedCounter As Integer
        ' Starts with a figure whose StartPoint is NaN, so the first valid point drawn becomes its
        ' start.
        Dim CurrentPathFigure As System.Windows.Media.PathFigure = GetNewPathFigure(Nothing, PathCollection, PointsRenderedCounter)
        Dim WaveCursor As Long
        Dim WaveEnd As Long
        ' NaN marks "no previous point"; IsInViewWindow and DrawSinglePoint both treat such a
        ' point as absent on the first pass.
        LastPointPixelspace.X = Double.NaN
        LastPointPixelspace.Y = Double.NaN
        LastDrawnPointPixelspace.X = Double.NaN
        LastDrawnPointPixelspace.Y = Double.NaN
        If (_wave.StartTime < ViewWindow.StartTime) Then
            ' Starts one sample before the window so the line can enter from the left edge.
            ' Example: view start 10, wave start 0, interval 2 gives Floor(5) - 1 = 4, a sample at
            ' time 8; clamping keeps the index at 0 or above.
            WaveCursor = System.Math.Floor((ViewWindow.StartTime - _wave.StartTime) / _wave.SampleInterval) - 1.0
            If (WaveCursor < 0) Then WaveCursor = 0
        End If
        If (_wave.StopTime <= ViewWindow.EndTime) Then
            WaveEnd = _wave.Samples.Count - 1
        Else
            ' Stops one sample past the window end so the line can leave through the right edge.
            ' Example: view end 15, wave start 0, interval 2 gives Ceiling(7.5) = 8, a sample at
            ' time 16.
            WaveEnd = System.Math.Ceiling((ViewWindow.EndTime - _wave.StartTime) / _wave.SampleInterval)
        End If

        While WaveCursor <= WaveEnd
            ThisPointPixelspace = New System.Windows.Point(GetXPixelSpace(WaveCursor, ViewWindow, _wave, TimeFactor), GetYPixelSpace(_wave.Samples(WaveCursor), ViewWindow, UnitFactor))
            ' A point inside the window first pulls in the previous off-screen point, so the line
            ' enters from outside. It is then drawn unless it lands on the same rounded pixel as
            ' the last drawn point.
            If IsInViewWindow(ThisPointPixelspace, ViewWindow, TimeFactor, UnitFactor) Then
                If Not IsInViewWindow(LastPointPixelspace, ViewWindow, TimeFactor, UnitFactor) Then DrawSinglePoint(LastPointPixelspace, CurrentPathFigure, PointsRenderedCounter, LastDrawnPointPixelspace)
                ' Precision 2 rounds to hundredths of a pixel; at 10.004 and 10.001, for example,
                ' both round to 10.00, so the second point is skipped.
                If ArePointsOnSameProjection(ThisPointPixelspace, LastDrawnPointPixelspace, 2) Then
                    'Muss nicht dargestellt werden
                Else
                    DrawSinglePoint(ThisPointPixelspace, CurrentPathFigure, PointsRenderedCounter, LastDrawnPointPixelspace)
                End If
            Else
                ' The figure is open, so the curve is leaving the window. The first outside point
                ' is drawn so the line reaches the edge, and the figure is then closed.
                If IsValidPoint(CurrentPathFigure.StartPoint) Then
                    DrawSinglePoint(ThisPointPixelspace, CurrentPathFigure, PointsRenderedCounter, LastDrawnPointPixelspace)
                    CurrentPathFigure = GetNewPathFigure(CurrentPathFigure, PathCollection, PointsRenderedCounter)
                Else
                    ' No figure is open and both points may be outside. The pair is drawn as its
                    ' own figure when the segment between them may cross the window.
                    If DrawViewWindowOverlappingLines(LastPointPixelspace, ThisPointPixelspace, ViewWindow, TimeFactor, UnitFactor, CurrentPathFigure, PointsRenderedCounter, LastDrawnPointPixelspace) Then CurrentPathFigure = GetNewPathFigure(CurrentPathFigure, PathCollection, PointsRenderedCounter)
                End If
            End If
            LastPointPixelspace = ThisPointPixelspace
            WaveCursor += 1
        End While
        ' Flushes the last figure if it ever received a point; the returned fresh figure is
        ' discarded.
        If IsValidPoint(CurrentPathFigure.StartPoint) Then GetNewPathFigure(CurrentPathFigure, PathCollection, PointsRenderedCounter)
        ' Freezing makes the whole collection read-only, which GetNewPathFigure already did for
        ' each figure and segment.
        PathCollection.Freeze()

        Return PathCollection
    End Function

    ''' <summary>Draws a line when Line enters or leaves the current ViewWindow</summary>
    Private Function DrawViewWindowOverlappingLines(ByVal P1 As System.Windows.Point, ByVal P2 As System.Windows.Point, ByVal ViewWindow As GraphRenderer.ViewWindow, ByVal TimeFactor As Double, ByVal UnitFactor As Double, ByRef CurrentPathFigure As System.Windows.Media.PathFigure, ByRef PointsRenderedCounter As Integer, ByRef LastDrawnPointPixelspace As System.Windows.Point) As Boolean
        Dim UL_X1 As HorizontalLocation
        Dim UL_Y1 As VerticalLocation
        Dim UL_X2 As HorizontalLocation
        Dim UL_Y2 As VerticalLocation
        ' Or, not OrElse, so both locations are always computed; either point lying inside ends
        ' this path, since the main loop handles that case.
        If GetPointLocation(P1, ViewWindow, TimeFactor, UnitFactor, UL_X1, UL_Y1) Or GetPointLocation(P2, ViewWindow, TimeFactor, UnitFactor, UL_X2, UL_Y2) Then Return False
        ' undef comes from a NaN or infinite point, such as the missing predecessor on the first
        ' sample.
        If UL_X1 = HorizontalLocation.undef OrElse UL_Y1 = VerticalLocation.undef OrElse UL_X2 = HorizontalLocation.undef OrElse UL_Y2 = VerticalLocation.undef Then Return False
        If (UL_X1 = HorizontalLocation.center And UL_Y1 = VerticalLocation.middle) OrElse (UL_X2 = HorizontalLocation.center And UL_Y2 = VerticalLocation.middle) Then Return False
        ' Both points beyond the same side means the segment cannot pass through the window, so
        ' nothing is drawn.
        If (UL_X1 = HorizontalLocation.left And UL_X2 = HorizontalLocation.left) OrElse (UL_X1 = HorizontalLocation.right And UL_X2 = HorizontalLocation.right) Then Return False
        If (UL_Y1 = VerticalLocation.top And UL_Y2 = VerticalLocation.top) OrElse (UL_Y1 = VerticalLocation.bottom And UL_Y2 = VerticalLocation.bottom) Then Return False
        ' Returns whether P1 started or extended the figure, which tells Render to close it.
        Dim Ret As Boolean = DrawSinglePoint(P1, CurrentPathFigure, PointsRenderedCounter, LastDrawnPointPixelspace)
        DrawSinglePoint(P2, CurrentPathFigure, PointsRenderedCounter, LastDrawnPointPixelspace)
        Return Ret
    End Function

    ''' <summary>
    ''' Sets the grid cell of P against a window of Duration*TimeFactor by Height*UnitFactor pixels,
    ''' borders counted as inside, and returns True only for the centre cell. Invalid points get
    ''' undef and False.
    ''' </summary>
    Private Function GetPointLocation(ByVal P As System.Windows.Point, ByVal ViewWindow As GraphRenderer.ViewWindow, ByVal TimeFactor As Double, ByVal UnitFactor As Double, ByRef HorizontalLocation As HorizontalLocation, ByRef VerticalLocation As VerticalLocation) As Boolean
        If Not IsValidPoint(P) Then
            HorizontalLocation = HorizontalLocation.undef
            VerticalLocation = VerticalLocation.undef
            Return False
        End If
        If P.X < 0 Then
            HorizontalLocation = HorizontalLocation.left
        ElseIf P.X > (ViewWindow.Duration * TimeFactor) Then
            HorizontalLocation = HorizontalLocation.right
        Else
            HorizontalLocation = HorizontalLocation.center
        End If
        If P.Y < 0 Then
            VerticalLocation = VerticalLocation.top
        ElseIf P.Y > (ViewWindow.Height * UnitFactor) Then
            VerticalLocation = VerticalLocation.bottom
        Else
            VerticalLocation = VerticalLocation.middle
        End If
        If VerticalLocation = VerticalLocation.middle And HorizontalLocation = HorizontalLocation.center Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Rejects NaN and infinity in either coordinate; NaN is also this class's marker for "no
    ''' point".
    ''' </summary>
    Private Function IsValidPoint(ByVal P As System.Windows.Point) As Boolean
        If Double.IsNaN(P.X) Then Return False
        If Double.IsNaN(P.Y) Then Return False
        If Double.IsInfinity(P.X) Then Return False
        If Double.IsInfinity(P.Y) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Finishes LastPathFigure when it holds segments: thins it, freezes its segments and the
    ''' figure, then adds it. A figure with no segments is dropped. The return is always a new
    ''' figure with a NaN StartPoint.
    ''' </summary>
    Private Function GetNewPathFigure(ByVal LastPathFigure As System.Windows.Media.PathFigure, ByRef PathCollection As System.Windows.Media.PathFigureCollection, ByRef PointsRenderedCounter As Integer) As System.Windows.Media.PathFigure
        Dim CurrentPathFigure As System.Windows.Media.PathFigure
        If LastPathFigure IsNot Nothing AndAlso LastPathFigure.Segments.Count <> 0 Then
            LineOptimizing(LastPathFigure, PointsRenderedCounter)
            LowDoseOptimizing(LastPathFigure, PointsRenderedCounter)
            For Each Path As System.Windows.Media.PathSegment In LastPathFigure.Segments
                Path.Freeze()
            Next
            LastPathFigure.Freeze()
            If PathCollection IsNot Nothing Then PathCollection.Add(LastPathFigure)
        End If
        CurrentPathFigure = New System.Windows.Media.PathFigure With {.StartPoint = New System.Windows.Point(System.Double.NaN, System.Double.NaN)}
        Return CurrentPathFigure
    End Function

    ''' <summary>
    ''' Removes interior points that lie on one straight line, keeping the figure's shape. Only a
    ''' figure with exactly one PolyLineSegment is touched, and PointsRenderedCounter drops by the
    ''' number removed.
    ''' </summary>
    Private Sub LineOptimizing(ByRef LastPathFigure As System.Windows.Media.PathFigure, ByRef PointsRenderedCounter As Integer)
        If LastPathFigure Is Nothing Then Exit Sub
        If LastPathFigure.Segments.Count <> 1 Then Exit Sub
        Dim PolyLine As System.Windows.Media.PolyLineSegment
        PolyLine = TryCast(LastPathFigure.Segments(0), System.Windows.Media.PolyLineSegment)
        If PolyLine Is Nothing Then Exit Sub
        Dim IndiciesOfDeletableDatapoints As New List(Of Integer)
        Dim PreviousIndex As Integer = System.Int32.MinValue
        Dim AnchorPoint As System.Windows.Point = Me.GetUndefPoint
        Dim PreviousPoint As System.Windows.Point = Me.GetUndefPoint
        For X As System.Int32 = 0 To PolyLine.Points.Count - 1
            Dim CurrentPoint As System.Windows.Point = PolyLine.Points(X)
            ' The test needs three distinct valid points: the anchor, the previous point and the
            ' current point. Example: (0,0), (1,1), (2,2) gives a determinant of 0, so index 1 is
            ' marked. Then (0,0), (2,2), (3,5) gives 4, so (3,5) becomes the anchor.
            If IsValidPoint(AnchorPoint) AndAlso IsValidPoint(PreviousPoint) AndAlso PreviousPoint <> AnchorPoint AndAlso PreviousPoint <> CurrentPoint AndAlso CurrentPoint <> AnchorPoint Then
                If IsOnSingleLine(AnchorPoint, PreviousPoint, CurrentPoint) Then
                    ' PreviousIndex is the index of the previous point, the one between anchor and
                    ' current.
                    IndiciesOfDeletableDatapoints.Add(PreviousIndex)
                Else
                    ' After a bend the anchor jumps to the current point, so the next point only
                    ' becomes PreviousPoint and is not tested.
                    AnchorPoint = CurrentPoint
                End If
            ElseIf Not IsValidPoint(AnchorPoint) Then
                AnchorPoint = CurrentPoint
            End If
            PreviousPoint = CurrentPoint
            PreviousIndex = X
        Next
        If IndiciesOfDeletableDatapoints.Count > 0 Then
            IndiciesOfDeletableDatapoints.Sort()
            ' Removing from the highest index down keeps the remaining stored indices valid.
            For i As System.Int32 = IndiciesOfDeletableDatapoints.Count - 1 To 0 Step -1
                PolyLine.Points.RemoveAt(IndiciesOfDeletableDatapoints.Item(i))
            Next
            PointsRenderedCounter -= IndiciesOfDeletableDatapoints.Count
        End If
    End Sub

    ''' <summary>
    ''' For long polylines, collapses each run of points within half a pixel of the run's first X
    ''' into at most three points, keeping the run's Y extremes. Only a single PolyLineSegment with
    ''' 2500 or more points is processed.
    ''' </summary>
    Private Sub LowDoseOptimizing(ByRef LastPathFigure As System.Windows.Media.PathFigure, ByRef PointsRenderedCounter As Integer)
        Dim counter As Integer
        Dim middle As Integer
        Dim DatapointWasAltered As Boolean
        Dim DataPointWasDeleted As Boolean
        Dim DatapointsDeletedCounter As Integer
        Dim i As Long
        Dim RangesToDelete As List(Of Range)
        If LastPathFigure Is Nothing Then Exit Sub
        If LastPathFigure.Segments.Count <> 1 Then Exit Sub
        Dim PolyLine As System.Windows.Media.PolyLineSegment
        PolyLine = TryCast(LastPathFigure.Segments(0), System.Windows.Media.PolyLineSegment)
        If PolyLine Is Nothing Then Exit Sub
        If PolyLine.Points.Count < 2500 Then Exit Sub

        Dim XValue As Double = Double.NaN
        Dim FirstDatapointsOfSameValue As Integer
        Dim LowestValue As Double = Double.PositiveInfinity
        Dim HighestValue As Double = Double.NegativeInfinity
        Dim Lowest As Double
        RangesToDelete = New List(Of Range)
        XValue = PolyLine.Points(0).X
        FirstDatapointsOfSameValue = 0
        LowestValue = PolyLine.Points(0).Y
        HighestValue = PolyLine.Points(0).Y
        counter = 1
        For i = 1 To PolyLine.Points.Count - 1
            ' A point joins the current run while its X is less than 0.5 pixel past the run's
            ' first X; the run's lowest and highest Y are tracked.
            If PolyLine.Points(i).X < (XValue + 0.5) Then
                If PolyLine.Points(i).Y < LowestValue Then
                    LowestValue = PolyLine.Points(i).Y
                End If
                If PolyLine.Points(i).Y > HighestValue Then
                    HighestValue = PolyLine.Points(i).Y
                End If
                counter += 1
            Else
                ' Runs are closed only when a point with a new X arrives, so the trailing run is
                ' never processed; runs of one or two points are kept whole.
                If counter > 2 Then
                    ' When the run starts and ends on the same Y, the extremes are placed
                    ' depending on which of them differ from that Y.
                    If PolyLine.Points(FirstDatapointsOfSameValue).Y = PolyLine.Points(i - 1).Y Then
                        Lowest = PolyLine.Points(FirstDatapointsOfSameValue).Y
                        ' Integer assignment rounds half to even. Example: first 10, last 13 gives
                        ' 1.5, which rounds to 2, so middle is 12.
                        middle = (i - 1 - FirstDatapointsOfSameValue) / 2 + FirstDatapointsOfSameValue
                        ' Extremes on both sides of the shared Y are moved onto the two end
                        ' points, and every interior point is deleted.
                        If HighestValue > Lowest And LowestValue < Lowest Then
                            PolyLine.Points(FirstDatapointsOfSameValue) = New System.Windows.Point(PolyLine.Points(FirstDatapointsOfSameValue).X, HighestValue)

                            PolyLine.Points(i - 1) = New System.Windows.Point(PolyLine.Points(i - 1).X, LowestValue)
                        ElseIf HighestValue > Lowest And counter > 3 Then
                            PolyLine.Points(middle) = New System.Windows.Point(PolyLine.Points(middle).X, HighestValue)
                            DataPointWasDeleted = True
                        ElseIf LowestValue < Lowest And counter > 3 Then
                            PolyLine.Points(middle) = New System.Windows.Point(PolyLine.Points(middle).X, LowestValue)
                            DataPointWasDeleted = True
                        Else
                            ' All Y values are equal, or a three-point run strays to one side
                            ' only, so the run is kept unchanged.
                            DatapointWasAltered = True
                        End If
                    Else
                        ' Unequal ends keep their direction. A falling run gets the highest Y
                        ' first and the lowest last, a rising run the reverse, and the interior is
                        ' deleted.
                        If PolyLine.Points(FirstDatapointsOfSameValue).Y > PolyLine.Points(i - 1).Y Then
                            PolyLine.Points(FirstDatapointsOfSameValue) = New System.Windows.Point(PolyLine.Points(FirstDatapointsOfSameValue).X, HighestValue)
                            PolyLine.Points(i - 1) = New System.Windows.Point(PolyLine.Points(i - 1).X, LowestValue)
                        Else
                            PolyLine.Points(FirstDatapointsOfSameValue) = New System.Windows.Point(PolyLine.Points(FirstDatapointsOfSameValue).X, LowestValue)
                            PolyLine.Points(i - 1) = New System.Windows.Point(PolyLine.Points(i - 1).X, HighestValue)
                        End If
                    End If
                    If Not DatapointWasAltered Then
                        If Not DataPointWasDeleted Then
                            ' Every point strictly between the run's ends is deleted.
                            RangesToDelete.Add(New Range With {.First = FirstDatapointsOfSameValue + 1, .Last = (i - 2)})
                        Else
                            DataPointWasDeleted = False
                            If FirstDatapointsOfSameValue + 1 <> middle Then
                                ' Deletes both sides of the middle point. A range whose Last is
                                ' below First runs zero times in the removal loop.
                                RangesToDelete.Add(New Range With {.First = FirstDatapointsOfSameValue + 1, .Last = middle - 1})
                            End If
                            RangesToDelete.Add(New Range With {.First = middle + 1, .Last = i - 2})
                        End If
                    Else
                        DatapointWasAltered = False
                    End If
                End If
                ' The point that broke the run starts the next run.
                XValue = PolyLine.Points(i).X
                FirstDatapointsOfSameValue = i
                LowestValue = PolyLine.Points(i).Y
                HighestValue = PolyLine.Points(i).Y
                counter = 1
            End If
        Next
        If RangesToDelete.Count > 0 Then
            ' Ranges were added in ascending order, so walking them and their indices backward
            ' keeps earlier indices valid.
            For A = RangesToDelete.Count - 1 To 0 Step -1
                For B = RangesToDelete.Item(A).Last To RangesToDelete.Item(A).First Step -1
                    PolyLine.Points.RemoveAt(B)
                    DatapointsDeletedCounter += 1
                Next
            Next
        End If
        PointsRenderedCounter -= DatapointsDeletedCounter
    End Sub

    ''' <summary>
    ''' Treats three points as collinear when they share one Y, or when twice their triangle's
    ''' signed area is within 0.002 square pixels.
    ''' </summary>
    Private Function IsOnSingleLine(ByVal p1 As System.Windows.Point, ByVal p2 As System.Windows.Point, ByVal p3 As System.Windows.Point) As Boolean
        If p1.Y = p2.Y And p1.Y = p3.Y Then Return True
        Dim Determinant As Double
        Const errortolerance As Double = 0.002
        Determinant = p1.X * p2.Y + p1.Y * p3.X + p2.X * p3.Y - p2.Y * p3.X - p1.X * p3.Y - p1.Y * p2.X
        If Math.Abs(Determinant) <= errortolerance Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Builds the NaN "no point" marker used as the starting anchor and previous point.
    ''' </summary>
    Private Function GetUndefPoint() As System.Windows.Point
        Dim p As New System.Windows.Point
        With p
            .X = System.Double.NaN
            .Y = System.Double.NaN
        End With
        Return p
    End Function

    ''' <summary>
    ''' Adds a valid point to the figure and returns True; an invalid point changes nothing and
    ''' returns False. The figure must either be fresh, with a NaN start and no segments, or hold a
    ''' PolyLineSegment at index 0.
    ''' </summary>
    Public Function DrawSinglePoint(ByVal PointPixelSpace As System.Windows.Point, ByVal CurrentPathFigure As System.Windows.Media.PathFigure, ByRef Counter As Integer, ByRef LastDrawnPoint As System.Windows.Point) As Boolean
        If IsValidPoint(PointPixelSpace) Then
            ' The first point becomes the StartPoint and is not stored in the polyline, so later
            ' thinning never removes it.
            If CurrentPathFigure.Segments.Count = 0 And Not IsValidPoint(CurrentPathFigure.StartPoint) Then
                CurrentPathFigure.StartPoint = PointPixelSpace
                CurrentPathFigure.Segments.Add(New System.Windows.Media.PolyLineSegment)
            Else
                CType(CurrentPathFigure.Segments(0), System.Windows.Media.PolyLineSegment).Points.Add(PointPixelSpace)
            End If
            LastDrawnPoint = PointPixelSpace
            Counter += 1
            Return True
        End If
        Return False
    End Function

    Public Function ArePointsOnSameProjection(ByVal P1 As System.Windows.Point, ByVal P2 As System.Windows.Point, ByVal Precision As Short) As Boolean
        If Precision < 0 Then Throw New System.ArgumentException("Precision has to be greater or equal 0")
        If Not IsValidPoint(P1) OrElse Not IsValidPoint(P2) Then Return False
        ' Math.Round rounds half to even here; an invalid point never matches, so the first drawn
        ' point is never skipped.
        If Math.Round(P1.X, Precision) = Math.Round(P2.X, Precision) And Math.Round(P1.Y, Precision) = Math.Round(P2.Y, Precision) Then Return True
        Return False
    End Function

    Private Function GetYPixelSpace(ByVal SIValue As Double, ByVal ViewWindow As GraphRenderer.ViewWindow, ByVal UnitFactor As Double) As Double
        ' Larger values get smaller Y. Example: ValueMin 20, ValueMax 100, UnitFactor 2 maps 100
        ' to 0 and 20 to (100 - (20 + 0)) * 2 = 160.
        Return (ViewWindow.ValueMax - (Math.Abs(ViewWindow.ValueMin) + (SIValue - ViewWindow.ValueMin))) * UnitFactor
    End Function

    Private Function GetXPixelSpace(ByVal WaveCursor As Long, ByVal ViewWindow As GraphRenderer.ViewWindow, ByVal Wave As Wave, ByVal TimeFactor As Double) As Double
        ' Example: cursor 4, interval 2, wave start 0, view start 10, TimeFactor 3 gives (8 - 10)
        ' * 3 = -6, left of the window.
        Return (WaveCursor * Wave.SampleInterval + Wave.StartTime - ViewWindow.StartTime) * TimeFactor
    End Function

    Private Function IsInViewWindow(ByVal P As System.Windows.Point, ByVal ViewWindow As GraphRenderer.ViewWindow, ByVal TimeFactor As Double, ByVal UnitFactor As Double) As Boolean
        ' Borders count as inside; an infinite coordinate fails the range tests.
        If Double.IsNaN(P.X) Or Double.IsNaN(P.Y) Then Return False
        If P.X < 0 Or P.X > (ViewWindow.Duration * TimeFactor) Then Return False
        If P.Y < 0 Or P.Y > (ViewWindow.Height * UnitFactor) Then Return False
        Return True
    End Function
#End Region

#Region "GetValueByTime"
    ''' <summary>
    ''' Replaces Value's contents with at most one item holding the sample at Time. The list stays
    ''' empty when Time is outside the wave's span.
    ''' </summary>
    Public Overrides Sub GetValueByTime(ByVal Time As Double, ByRef Value As System.Collections.Generic.List(Of MeasurementItem))
        Dim WaveCursor As Double
        If Value Is Nothing Then Value = New List(Of MeasurementItem)
        Value.Clear()
        If _wave.StartTime > Time Then Exit Sub
        If _wave.StopTime < Time Then Exit Sub
        Value.Add(New MeasurementItem With {.BaseUnit = _wave.SourceBaseUnit, .ItemType = _wave.SourceItemType, .IsActive = True, .IsValid = True, .IsTimeBased = False})
        ' Dose-rate waves are flagged time-based; every other type keeps False.
        If Me.ItemType = Measurement.ItemTypes.InternalDoseRateWave Or Me.ItemType = Measurement.ItemTypes.ExternalDoseRateWave Then
            Value(0).IsTimeBased = True
        End If

        If _wave.SampleInterval = 0.0 Then
            ' The caller's list reference is replaced by Nothing here, after the item was added.
            Value = Nothing
            Exit Sub
        End If

        ' The sample covering Time is found by flooring. Example: start 0, interval 0.5, time 1.3
        ' gives 2.6, so sample 2.
        WaveCursor = (Time - _wave.StartTime) / _wave.SampleInterval
        Value(0).Value = _wave.Samples(CInt(System.Math.Floor(WaveCursor)))
        ' Zero is reported with one significant digit and any other value with four.
        If Value(0).Value = 0 Then
            Value(0).SignificantDigitCount = 1
        Else
            Value(0).SignificantDigitCount = 4
        End If
    End Sub

#End Region

End Class
