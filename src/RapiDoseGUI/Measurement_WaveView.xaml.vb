' Shows a finished measurement's waves, pulse sections and formatted values as a zoomable,
' pannable graph, and while a measurement is still running draws the live waves read from the
' multimeter engine instead. For a finished measurement, HandleOfflineRendering builds a
' GraphRenderer from the measurement's sections, waves and formatted items. Render then starts an
' asynchronous render, and the PreviewRenderingFinished and RenderingFinished handlers draw the
' resulting path figures onto WaveCanvas and cache them in RenderedData. Mouse input on
' WaveUserFeedbackCanvas changes the renderer's view window: a left drag zooms to a rectangle, a
' right drag pans, a click in the outer quarters jumps between pulses, and the scrollbar moves the
' window. Every change of the window is followed by the same Render, SetLabels,
' RenderAxisAndCoordinateSystem sequence. Label borders toggle or highlight item types through
' _renderFormat and redraw from the cached data without rendering again.
Imports System.Media
Imports RapiDoseFoundation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.ComponentModel

Partial Public Class Measurement_WaveView
    Inherits Measurement_AbstractView
    Implements IDisposable

#Region "Private Members"
    ''' <summary>
    ''' Renderer for the finished measurement; it is WithEvents so the rendering-finished and
    ''' canceled handlers below follow whichever instance is assigned here. It is replaced on each
    ''' offline load and set to Nothing when no measurement is current.
    ''' </summary>
    Private WithEvents _GraphRenderer As GraphRenderer
    ''' <summary>
    ''' Separate renderer used only by RenderOnlineWave for a running measurement. It is created
    ''' once over _onlineWavesRenderable and kept until the current measurement is cleared, so the
    ''' online and offline views never share a view window.
    ''' </summary>
    Private _GraphRendererForCurrentRunningMeasurement As GraphRenderer
    ''' <summary>
    ''' List consisting of one PulseSectionRenderable that we need to render while waiting for a super heavy rendering action.
    ''' </summary>
    ''' <remarks>
    ''' Set to private to avoid accidental deletion by on online rendering algorithm in RenderOnlineWave.
    ''' </remarks>
    Private _onlineWavesRenderable As List(Of IGraphRenderable)
    ''' <summary>
    ''' Last rendered figures per item type, kept so label toggling and highlighting can redraw the
    ''' canvas without another render pass. It is always accessed through RenderedData, which guards
    ''' it with _renderedDataSyncLock.
    ''' </summary>
    Private _renderedData As List(Of GraphRenderer.TypedPathFigureCollection)
#Disable Warning IDE1006 ' Benennungsstile
    Private ReadOnly _renderedDataSyncLock As New Object
#Enable Warning IDE1006 ' Benennungsstile
    ''' <summary>
    ''' Lazily creates an empty list on first read, so callers never see Nothing here even before
    ''' any render has finished. Reads and the replacement done by the render-finished handlers take
    ''' the same lock.
    ''' </summary>
    Private Property RenderedData As List(Of GraphRenderer.TypedPathFigureCollection)
        Get
            SyncLock _renderedDataSyncLock
                If _renderedData Is Nothing Then
                    _renderedData = New List(Of GraphRenderer.TypedPathFigureCollection)
                End If
                Return _renderedData
            End SyncLock
        End Get
        Set(value As List(Of GraphRenderer.TypedPathFigureCollection))
            SyncLock _renderedDataSyncLock
                _renderedData = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Display format per item type, passed to OutputPathFigureCollection for every redraw. The
    ''' constructor seeds PulseSection (hidden, filled) and InternalDoseRateWave (visible, filled,
    ''' no stroke). Other types get a default format added the first time their label is clicked or
    ''' hovered.
    ''' </summary>
    Private ReadOnly _renderFormat As New Dictionary(Of RapiDoseFoundation.Measurement.ItemTypes, GraphRenderer.GraphPathFigureFormat)

    ''' <summary>
    ''' Routed command bindings for the zoom commands; the constructor adds them to the parent
    ''' window so the commands reach this view from anywhere in that window.
    ''' </summary>
    Private WithEvents commandMeasurementWaveZoomIn As New CommandBinding(RapidoseCommands.MeasurementWaveZoomIn)
    Private WithEvents commandMeasurementWaveZoomOut As New CommandBinding(RapidoseCommands.MeasurementWaveZoomOut)
    ''' <summary>
    ''' Scratch size reused by every render call and set from WaveCanvas.ActualWidth/ActualHeight
    ''' just before use.
    ''' </summary>
    Private _size As New Size

    'renderable
    Private _onlineWaves As List(Of Wave)
    ''' <summary>
    ''' Holds the renderable most recently looked up by item type inside RenderOnlineWave's loop.
    ''' </summary>
    Private _renderable As IGraphRenderable
#End Region

#Region "Input Actions"

#Region "ZoomTo"
    ''' <summary>
    ''' Pixel distance a left drag must exceed in both width and height before it counts as a zoom
    ''' rectangle. It is also reused as the diameter of the separator dots in SetHeading.
    ''' </summary>
    Private Const MouseMoveOffset As Double = 10
    Private ZoomRectangleStart As Point

    'Generates double click zoom and rectangle zoom
    Private ZoomRectangleIsDrawing As Boolean
    ''' <summary>
    ''' WithEvents, so when a new rectangle is assigned on each left press, the MouseEnter handler
    ''' is attached to that new instance.
    ''' </summary>
    Private WithEvents ZoomViewRectangle As Rectangle

    Private LastMouseLeftButtonUpEventArgsTimestamp As Integer = 0
    Private LastMouseLeftButtonUpEventOriginalSource As Object = Nothing
    ''' <summary>
    ''' Forwards a left release on the view itself to the canvas handler. It is skipped when the
    ''' release came from the same original source recorded by the canvas handler, and that source
    ''' is recorded only while a zoom rectangle was being drawn.
    ''' </summary>
    Private Sub Measurement_WaveView_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        If Not e.OriginalSource Is LastMouseLeftButtonUpEventOriginalSource Then
            WaveUserFeedbackCanvas_MouseLeftButtonUp(sender, e)
        End If
    End Sub

    Private Sub WaveUserFeedbackCanvas_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles WaveUserFeedbackCanvas.MouseLeftButtonUp
        ' ZoomRectangleIsDrawing becomes True only after the drag exceeded MouseMoveOffset in both
        ' directions.
        If ZoomRectangleIsDrawing Then
            LastMouseLeftButtonUpEventArgsTimestamp = e.Timestamp
            LastMouseLeftButtonUpEventOriginalSource = e.OriginalSource
            ' Largest rectangle, in pixels on both sides, that still counts as a click. The
            ' application setting raises it from 7 to 30, and a missing key keeps 7.
            Dim sensibility As Integer = 7
            Try
                If CBool(My.Settings.ApplicationSettings("Wave_DecreaseSensitivity").Value) Then
                    sensibility = 30
                End If
            Catch ex As KeyNotFoundException

            End Try

            'Zoom on double click -> no side effects while mouse down, mouse up events due to sensitive mouse
            If ZoomViewRectangle.ActualWidth < sensibility And ZoomViewRectangle.ActualHeight < sensibility Then
                ' Small rectangle: treated as a click, so zooming is cancelled and the cursor line
                ' is shown at the release point instead. With sensitivity 30, a 25 by 40 drag
                ' still zooms because only one side is below 30.
                ZoomRectangleIsDrawing = False
                Mouse.OverrideCursor = Cursors.Arrow
                Feedback_WaveUserFeedbackCanvas_MouseMove(Me, e)
            Else
                Mouse.OverrideCursor = Cursors.Arrow
                DoZoom()
            End If
        Else
            Mouse.OverrideCursor = Cursors.Arrow
            ' No zoom drag was in progress, so the release just moves the cursor line and info
            ' window to the mouse.
            Feedback_WaveUserFeedbackCanvas_MouseMove(Me, e)
        End If
    End Sub

    'Handles Zooming and coloured feedback
    Private Sub WaveUserFeedbackCanvas_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles WaveUserFeedbackCanvas.MouseMove
        ' Handles both growing the zoom rectangle and hiding it. The rectangle is created on each
        ' left press, so moves before any press find it Nothing and return.
        If e Is Nothing Then Exit Sub
        If ZoomViewRectangle Is Nothing Then Exit Sub

        If e.LeftButton = MouseButtonState.Pressed Then
            With ZoomViewRectangle
                ' Size is the absolute distance from the press point, so dragging left or up gives
                ' positive sizes too.
                .Width = Math.Abs(e.GetPosition(WaveUserFeedbackCanvas).X - ZoomRectangleStart.X)
                .Height = Math.Abs(e.GetPosition(WaveUserFeedbackCanvas).Y - ZoomRectangleStart.Y)
                If .Width > MouseMoveOffset And .Height > MouseMoveOffset Then ZoomRectangleIsDrawing = True
            End With
        End If

        ' The rectangle is only shown and placed once the drag has passed the MouseMoveOffset
        ' threshold. Smaller drags keep it collapsed so a click does not flash a rectangle.
        If ZoomRectangleIsDrawing And e.LeftButton = MouseButtonState.Pressed Then
            'The zoom rectangle may not exist yet
            If ZoomViewRectangle IsNot Nothing Then
                ZoomViewRectangle.Visibility = Visibility.Visible
            End If
            ' Check for the Rectangle and add if not done already

            If WaveUserFeedbackCanvas.Children.Contains(ZoomViewRectangle) Then

            Else
                WaveUserFeedbackCanvas.Children.Add(ZoomViewRectangle)
            End If


            ' The top-left corner is the smaller of start and current coordinate on each axis.
            ' Pressing at (200,100) and moving to (150,180) gives left 150, top 100, width 50,
            ' height 80.
            If e.GetPosition(WaveUserFeedbackCanvas).X < ZoomRectangleStart.X Then
                Canvas.SetLeft(ZoomViewRectangle, e.GetPosition(WaveUserFeedbackCanvas).X)
            Else
                Canvas.SetLeft(ZoomViewRectangle, ZoomRectangleStart.X)
            End If

            If e.GetPosition(WaveUserFeedbackCanvas).Y < ZoomRectangleStart.Y Then
                Canvas.SetTop(ZoomViewRectangle, e.GetPosition(WaveUserFeedbackCanvas).Y)
            Else
                Canvas.SetTop(ZoomViewRectangle, ZoomRectangleStart.Y)
            End If
        ElseIf ZoomRectangleIsDrawing = False AndAlso ZoomViewRectangle IsNot Nothing Then
            ZoomViewRectangle.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub ViewRectangle_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles ZoomViewRectangle.MouseEnter
        ' The magnifier cursor is built from an embedded resource each time the mouse enters the
        ' rectangle; the release handlers set the arrow back.
        Mouse.OverrideCursor = New Cursor(New IO.MemoryStream(My.Resources.MagnifierCursor()))

    End Sub

    Private Sub ViewRectangle_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles ZoomViewRectangle.MouseLeave
    End Sub

    ''' <summary>
    ''' Converts the drawn rectangle from canvas pixels into a view window of the renderer and
    ''' redraws. The canvas feedback layer is cleared and the drawing flag reset whether or not a
    ''' renderer exists.
    ''' </summary>
    Private Sub DoZoom()
        If (_GraphRenderer IsNot Nothing) Then
            Dim size = New Size(WaveCanvas.ActualWidth, WaveCanvas.ActualHeight)

            Dim rectHeight As Double
            Dim rectWidth As Double
            Dim rectLeft As Double
            Dim rectTop As Double

            ' p1 is the rectangle's top-left corner and p2 its bottom-right corner, translated from
            ' canvas pixels into time and value.
            rectHeight = ZoomViewRectangle.ActualHeight
            rectWidth = ZoomViewRectangle.ActualWidth
            rectLeft = Canvas.GetLeft(ZoomViewRectangle)
            rectTop = Canvas.GetTop(ZoomViewRectangle)

            ' Translate maps pixels on a canvas of the given size into graph coordinates, with X
            ' as time and Y as value. The new window takes its times from the left and right
            ' corners, and passes the bottom corner's value before the top corner's.
            Dim p1 = _GraphRenderer.Translate(New Point(rectLeft, rectTop), size)
            Dim p2 = _GraphRenderer.Translate(New Point(rectLeft + rectWidth, rectTop + rectHeight), size)
            _GraphRenderer.Window = New GraphRenderer.ViewWindow(p1.X, p2.X, p2.Y, p1.Y)
            Mouse.OverrideCursor = Cursors.Arrow
            ' Render starts an asynchronous redraw, while the labels and axes are drawn straight
            ' away from the already-updated window.
            Render()
            SetLabels()
            RenderAxisAndCoordinateSystem()
        End If
        ZoomRectangleIsDrawing = False
        WaveUserFeedbackCanvas.Children.Clear()
    End Sub

    Private Sub ZoomIn()
        HideFeedbackCursor()
        If (_GraphRenderer IsNot Nothing) Then
            ' Zoom steps are left entirely to the renderer; the view only hides the cursor, whose
            ' time would no longer match, and redraws.
            _GraphRenderer.ZoomInFix()
            Render()
            SetLabels()
            RenderAxisAndCoordinateSystem()
        End If


    End Sub

    Private Sub ZoomOut()
        HideFeedbackCursor()
        If (_GraphRenderer IsNot Nothing) Then
            _GraphRenderer.ZoomOutFix()
            Render()
            SetLabels()
            RenderAxisAndCoordinateSystem()
        End If

    End Sub
#End Region

#Region "Navigation"

    Private Sub WaveUserFeedbackCanvas_MouseLeftButtonUp_2(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles WaveUserFeedbackCanvas.MouseLeftButtonUp
        ' Left release with a rectangle smaller than 6 by 6 pixels counts as a click for pulse
        ' navigation. On an 800-pixel-wide canvas, a click left of 200 jumps to the previous pulse
        ' and a click right of 600 to the next one; clicks in between do nothing here.
        If Me.ZoomViewRectangle IsNot Nothing AndAlso (Me.ZoomViewRectangle.ActualWidth < 6 And Me.ZoomViewRectangle.ActualHeight < 6) Then
            ' Double click

            ZoomViewRectangle.Visibility = Visibility.Collapsed
            ZoomRectangleIsDrawing = False

            Dim nextPulse As PulseSectionRenderable = Nothing
            Dim prevPulse As PulseSectionRenderable = Nothing
            Dim currPulse As PulseSectionRenderable = Nothing

            ' The ByRef arguments start as Nothing and stay Nothing when there are fewer than two
            ' pulse sections, in which case GoToPulse returns at once.
            CalculatePulsesForNav(nextPulse, prevPulse, currPulse)

            If e.GetPosition(Me.WaveUserFeedbackCanvas).X < (Me.WaveUserFeedbackCanvas.ActualWidth / 4) Then
                GoToPulse(prevPulse)
            ElseIf e.GetPosition(Me.WaveUserFeedbackCanvas).X > (3 * (Me.WaveUserFeedbackCanvas.ActualWidth / 4)) Then
                GoToPulse(nextPulse)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Centres the current window, keeping its duration, on the middle of the given pulse, clamped
    ''' to the range 0 to MaxTime. For a pulse at 10 lasting 2 with a window of 4 and MaxTime 12,
    ''' the centre is 11 and the window becomes 9 to 13. The end is then clamped to 12 and the start
    ''' shifted back by 1 to 8.
    ''' </summary>
    Private Sub GoToPulse(ByVal Pulse As PulseSectionRenderable)
        If (Pulse Is Nothing) Then Exit Sub
        HideFeedbackCursor()
        If (_GraphRenderer IsNot Nothing) Then

            Dim myMidTime As Double = Pulse.MinTime + Pulse.Duration / 2
            Dim myDuration As Double = _GraphRenderer.Window.Duration

            ' Clamping at the left edge sets the start to 0 here and later lengthens the end by
            ' the same overshoot. With centre 1 and duration 4, the window becomes 0 to 4 instead
            ' of -1 to 3.
            If myMidTime - myDuration / 2 < 0 Then
                'Window would be set to the left not plottable section
                _GraphRenderer.Window.StartTime = 0.0
            Else
                _GraphRenderer.Window.StartTime = myMidTime - myDuration / 2
            End If

            If myMidTime + myDuration / 2 > _GraphRenderer.MaxTime Then
                'Window would be set to the right not plottable section
                _GraphRenderer.Window.EndTime = _GraphRenderer.MaxTime
                'start time has to be set - duration ... shift window completely to the left - to stay on the wave 
                _GraphRenderer.Window.StartTime -= myMidTime + myDuration / 2 - _GraphRenderer.MaxTime
            Else
                _GraphRenderer.Window.EndTime = myMidTime + myDuration / 2
            End If

            'do not display negative wave values
            If myMidTime - myDuration / 2 < 0 Then
                ' Subtracts the negative overshoot, moving the end right so the duration is kept
                ' after the start was clamped to 0.
                _GraphRenderer.Window.EndTime -= myMidTime - myDuration / 2
            End If

            Render()
            SetLabels()
            RenderAxisAndCoordinateSystem()
        End If
    End Sub

    ''' <summary>
    ''' Finds the pulses to jump to, relative to the current window, in a sorted list without
    ''' duplicates. Pulses starting before the window leave the last of them in prevPulse. The first
    ''' pulse starting after the window goes to nextPulse and ends the scan. Among pulses starting
    ''' inside the window, the one nearest the window centre becomes currPulse, and its list
    ''' neighbours replace prev and next.
    ''' </summary>
    Private Sub CalculatePulsesForNav(ByRef nextPulse As PulseSectionRenderable, ByRef prevPulse As PulseSectionRenderable, ByRef currPulse As PulseSectionRenderable)
        'PulseSectionRenderable As ByRefs necessary cause we use them as Arguments: relatives of the next and prev pulse we should jump to (currPulse for debug)


        If (_GraphRenderer Is Nothing) Then
            nextPulse = Nothing
            prevPulse = Nothing
            currPulse = Nothing
            Exit Sub
        End If

        Dim timeDifferenceToView As Double
        Dim timeDifferenceToCurrentPulseRelatedToView As Double
        Dim indexMin As Integer

        ' Pulse sections are taken from the renderer's data, so this uses the same items that are
        ' drawn.
        Dim pulses As List(Of AbstractRenderable) = _GraphRenderer.DataOfItemTypeSortable(RapiDoseFoundation.Measurement.ItemTypes.PulseSection)


        If pulses.Count <= 1 Then
            Exit Sub
        End If

        SortAndDistinctAbstractRenderable(pulses)

        ' Integer.MinValue marks that no pulse starts inside the window.
        indexMin = Integer.MinValue

        timeDifferenceToCurrentPulseRelatedToView = Double.PositiveInfinity

        For n = 0 To pulses.Count - 1

            With _GraphRenderer.Window
                If pulses.Item(n).MinTime < .StartTime Then
                    prevPulse = pulses.Item(n)
                ElseIf pulses.Item(n).MinTime > .EndTime Then
                    nextPulse = pulses.Item(n)
                    Exit For
                Else
                    timeDifferenceToView = Math.Abs(_GraphRenderer.Window.StartTime + _GraphRenderer.Window.Duration / 2 - (pulses.Item(n)).MinTime)

                    ' Strict comparison keeps the earlier pulse on ties. Pulses at 1, 5, 9 and 13
                    ' with a window of 4 to 10 (centre 7) give 5 and 9 both at distance 2, so
                    ' currPulse is 5, prevPulse 1 and nextPulse 9.
                    If timeDifferenceToView < timeDifferenceToCurrentPulseRelatedToView Then
                        timeDifferenceToCurrentPulseRelatedToView = timeDifferenceToView
                        indexMin = n
                    End If
                End If
            End With
        Next n

        If indexMin <> Integer.MinValue Then
            currPulse = pulses.Item(indexMin)
            ' Neighbours exist only inside the list bounds; at either end the value found by the
            ' scan, or Nothing, is kept.
            If pulses.Count - 1 >= indexMin + 1 Then
                nextPulse = pulses.Item(indexMin + 1)
            End If

            If indexMin >= 1 Then
                prevPulse = pulses.Item(indexMin - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorts with the elements' own comparison and then keeps an element only if it is not IsEqual
    ''' to the one kept before it. Duplicates are therefore removed only when they end up adjacent
    ''' after sorting. The list is passed ByRef so the caller's variable receives the new list.
    ''' </summary>
    Private Sub SortAndDistinctAbstractRenderable(ByRef list As List(Of AbstractRenderable))
        Dim myLastElementEqualsCurrentElement As Boolean
        list.Sort()
        Dim listdistinct As New List(Of AbstractRenderable)
        For Each abstractRen In list
            myLastElementEqualsCurrentElement = False
            If listdistinct.Count > 0 Then

                myLastElementEqualsCurrentElement = listdistinct.Last.IsEqual(abstractRen)
            End If
            If Not myLastElementEqualsCurrentElement Then
                listdistinct.Add(abstractRen)
            End If

        Next
        list = listdistinct
    End Sub
#End Region

#Region "Pan"


    ''' <summary>
    ''' Frame the size of the canvas that follows the mouse during a right drag, showing where the
    ''' view will move.
    ''' </summary>
    Private WithEvents PanViewRectangle As Rectangle
    ''' <summary>
    ''' Current offset of the pan frame from its start in whole pixels, not a size; the size is set
    ''' once on the right press and not used afterwards.
    ''' </summary>
    Private PanRectangle As System.Drawing.Rectangle
    Private PanRectangleIsDrawing As Boolean
    Private PanStartPoint As Point

    Private Sub Pan_WaveUserFeedbackCanvas_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles WaveUserFeedbackCanvas.MouseLeave
    End Sub

    Private Sub WaveUserFeedbackCanvas_MouseRightButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles WaveUserFeedbackCanvas.MouseRightButtonUp
        ' Pans by the frame's offset: the offset point is translated into graph coordinates and
        ' handed to the renderer. The renderer reports which edge of the data, if any, the pan ran
        ' into, and a matching sound is played.
        If PanRectangleIsDrawing And _GraphRenderer IsNot Nothing Then
            PanRectangleIsDrawing = False
            ' Here we bounce back to the last rectangle start point
            Dim StartPoint As New Point(PanRectangle.X, PanRectangle.Y)
            Dim location As GraphRenderer.CrashLocation = _GraphRenderer.Pan(_GraphRenderer.Translate(StartPoint, New Size(WaveCanvas.ActualWidth, WaveCanvas.ActualHeight)))

            Select Case location
                Case GraphRenderer.CrashLocation.CrashTop, GraphRenderer.CrashLocation.CrashBottom
                    _soundPlayer.Stream = My.Resources.BongCenter
                    _soundPlayer.Play()
                Case GraphRenderer.CrashLocation.CrashRight
                    _soundPlayer.Stream = My.Resources.BongRight
                    _soundPlayer.Play()
                Case GraphRenderer.CrashLocation.CrashLeft
                    _soundPlayer.Stream = My.Resources.BongLeft
                    _soundPlayer.Play()
                Case Else

            End Select

            Render()
            SetLabels()
            RenderAxisAndCoordinateSystem()
        End If
        ' Cleanup runs on every right release, so a release without an active pan still removes
        ' feedback shapes and restores the arrow cursor.
        WaveUserFeedbackCanvas.Children.Clear()
        PanRectangleIsDrawing = False
        Mouse.OverrideCursor = Cursors.Arrow
        PanRectangleIsDrawing = False

    End Sub

    Private Sub Pan_WaveUserFeedbackCanvas_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles WaveUserFeedbackCanvas.MouseMove
        If PanRectangleIsDrawing And e.RightButton = MouseButtonState.Pressed Then
            ' The offset is the mouse movement since the press. Pressing at x 100 and moving to x
            ' 160 gives X 60, which moves the frame 60 pixels right.
            PanRectangle.X = e.GetPosition(WaveUserFeedbackCanvas).X - PanStartPoint.X
            PanRectangle.Y = e.GetPosition(WaveUserFeedbackCanvas).Y - PanStartPoint.Y
            Canvas.SetLeft(PanViewRectangle, PanRectangle.X)
            Canvas.SetTop(PanViewRectangle, PanRectangle.Y)
        End If
    End Sub

    Private Sub PanViewRectangle_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles PanViewRectangle.MouseEnter
        Mouse.OverrideCursor = Cursors.Hand
    End Sub

    Private Sub PanViewRectangle_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles PanViewRectangle.MouseLeave
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' The scrollbar value is used directly as the window start time, because SetScrollbarValues
    ''' sets its range in the same time units. The duration is kept, so scrolling only moves the
    ''' window.
    ''' </summary>
    Private Sub ScrollBarMain_Scroll(sender As System.Object, e As System.Windows.Controls.Primitives.ScrollEventArgs) Handles ScrollBarMain.Scroll
        HideFeedbackCursor()
        If (_GraphRenderer IsNot Nothing) Then
            Dim duration = _GraphRenderer.Window.Duration
            _GraphRenderer.Window.StartTime = e.NewValue
            _GraphRenderer.Window.EndTime = e.NewValue + duration
            Render()
            SetLabels()
            RenderAxisAndCoordinateSystem()
        End If
    End Sub
#End Region

#Region "UserFeedback"
    ''' <summary>
    ''' Tag strings that identify the cursor line and info window elements.
    ''' </summary>
    Const PathTag = "CursorLine235"
    Const InfoTag = "InfoWindow154"

    Private _lastMousePoint As Point
    Private _lastMouseTime As Integer


    ''' <summary>
    ''' A left press also places the cursor line, through the same code as a mouse move. That code
    ''' returns while a zoom or pan is in progress.
    ''' </summary>
    Private Sub Feedback_WaveUserFeedbackCanvas_MouseClick(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles WaveUserFeedbackCanvas.MouseLeftButtonDown
        Feedback_WaveUserFeedbackCanvas_MouseMove(sender, e)
    End Sub

    Public CursorLine As Path

    ''' <summary>
    ''' Builds the dashed white cursor line as a single zero-length segment.
    ''' Feedback_WaveUserFeedbackCanvas_MouseMove later sets both points so it runs from top to
    ''' bottom of the canvas at the mouse X.
    ''' </summary>
    Private Function CreateLine() As Path
        Dim myPathFigure As New PathFigure
        myPathFigure.StartPoint = New Point(0, 0)
        myPathFigure.Segments.Add(New LineSegment(New Point(0, 0), True))
        Dim myPathGeometry As New PathGeometry
        myPathGeometry.Figures.Add(myPathFigure)

        Dim myPath As New Path
        myPath.StrokeThickness = 3
        myPath.Stroke = Brushes.White
        myPath.StrokeDashArray.Add(5)
        myPath.StrokeDashArray.Add(3)
        myPath.StrokeDashCap = PenLineCap.Round
        myPath.HorizontalAlignment = HorizontalAlignment.Left
        myPath.VerticalAlignment = VerticalAlignment.Center
        myPath.Data = myPathGeometry
        myPath.Tag = PathTag ' used to find it again if we need to remove it
        ' Presses on the line are forwarded to the canvas's zoom and pan start handlers.
        AddHandler myPath.MouseLeftButtonDown, AddressOf Feedback_seriesPath_MouseDown
        AddHandler myPath.MouseRightButtonDown, AddressOf Feedback_seriesPath_RightMouseDown
        Return myPath
    End Function

    Private Sub Feedback_seriesPath_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        WaveUserFeedbackCanvas_MouseLeftButtonDown(sender, e)
    End Sub
    Private Sub Feedback_seriesPath_RightMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        WaveUserFeedbackCanvas_MouseRightButtonDown(sender, e)
    End Sub

    Public InfoWindow As WaveViewInfowWindow


    ''' <summary>
    ''' Called before any change of the view window, because the line and the info window show
    ''' values at a time that the change would make stale.
    ''' </summary>
    Private Sub HideFeedbackCursor()
        If Me.CursorLine IsNot Nothing Then
            Me.CursorLine.Visibility = Visibility.Hidden
        End If
        If Me.InfoWindow IsNot Nothing Then
            Me.InfoWindow.Visibility = Visibility.Hidden
        End If

    End Sub
#End Region

#End Region


    ''' <summary>
    ''' Registers the menu buttons, the measurement connector events, the initial display formats,
    ''' the zoom command bindings and the extra mouse handlers. The mouse handlers are attached here
    ''' in addition to the Handles clauses above.
    ''' </summary>
    Sub New(ByVal parent As Measurement)
        MyBase.New(parent)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyView = Measurement.ViewsEnum.WaveView

        MenuItemsRightTop.Add(Measurement_AbstractView.SubMenuButtonMeasurementSwitcher)
        MenuItemsRightBottom.Add(Measurement_AbstractView.SubMenuButtonScreenCapture)
        AddHandler Measurement_AbstractView.SubMenuButtonScreenCapture.Click, AddressOf MenuButtonScreenshot


        Dim subMenuSwitcherButton_Zoom As New SubMenuSwitcherButton With {
            .Name = "ZoomButton",
            .Label = "Zoom",
            .IsEnabled = True,
            .ToolTip = "Zoom in or out the wave"
        }
        With subMenuSwitcherButton_Zoom
            .IconUp(New Uri("pack://application:,,/Images/ActionIconZoomIn.png"))
            .IconDown(New Uri("pack://application:,,/Images/ActionIconZoomOut.png"))
        End With

        MenuItemsLeftTop.Add(subMenuSwitcherButton_Zoom)
        ' Both directions of the switcher button go to MenuButtonZoom, which tells them apart by
        ' the event's Action.
        AddHandler subMenuSwitcherButton_Zoom.ClickDown, AddressOf MenuButtonZoom
        AddHandler subMenuSwitcherButton_Zoom.ClickUp, AddressOf MenuButtonZoom

        If ParentMeasurement IsNot Nothing Then
            AddHandler ParentMeasurement.MeasurementConnector.CurrentMeasurementChanged, AddressOf OnCurrentMeasurementChanged
            AddHandler ParentMeasurement.MeasurementConnector.MeasurementFinished, AddressOf OnCurrentMeasurementFinished
            AddHandler ParentMeasurement.MeasurementConnector.MeasurementNew, AddressOf OnCurrentMeasurementNew
        End If


        _renderFormat.Add(RapiDoseFoundation.Measurement.ItemTypes.PulseSection, New GraphRenderer.GraphPathFigureFormat(RapiDoseFoundation.Measurement.ItemTypes.PulseSection, MeasurementItem.BaseUnits.second) With {
            .Visible = False,
            .DoFill = True
        }) 'Pulselist
        _renderFormat.Add(RapiDoseFoundation.Measurement.ItemTypes.InternalDoseRateWave, New GraphRenderer.GraphPathFigureFormat(RapiDoseFoundation.Measurement.ItemTypes.InternalDoseRateWave, MeasurementItem.BaseUnits.second) With {
            .Visible = True,
            .DoFill = True,
            .DoStroke = False
        }) 'DoseRate

        ' The command bindings go onto the parent window so that the zoom commands can be executed
        ' from that window.
        ParentMeasurement.ParentWindow.CommandBindings.Add(Me.commandMeasurementWaveZoomIn)
        ParentMeasurement.ParentWindow.CommandBindings.Add(Me.commandMeasurementWaveZoomOut)

        ' Attached to PreviewMouseDown, so a right press starts panning before the bubbling mouse
        ' handlers run. Left presses are ignored by its button check.
        AddHandler WaveUserFeedbackCanvas.PreviewMouseDown, AddressOf WaveUserFeedbackCanvas_MouseRightButtonDown
        AddHandler WaveUserFeedbackCanvas.MouseMove, AddressOf Feedback_WaveUserFeedbackCanvas_MouseMove
        AddHandler WaveUserFeedbackCanvas.MouseDown, AddressOf WaveUserFeedbackCanvas_MouseLeftButtonDown
    End Sub

    ''' <summary>
    ''' Chooses a display for the current measurement when the view loads: offline graph plus
    ''' heading for a completed one, live waves for a running one. With no measurement, it clears
    ''' everything and drops both renderers.
    ''' </summary>
    Private Sub Measurement_WaveView_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        If ParentWPFMeasurement.MeasurementConnector IsNot Nothing AndAlso ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement IsNot Nothing Then
            If ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement.Completed.Value Then
                HandleOfflineRendering(ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement)
                SetHeading()
            Else

                Me.StackPanelLabels.Children.Clear()
                Me.TextBlockScaleMax.Text = ""
                Me.TextBlockEndTime.Text = ""
                Me.TextBlockStartTime.Text = ""
                Me.HeadingLabelPanel.Children.Clear()
                RenderOnlineWave()
            End If
        Else
            ' Clear all
            Me.TextBlockScaleMax.Text = ""
            Me.TextBlockEndTime.Text = ""
            Me.TextBlockStartTime.Text = ""
            Me.HeadingLabelPanel.Children.Clear()
            Me.WaveCanvas.Children.Clear()

            _GraphRenderer = Nothing
            _GraphRendererForCurrentRunningMeasurement = Nothing
            Me.StackPanelLabels.Children.Clear()

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the heading row from the current formatted measurement: kVp, duration, internal
    ''' dose and internal dose rate, separated by dots. When active, the anode/filter combination is
    ''' added too. Each value shows "n.a." when its IsValid is False, and its long label as tooltip.
    ''' </summary>
    Private Sub SetHeading()

        HeadingLabelPanel.Children.Clear()
        Dim tBSeparator As Ellipse
        Dim tBLabel As TextBlock

        tBSeparator = New Ellipse With {
            .Width = MouseMoveOffset,
            .Height = MouseMoveOffset,
            .Fill = New SolidColorBrush(Color.FromArgb(150, 102, 102, 140)),
            .Margin = New Thickness(5, 0, 5, 0)
        }
        tBLabel = New TextBlock With {
            .Foreground = Brushes.White,
            .FontFamily = New FontFamily("Calibri"),
            .FontSize = 22,
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(5, 0, 5, 0),
            .Text = ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.kVp.Result,
            .ToolTip = MeasurementFormatter.LabelLong(RapiDoseFoundation.Measurement.ItemTypes.kVp)
        }
        If Not ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.kVp.IsValid Then
            tBLabel.Text = "n.a."
        End If
        HeadingLabelPanel.Children.Add(tBLabel)
        HeadingLabelPanel.Children.Add(tBSeparator)


        tBLabel = New TextBlock With {
            .Foreground = Brushes.White,
            .FontFamily = New FontFamily("Calibri"),
            .FontSize = 22,
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(5, 0, 5, 0),
            .Text = ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.Duration.Result,
            .ToolTip = MeasurementFormatter.LabelLong(RapiDoseFoundation.Measurement.ItemTypes.TimeTrigger)
        }
        If Not ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.Duration.IsValid Then
            tBLabel.Text = "n.a."
        End If
        HeadingLabelPanel.Children.Add(tBLabel)

        ' A UIElement can have only one parent, so each further separator is a new Ellipse copying
        ' the first one's size, fill and margin.
        HeadingLabelPanel.Children.Add(New Ellipse With {
                                       .Width = tBSeparator.Width,
                                       .Height = tBSeparator.Height,
                                       .Fill = tBSeparator.Fill,
                                       .Margin = tBSeparator.Margin})
        tBLabel = New TextBlock With {
            .Foreground = Brushes.White,
            .FontFamily = New FontFamily("Calibri"),
            .FontSize = 22,
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(5, 0, 5, 0),
            .Text = ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.InternalDose.Result,
            .ToolTip = MeasurementFormatter.LabelLong(RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose)
        }
        If Not ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.InternalDose.IsValid Then
            tBLabel.Text = "n.a."
        End If
        HeadingLabelPanel.Children.Add(tBLabel)
        HeadingLabelPanel.Children.Add(New Ellipse With {
                                       .Width = tBSeparator.Width,
                                       .Height = tBSeparator.Height,
                                       .Fill = tBSeparator.Fill,
                                       .Margin = tBSeparator.Margin})
        tBLabel = New TextBlock With {
            .Foreground = Brushes.White,
            .FontFamily = New FontFamily("Calibri"),
            .FontSize = 22,
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(5, 0, 5, 0),
            .Text = ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.InternalDoseRate.Result,
            .ToolTip = MeasurementFormatter.LabelLong(RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate)
        }
        If Not ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.InternalDoseRate.IsValid Then
            tBLabel.Text = "n.a."
        End If
        HeadingLabelPanel.Children.Add(tBLabel)

        If ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.MammoAnodeFilterCombination.IsActive Then
            HeadingLabelPanel.Children.Add(New Ellipse With {
                                               .Width = tBSeparator.Width,
                                               .Height = tBSeparator.Height,
                                               .Fill = tBSeparator.Fill,
                                               .Margin = tBSeparator.Margin})
            tBLabel = New TextBlock With {
                .Foreground = Brushes.White,
                .FontFamily = New FontFamily("Calibri"),
                .FontSize = 22,
                .VerticalAlignment = VerticalAlignment.Center,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .Margin = New Thickness(5, 0, 5, 0),
                .Text = ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.MammoAnodeFilterCombination.Result,
                .ToolTip = MeasurementFormatter.LabelLong(RapiDoseFoundation.Measurement.ItemTypes.MammoAnodeFilterCombination)
            }
            ' The validity of this entry is read from the base measurement's item rather than from
            ' the formatted item used for the text.
            If Not ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.BaseMeasurement.MammoAnodeFilterCombination.IsValid Then
                tBLabel.Text = "n.a."
            End If
            HeadingLabelPanel.Children.Add(tBLabel)
        End If
    End Sub

    Private Sub OnCurrentMeasurementNew(ByVal measurement As RapiDoseFoundation.Measurement)
    End Sub

    ''' <summary>
    ''' Reacts to a change of the current measurement the same way the Loaded handler does. A
    ''' running measurement gets cleared labels and the live wave, and a completed one is rendered
    ''' offline. In both cases the heading is rebuilt.
    ''' </summary>
    Private Sub OnCurrentMeasurementChanged(ByVal CurrentFormatedMeasurement As FormattedMeasurement)
        If CurrentFormatedMeasurement IsNot Nothing AndAlso CurrentFormatedMeasurement.BaseMeasurement IsNot Nothing Then
            If Not CurrentFormatedMeasurement.BaseMeasurement.Completed.Value Then
                Me.StackPanelLabels.Children.Clear()
                Me.TextBlockScaleMax.Text = ""
                Me.TextBlockEndTime.Text = ""
                Me.TextBlockStartTime.Text = ""
                RenderOnlineWave()
            Else
                HandleOfflineRendering(CurrentFormatedMeasurement.BaseMeasurement)
            End If
            SetHeading()
        Else
            Me.StackPanelLabels.Children.Clear()
            Me.TextBlockScaleMax.Text = ""
            Me.TextBlockEndTime.Text = ""
            Me.TextBlockStartTime.Text = ""
            Me.HeadingLabelPanel.Children.Clear()
            _GraphRenderer = Nothing
            _GraphRendererForCurrentRunningMeasurement = Nothing
            Me.WaveCanvas.Children.Clear()
        End If


    End Sub

    Private Sub OnCurrentMeasurementFinished(ByVal CurrentMeasurement As RapiDoseFoundation.Measurement)
    End Sub

    ''' <summary>
    ''' Creates a new offline renderer over one renderable per pulse section, time-trigger section
    ''' and wave, plus two formatted items. The kVp and internal dose rate items span the
    ''' time-trigger window, from its start for its length, and are hidden from the info window.
    ''' Assigning _GraphRenderer moves the render event handlers to the new instance.
    ''' </summary>
    Private Sub HandleOfflineRendering(ByVal CurrentMeasurement As RapiDoseFoundation.Measurement)

        Dim myList As New List(Of IGraphRenderable)

        For Each _pulse In CurrentMeasurement.PulseSections
            myList.Add(New RapiDoseFoundation.PulseSectionRenderable(_pulse))
        Next _pulse

        'Here we create the renderables...
        For Each _section In CurrentMeasurement.TimeTriggerSections
            myList.Add(New RapiDoseFoundation.TimeTriggerSectionRenderable(_section))
        Next _section
        For Each _wave In CurrentMeasurement.Waves
            myList.Add(New RapiDoseFoundation.WaveRenderable(_wave))
        Next _wave

        myList.Add(New RapiDoseFoundation.FormattedMeasurementItemRenderable(ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.kVp,
                                                                             CurrentMeasurement.TimeTriggerEndTime.Value - CurrentMeasurement.TimeTriggerStartTime.Value,
                                                                             CurrentMeasurement.TimeTriggerStartTime.Value) With {.ShowValueInInfoWindow = False})
        myList.Add(New RapiDoseFoundation.FormattedMeasurementItemRenderable(ParentWPFMeasurement.MeasurementConnector.CurrentFormattedMeasurement.InternalDoseRate,
                                                                             CurrentMeasurement.TimeTriggerEndTime.Value - CurrentMeasurement.TimeTriggerStartTime.Value,
                                                                             CurrentMeasurement.TimeTriggerStartTime.Value) With {.ShowValueInInfoWindow = False})

        _GraphRenderer = New GraphRenderer(myList, Nothing, Nothing)

        Render()
        SetLabels()
        RenderAxisAndCoordinateSystem()

    End Sub

    ''' <summary>
    ''' Maps the scrollbar onto window start times. For MaxTime 10 and a window of 2, the range runs
    ''' from MinTime to 8, a small step is about 0.667 and a page step is 2. The viewport equals the
    ''' window duration.
    ''' </summary>
    Private Sub SetScrollbarValues()
        If (Not Double.IsNaN(_GraphRenderer.MaxTime)) And (Not Double.IsNaN(_GraphRenderer.Window.Duration)) Then
            Me.ScrollBarMain.Minimum = _GraphRenderer.MinTime
            Me.ScrollBarMain.Maximum = _GraphRenderer.MaxTime - _GraphRenderer.Window.Duration
            Me.ScrollBarMain.Value = _GraphRenderer.Window.StartTime
            Me.ScrollBarMain.SmallChange = _GraphRenderer.Window.Duration / 3
            Me.ScrollBarMain.LargeChange = _GraphRenderer.Window.Duration
            Me.ScrollBarMain.ViewportSize = (_GraphRenderer.Window.Duration / _GraphRenderer.MaxTime) * _GraphRenderer.MaxTime

        End If

        ' Equal minimum and maximum, for example when the window already covers the whole time
        ' range, leave nothing to scroll, so the bar is hidden.
        If Me.ScrollBarMain.Minimum = Me.ScrollBarMain.Maximum Then
            Me.ScrollBarMain.Visibility = Visibility.Hidden
        Else
            Me.ScrollBarMain.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub MenuButtonZoom(ByVal sender As Object, ByVal e As SubMenuSwitcherButton.SwitcherButtonRoutedEventArgs)
        If e.Action = SubMenuSwitcherButton.SwitcherButtonRoutedEventArgs.ActionEnum.up Then
            ZoomIn()
        Else
            ZoomOut()
        End If
    End Sub

    ''' <summary>
    ''' Switches the axis canvas to a white background for the capture. It lets the dispatcher
    ''' process pending work and waits 500 ms before the base class takes the screenshot, then
    ''' restores the background.
    ''' </summary>
    Protected Overrides Sub MenuButtonScreenshot(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If Me.IsVisible = False Then
            Exit Sub
        End If
        ' Fix background
        Dim myColor = Me.AxisCanvas.Background
        Me.AxisCanvas.Background = Brushes.White

        DoEvents()
        System.Threading.Thread.Sleep(500)
        MyBase.MenuButtonScreenshot(sender, e)
        ' Return back to normal
        Me.AxisCanvas.Background = myColor


    End Sub


    ''' <summary>
    ''' Blocks until the dispatcher reaches Background priority, so queued layout and render work of
    ''' higher priority is processed first.
    ''' </summary>
    Public Shared Sub DoEvents()
        If Application.Current IsNot Nothing Then
            Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New System.Threading.ThreadStart(AddressOf DoNothing))
        End If
    End Sub

    Private Shared Sub DoNothing()
        System.Threading.Thread.Sleep(0)
    End Sub
    ''' <summary>
    ''' Fills the scale and time labels and one clickable label per rendered item type, but only for
    ''' a completed current measurement with a renderer. Otherwise all labels are cleared.
    ''' </summary>
    Private Sub SetLabels()
        Dim measurementInfoPresent As Integer

        If _GraphRenderer Is Nothing OrElse ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement Is Nothing Then
            measurementInfoPresent = 0
        Else
            measurementInfoPresent = 1
        End If

        If CBool(measurementInfoPresent) AndAlso ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement.Completed.Value Then
            Me.TextBlockScaleMax.Text = _GraphRenderer.ScaleMaxLabel(ParentWPFMeasurement.MeasurementConnector.MeasurementFormat)
            Me.TextBlockEndTime.Text = _GraphRenderer.MaxTimeLabel(Nothing).Result
            Me.TextBlockStartTime.Text = _GraphRenderer.MinTimeLabel(Nothing).Result
            Me.TextBlockScaleMin.Text = _GraphRenderer.ScaleMinLabel(ParentWPFMeasurement.MeasurementConnector.MeasurementFormat)
            Me.StackPanelLabels.Children.Clear()

            For Each myitem In _GraphRenderer.RenderItems()
                ' PulseSection gets a label only when there are at least two pulse sections or its
                ' format is visible; every other item type always gets one. The indexer used here
                ' relies on the constructor having added PulseSection to _renderFormat.
                If Not myitem.Key = RapiDoseFoundation.Measurement.ItemTypes.PulseSection OrElse _GraphRenderer.DataOfItemType(myitem.Key).Count >= 2 OrElse _renderFormat(myitem.Key).Visible Then


                    Dim tBldr As Border
                    Dim tblb As TextBlock

                    tBldr = New Border() With {
                        .CornerRadius = New CornerRadius(5),
                        .MinWidth = 85,
                        .Margin = New Thickness(5, 0, 0, 5),
                        .VerticalAlignment = VerticalAlignment.Stretch,
                        .ToolTip = MeasurementFormatter.LabelLong(myitem.Key),
                        .Tag = myitem.Key
                    }
                    tBldr.Background = New SolidColorBrush(GraphRenderer.GetStrokeColor(myitem.Key, myitem.Value))

                    tblb = New TextBlock() With {
                        .Foreground = New SolidColorBrush(Color.FromRgb(250, 250, 250)),
                        .FontWeight = FontWeights.Normal,
                        .FontFamily = New FontFamily("Calibri"),
                        .FontSize = 16,
                        .HorizontalAlignment = HorizontalAlignment.Center,
                        .Margin = New Thickness(3, 0, 3, 0),
                        .Text = MeasurementFormatter.LabelVeryShort(myitem.Key),
                        .VerticalAlignment = VerticalAlignment.Stretch
                    }
                    tBldr.Child = tblb
                    AddHandler tBldr.MouseLeftButtonUp, AddressOf LabelClicker
                    AddHandler tBldr.MouseEnter, AddressOf LabelMouseEnter
                    AddHandler tBldr.MouseLeave, AddressOf LabelMouseLeave
                    ' Hidden item types keep their label but at half opacity, which LabelClicker
                    ' toggles.
                    If _renderFormat.GetByKey(myitem.Key) IsNot Nothing AndAlso Not _renderFormat.GetByKey(myitem.Key).Visible Then tBldr.Opacity = 0.5
                    Me.StackPanelLabels.Children.Add(tBldr)
                End If
            Next myitem
        Else
            Me.StackPanelLabels.Children.Clear()
            Me.TextBlockScaleMax.Text = ""
            Me.TextBlockEndTime.Text = ""
            Me.TextBlockStartTime.Text = ""
            Me.TextBlockScaleMin.Text = ""
        End If


    End Sub

    ''' <summary>
    ''' Toggles the clicked item type's visibility and redraws all cached figures with the updated
    ''' formats, without rendering again. An item type missing from _renderFormat gets a default
    ''' format first, which starts out visible and is then switched off.
    ''' </summary>
    Private Sub LabelClicker(sender As Object, e As EventArgs)
        Dim bdr As Border = TryCast(sender, Border)
        If sender.tag.GetType() Is GetType(RapiDoseFoundation.Measurement.ItemTypes) And Not bdr Is Nothing Then
            Dim myFormat As GraphRenderer.GraphPathFigureFormat = _renderFormat.GetByKey(sender.tag)
            If myFormat Is Nothing Then
                myFormat = New GraphRenderer.GraphPathFigureFormat(sender.tag, MeasurementItem.BaseUnits.second)
            End If
            If myFormat.Visible Then
                myFormat.Visible = False
            Else
                myFormat.Visible = True
            End If
            _renderFormat.AddOrSet(sender.tag, myFormat)
            Me.WaveCanvas.Children.Clear()
            For Each renderedItem In RenderedData
                GraphRenderer.OutputPathFigureCollection(renderedItem.PathFigureCollection, renderedItem.ItemType, WaveCanvas, _renderFormat.GetByKey(renderedItem.ItemType), renderedItem.BaseUnit)
            Next

            If myFormat.Visible Then
                bdr.Opacity = 1
            Else
                bdr.Opacity = 0.5
            End If
        End If
    End Sub
    Private Sub LabelMouseEnter(sender As Object, e As EventArgs)
        If sender.tag.GetType() Is GetType(RapiDoseFoundation.Measurement.ItemTypes) Then
            RenderHighlight(sender, 3)
        End If
    End Sub

    ''' <summary>
    ''' Sets the hovered item type's stroke thickness (3 on enter, 1.5 on leave) and redraws from
    ''' the cached figures. When nothing has been rendered yet, the format is stored and used by the
    ''' next redraw.
    ''' </summary>
    Private Sub RenderHighlight(ByVal sender As Object, ByVal strokeThickness As Double)
        Dim myFormat As GraphRenderer.GraphPathFigureFormat = _renderFormat.GetByKey(sender.tag)
        If myFormat Is Nothing Then
            myFormat = New GraphRenderer.GraphPathFigureFormat(sender.tag, MeasurementItem.BaseUnits.second)
        End If
        myFormat.StrokeThickness = strokeThickness
        _renderFormat.AddOrSet(sender.tag, myFormat)
        If RenderedData IsNot Nothing Then
            If RenderedData.Count > 0 Then
                Me.WaveCanvas.Children.Clear()

                For Each renderedItem In RenderedData
                    GraphRenderer.OutputPathFigureCollection(renderedItem.PathFigureCollection, renderedItem.ItemType, WaveCanvas, _renderFormat.GetByKey(renderedItem.ItemType), renderedItem.BaseUnit)
                Next
            End If
        End If
    End Sub

    Private Sub LabelMouseLeave(sender As Object, e As EventArgs)
        If sender.tag.GetType() Is GetType(RapiDoseFoundation.Measurement.ItemTypes) Then
            Me.RenderHighlight(sender, 1.5)
        End If
    End Sub

    ''' <summary>
    ''' Starts an asynchronous render of the offline renderer at the current canvas size, showing
    ''' "Rendering" and a wait cursor until a finished or canceled event arrives. It draws nothing
    ''' for a running measurement or while the view is not visible, though the canvas is still
    ''' cleared.
    ''' </summary>
    Private Sub Render()
        Me.WaveCanvas.Children.Clear()

        If Not (ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement Is Nothing) AndAlso Not ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement.Completed.Value Then
            Exit Sub
        End If
        If Not Me.IsVisible Then Exit Sub

        If _GraphRenderer IsNot Nothing Then
            Mouse.OverrideCursor = Cursors.Wait
            RenderedData.Clear()

            WaveCanvas.SetCenteredText("Rendering", New SolidColorBrush(Color.FromArgb(160, 245, 245, 245)), 40)

            _size.Width = WaveCanvas.ActualWidth
            _size.Height = WaveCanvas.ActualHeight
            Dim opts As Global.RapiDoseFoundation.GraphRenderer.RenderOptions = New GraphRenderer.RenderOptions()
            _GraphRenderer.RenderDataAsync(_size, opts, Me.Dispatcher)
        End If
    End Sub

    ''' <summary>
    ''' First, coarser result of an asynchronous render: drawn with a "Preview" caption and cached.
    ''' The scrollbar is updated already, while the wait cursor stays until the final result.
    ''' </summary>
    Private Sub _GraphRenderer_PreviewRenderingFinished(sender As Object, e As RapiDoseFoundation.RenderedData) Handles _GraphRenderer.PreviewRenderingFinished
        Me.WaveCanvas.Children.Clear()

        RenderedData = e.Data.ToList

        For Each renderedItem In RenderedData
            GraphRenderer.OutputPathFigureCollection(renderedItem.PathFigureCollection, renderedItem.ItemType, WaveCanvas, _renderFormat.GetByKey(renderedItem.ItemType), renderedItem.BaseUnit)
        Next

        WaveCanvas.SetCenteredText("Preview", Brushes.WhiteSmoke, 40)


        SetScrollbarValues()

    End Sub

    Private Sub _GraphRenderer_RenderingCanceled(sender As Object, e As EventArgs) Handles _GraphRenderer.RenderingCanceled
        Me.WaveCanvas.Children.Clear()
        WaveCanvas.SetCenteredText("Rendering", Brushes.WhiteSmoke, 40)
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Final result replaces the preview and the cache. The wait cursor set by Render is reset here
    ''' or in the canceled handler.
    ''' </summary>
    Private Sub _GraphRenderer_RenderingFinished(sender As Object, e As RapiDoseFoundation.RenderedData) Handles _GraphRenderer.RenderingFinished
        Me.WaveCanvas.Children.Clear()

        RenderedData = e.Data.ToList
        For Each renderedItem In RenderedData
            GraphRenderer.OutputPathFigureCollection(renderedItem.PathFigureCollection, renderedItem.ItemType, WaveCanvas, _renderFormat.GetByKey(renderedItem.ItemType), renderedItem.BaseUnit)
        Next
        SetScrollbarValues()

        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Draws the live waves of a running measurement, synchronously, with its own renderer. It runs
    ''' only when the current measurement is not completed, is the last one in the session, the view
    ''' is visible and the engine is a multimeter engine.
    ''' </summary>
    Private Sub RenderOnlineWave()
        Me.WaveCanvas.Children.Clear()
        Me.AxisCanvas.Children.Clear()

        If Not (ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement Is Nothing) AndAlso ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement.Completed.Value Then
            Exit Sub
        End If

        If ParentWPFMeasurement.MeasurementConnector.MyMeasurementSession.Items.Last.Index.Value <> ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement.Index.Value Then
            Exit Sub
        End If

        If Not Me.IsVisible Then Exit Sub

        If TypeOf ParentWPFMeasurement.MeasurementConnector.Engine Is IMultiMeterEngine Then
            _size.Width = WaveCanvas.ActualWidth
            _size.Height = WaveCanvas.ActualHeight

            'Do the measurements
            _onlineWaves = RapiDoseFoundation.MeasurementConverter.ConvertWaves(CType(ParentWPFMeasurement.MeasurementConnector.Engine, IMultiMeterEngine).MultiMeter.Measure.GetOnlineWaves(_size.Width, 7))

            'create the renderables - note that we have to convert the TimeTriggerWave to a normal wave because the baseValue is -infinity by default. Renderables however can only handle normal waves

            If _onlineWavesRenderable Is Nothing Then
                _onlineWavesRenderable = New List(Of IGraphRenderable)
            End If

            If _GraphRendererForCurrentRunningMeasurement Is Nothing Then
                _GraphRendererForCurrentRunningMeasurement = New GraphRenderer(_onlineWavesRenderable, Nothing, Nothing)
            End If

            For Each w In _onlineWaves
                ' Renderables are kept per item type: an existing one gets the new wave as its
                ' base object, and only item types not yet seen add a new renderable.
                _renderable = GetRenderableByItemType(_onlineWavesRenderable, w.SourceItemType)
                'we do not have a renderable, so we have to add it
                If (_renderable IsNot Nothing) Then
                    _onlineWavesRenderable(_onlineWavesRenderable.IndexOf(_renderable)).RenderableBaseObject = w

                Else
                    _onlineWavesRenderable.Add(New RapiDoseFoundation.WaveRenderable(w))
                End If
            Next

            _GraphRendererForCurrentRunningMeasurement.OnlineTransform()
            ' The window always starts at zero for live data, and no format is passed, so the
            ' renderer's default appearance is used.
            For Each k In _GraphRendererForCurrentRunningMeasurement.RenderData(_size, New GraphRenderer.RenderOptions() With {.StartViewWindowFromZero = True})
                GraphRenderer.OutputPathFigureCollection(k.PathFigureCollection, k.ItemType, WaveCanvas, Nothing, k.BaseUnit)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Linear search returning the first renderable with the given item type, or Nothing when there
    ''' is none.
    ''' </summary>
    Private Shared Function GetRenderableByItemType(ByVal Renderables As List(Of IGraphRenderable), ByVal ItemType As RapiDoseFoundation.Measurement.ItemTypes) As IGraphRenderable
        For Each k In Renderables
            If k.ItemType = ItemType Then
                Return k
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws the grid and the time axes for the offline renderer onto AxisCanvas, under the same
    ''' conditions as Render. The grid is a grey line of 2 with a 1-on, 1-off dash at half opacity.
    ''' The X axis is drawn once per base unit the renderer returns.
    ''' </summary>
    Private Sub RenderAxisAndCoordinateSystem()
        Me.AxisCanvas.Children.Clear()
        If Not Me.IsVisible Then Exit Sub
        If Not (ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement Is Nothing) AndAlso Not ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement.Completed.Value Then
            Exit Sub
        End If
        If _GraphRenderer IsNot Nothing Then
            _size.Width = WaveCanvas.ActualWidth
            _size.Height = WaveCanvas.ActualHeight

            Dim axisFormat As New GraphRenderer.GraphPathFigureFormat(RapiDoseFoundation.Measurement.ItemTypes.coordinatesystem, MeasurementItem.BaseUnits.second) With {
              .StrokeThickness = 2
            }
            axisFormat.Stroke(MeasurementItem.BaseUnits.second) = New SolidColorBrush(Colors.DarkGray)
            axisFormat.Stroke(MeasurementItem.BaseUnits.second).Opacity = 0.5
            axisFormat.StrokeDashArray = New DoubleCollection(2)
            axisFormat.StrokeDashArray.Add(1)
            axisFormat.StrokeDashArray.Add(1)

            GraphRenderer.OutputPathFigureCollection(_GraphRenderer.RenderCoordinateSystem(_size, Nothing), RapiDoseFoundation.Measurement.ItemTypes.coordinatesystem, Me.AxisCanvas, axisFormat, MeasurementItem.BaseUnits.second)
            For Each k In _GraphRenderer.RenderXAxis(_size, Nothing)
                GraphRenderer.OutputPathFigureCollection(k.Value, RapiDoseFoundation.Measurement.ItemTypes.coordinatesystem, Me.AxisCanvas, Nothing, k.Key)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Rendered figures are computed for a fixed pixel size, so any resize re-renders the graph and
    ''' axes and hides the now-misplaced cursor.
    ''' </summary>
    Private Sub WaveCanvas_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles WaveCanvas.SizeChanged
        Me.HideFeedbackCursor()
        Me.Render()
        Me.RenderAxisAndCoordinateSystem()
    End Sub

    Private Sub WaveUserFeedbackCanvas_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles WaveUserFeedbackCanvas.MouseLeave
    End Sub

#Region "Disposable Members"
    Dim _soundPlayer As New SoundPlayer
#End Region

#Region "Disposable Pattern"
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeated Dispose calls do nothing; the sound player is the only
        ' resource released.
        If Not Me.disposedValue Then
            If disposing Then

                If _soundPlayer IsNot Nothing Then
                    _soundPlayer.Dispose()
                End If

            End If


        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private disposedValue As Boolean ' To detect redundant calls IDisposable

    ''' <summary>
    ''' Shared by both zoom commands. It enables them only when a current measurement exists;
    ''' otherwise CanExecute keeps its default of False.
    ''' </summary>
    Private Sub commandMeasurementWaveZoomIn_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs) Handles commandMeasurementWaveZoomIn.CanExecute, commandMeasurementWaveZoomOut.CanExecute
        If Not ParentMeasurement.MeasurementConnector Is Nothing AndAlso Not ParentMeasurement.MeasurementConnector.CurrentMeasurement Is Nothing Then
            e.CanExecute = True
        End If
    End Sub

    Private Sub commandMeasurementWaveZoomIn_Executed(sender As Object, e As ExecutedRoutedEventArgs) Handles commandMeasurementWaveZoomIn.Executed
        ZoomIn()
    End Sub

    Private Sub commandMeasurementWaveZoomOut_Executed(sender As Object, e As ExecutedRoutedEventArgs) Handles commandMeasurementWaveZoomOut.Executed
        ZoomOut()
    End Sub

#Region "Mouse down and cursor"

    ''' <summary>
    ''' A left press starts a zoom rectangle at the mouse; it is drawn once the drag exceeds
    ''' MouseMoveOffset (see WaveUserFeedbackCanvas_MouseMove).
    ''' </summary>
    Private Sub WaveUserFeedbackCanvas_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Only real left presses start a zoom. The handler is reached from MouseDown, from the
        ' Handles-free registration in the constructor, and from presses on the cursor line.
        If e Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed Then Exit Sub
        ZoomRectangleStart = e.GetPosition(WaveUserFeedbackCanvas)
        ZoomRectangleIsDrawing = False
        ' A new rectangle for every press: one taken off the canvas keeps its old ActualWidth,
        ' which the pulse navigation on release reads.
        If ZoomViewRectangle IsNot Nothing Then WaveUserFeedbackCanvas.Children.Remove(ZoomViewRectangle)
        ZoomViewRectangle = New Rectangle With {
            .Stroke = Brushes.White,
            .StrokeThickness = 1,
            .StrokeDashArray = New DoubleCollection From {4, 2},
            .Fill = New SolidColorBrush(Color.FromArgb(60, 255, 255, 255))}
        ZoomViewRectangle.Width = 0
        ZoomViewRectangle.Height = 0
        ZoomViewRectangle.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' A right press starts panning: a frame of the canvas size follows the mouse until the
    ''' button is released (WaveUserFeedbackCanvas_MouseRightButtonUp).
    ''' </summary>
    Private Sub WaveUserFeedbackCanvas_MouseRightButtonDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Panning needs a renderer; without one a right press does nothing.
        If e Is Nothing OrElse e.RightButton <> MouseButtonState.Pressed OrElse _GraphRenderer Is Nothing Then Exit Sub
        HideFeedbackCursor()
        PanStartPoint = e.GetPosition(WaveUserFeedbackCanvas)
        ' The frame starts covering the canvas exactly at offset 0,0, so a release without
        ' movement pans by zero.
        PanRectangle = New System.Drawing.Rectangle(0, 0, CInt(WaveUserFeedbackCanvas.ActualWidth), CInt(WaveUserFeedbackCanvas.ActualHeight))
        If PanViewRectangle Is Nothing Then
            PanViewRectangle = New Rectangle With {.Stroke = Brushes.White, .StrokeThickness = 1, .Fill = New SolidColorBrush(Color.FromArgb(30, 255, 255, 255))}
        End If
        PanViewRectangle.Width = WaveUserFeedbackCanvas.ActualWidth
        PanViewRectangle.Height = WaveUserFeedbackCanvas.ActualHeight
        Canvas.SetLeft(PanViewRectangle, 0)
        Canvas.SetTop(PanViewRectangle, 0)
        If Not WaveUserFeedbackCanvas.Children.Contains(PanViewRectangle) Then WaveUserFeedbackCanvas.Children.Add(PanViewRectangle)
        PanRectangleIsDrawing = True
        Mouse.OverrideCursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Draws the cursor line at the mouse and shows the values at that time in the info window.
    ''' </summary>
    Private Sub Feedback_WaveUserFeedbackCanvas_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The cursor is suppressed during zoom or pan drags and for running or missing
        ' measurements, because only the offline renderer can translate positions into times.
        If e Is Nothing OrElse _GraphRenderer Is Nothing OrElse ZoomRectangleIsDrawing OrElse PanRectangleIsDrawing Then Exit Sub
        If ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement Is Nothing OrElse Not ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement.Completed.Value Then Exit Sub
        Dim position As Point = e.GetPosition(WaveUserFeedbackCanvas)
        If CursorLine Is Nothing Then CursorLine = CreateLine()
        If InfoWindow Is Nothing Then InfoWindow = New WaveViewInfowWindow()
        If Not WaveUserFeedbackCanvas.Children.Contains(CursorLine) Then WaveUserFeedbackCanvas.Children.Add(CursorLine)
        If Not WaveUserFeedbackCanvas.Children.Contains(InfoWindow) Then WaveUserFeedbackCanvas.Children.Add(InfoWindow)

        Dim figure As PathFigure = CType(CursorLine.Data, PathGeometry).Figures(0)
        figure.StartPoint = New Point(position.X, 0)
        CType(figure.Segments(0), LineSegment).Point = New Point(position.X, WaveUserFeedbackCanvas.ActualHeight)

        ' The mouse position is translated with WaveCanvas's size, the same size the graph was
        ' rendered for. The info window's labels are then looked up at that time.
        Dim time As Double = _GraphRenderer.Translate(position, New Size(WaveCanvas.ActualWidth, WaveCanvas.ActualHeight)).X
        InfoWindow.Time = time
        InfoWindow.Labels = _GraphRenderer.CursorLabels(time, ParentWPFMeasurement.MeasurementConnector.MeasurementFormat)
        ' The window stays on the side of the line that has more room.
        If position.X > WaveUserFeedbackCanvas.ActualWidth / 2 Then
            ' On an 800-pixel canvas with the mouse at 600 and a 150-pixel info window, the
            ' window's left edge is 440. Max keeps it from going past the left border.
            Canvas.SetLeft(InfoWindow, Math.Max(0, position.X - InfoWindow.ActualWidth - 10))
        Else
            Canvas.SetLeft(InfoWindow, position.X + 10)
        End If
        Canvas.SetTop(InfoWindow, 10)
        CursorLine.Visibility = Visibility.Visible
        InfoWindow.Visibility = Visibility.Visible
    End Sub

#End Region

End Class
