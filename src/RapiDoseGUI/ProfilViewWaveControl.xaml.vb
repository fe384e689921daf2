' Shows a wave graph for the connector's current measurement. While a measurement is still
' running, the live waves from a multimeter engine are redrawn synchronously on each connector
' notification. Once the measurement is completed, a new GraphRenderer is built over its stored
' waves and rendered asynchronously: a placeholder first, then a preview, then the final paths.
' Visibility and canvas-size changes re-render only a completed measurement. UpdateControl fills
' the scale label and legend from that offline renderer, and clicks on the border are passed out
' as GraphClicked.
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel


Imports RapiDoseFoundation

Imports System
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

Imports System.Threading.Thread


Public Class ProfilViewWaveControl
#Region "Declarations"
    ''' <summary>
    ''' Declared WithEvents, so each new renderer assigned in HandleOfflineRendering detaches the
    ''' handlers from the previous renderer and attaches them to the new one.
    ''' </summary>
    Private WithEvents _renderer As GraphRenderer
    ''' <summary>
    ''' Setting the EngineConnector property rebinds the CurrentMeasurementChanged,
    ''' MeasurementFinished and MeasurementNew handlers to the new connector.
    ''' </summary>
    Private WithEvents _connector As EngineConnector
#End Region

#Region "Events"
    Public Event GraphClicked(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
#End Region

#Region "Internal/Friend Fields"
    Private _dummyImage As New BitmapImage(New Uri("/Images/WaveDummyScalled.png", UriKind.Relative))
    Private _updated As Boolean = False
    Private _oldWidth As Double
    Private _oldHeight As Double
#End Region

#Region "Public Properties"
    Public Property EngineConnector() As EngineConnector
        Get
            Return _connector
        End Get
        Set(ByVal value As EngineConnector)
            _connector = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Rebuilds the scale label and legend from the offline renderer, or does nothing before one
    ''' exists. It reads _connector.MeasurementFormat, so a connector must be set by then.
    ''' </summary>
    Private Sub UpdateControl()
        If _renderer Is Nothing Then Return

        Label.Text = ""
        Legend.Children.Clear()

        Dim legendEntry As StackPanel

        If Not _renderer Is Nothing Then
            Label.Text = _renderer.ScaleMaxLabel(_connector.MeasurementFormat)

            Legend.Children.Clear()

            ' Each render item is a key/value pair: the key is the item type used for the labels
            ' and tag, and both parts choose the stroke colour, so the text and swatch match that
            ' item's line in the graph.
            For Each renderitem In _renderer.RenderItems
                '
                ' Add legend labels
                '
                legendEntry = New StackPanel With {.Orientation = Orientation.Horizontal, .ToolTip = MeasurementFormatter.LabelLong(renderitem.Key), .Tag = renderitem.Key, .VerticalAlignment = Windows.VerticalAlignment.Stretch, .HorizontalAlignment = Windows.HorizontalAlignment.Right}

                ' An alpha of 140 out of 255 makes the background about 55% opaque, so the graph
                ' stays faintly visible behind the label.
                legendEntry.Children.Add(New TextBlock With {.Foreground = New SolidColorBrush(GraphRenderer.GetStrokeColor(renderitem.Key, renderitem.Value)), .Background = New SolidColorBrush(Color.FromArgb(140, 234, 234, 234)), .FontWeight = FontWeights.Bold, .FontFamily = New System.Windows.Media.FontFamily("Calibri"), .FontSize = 16, .HorizontalAlignment = Windows.HorizontalAlignment.Center, .Margin = New Thickness With {.Left = 3, .Top = 0, .Right = 3, .Bottom = 0}, .Text = MeasurementFormatter.LabelVeryShort(renderitem.Key), .VerticalAlignment = VerticalAlignment.Stretch})
                legendEntry.Children.Add(New Rectangle With {.Fill = New SolidColorBrush(GraphRenderer.GetStrokeColor(renderitem.Key, renderitem.Value)), .Width = 10, .Height = 10})
                Legend.Children.Add(legendEntry)
            Next
        Else
            Label.Text = ""
        End If
    End Sub

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

#Region "Event Handler"
    ''' <summary>
    ''' Render wave if visible
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ProfilViewWaveControl_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

        '
        ' Dont render if treat (CurrentMeasurement) is ongoing or if measurement is new and empty!
        '
        Dim isMeasurment = If(Me.IsVisible AndAlso Not _connector Is Nothing AndAlso Not _connector.CurrentMeasurement Is Nothing, 1, 0)

        'Check if a measurement exists and if it was completed
        If (isMeasurment <> 0 AndAlso _connector.CurrentMeasurement.Completed.Value) Then
            ' Render only starts the asynchronous drawing, whose result arrives through the
            ' renderer's finished events. UpdateControl does not wait for it and reads the
            ' renderer's items straight away.
            Render()
            UpdateControl()
        End If

    End Sub

    Private Sub ProfilViewWaveControl_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

    End Sub

    ''' <summary>
    ''' There are three cases: no measurement clears the label, legend and canvas; a running
    ''' measurement draws the live waves and clears the legend; a completed one gets a new offline
    ''' renderer and a rebuilt legend.
    ''' </summary>
    Private Sub _connector_CurrentMeasurementChanged(ByVal formattedMeasurement As FormattedMeasurement) Handles _connector.CurrentMeasurementChanged

        If Not formattedMeasurement Is Nothing AndAlso Not formattedMeasurement.BaseMeasurement Is Nothing Then
            If Not formattedMeasurement.BaseMeasurement.Completed.Value Then
                RenderOnlineWave()
                Label.Text = ""
                Legend.Children.Clear()
            Else
                HandleOfflineRendering(formattedMeasurement.BaseMeasurement)
                UpdateControl()
            End If
        Else
            Label.Text = ""
            Legend.Children.Clear()
            CanvasPreviewWave.Children.Clear()
        End If
    End Sub


#Region "OnlineWave"
    ''' <summary>
    ''' Holds the canvas's actual size from the last render, and both the live path and the offline
    ''' path overwrite it.
    ''' </summary>
    Private _size As Size
    Private _waves As List(Of Wave)
    ''' <summary>
    ''' Renders all new incoming datas.
    ''' </summary>
    Private Sub RenderOnlineWave()
        ' A hidden control skips the live redraw, and the next notification while visible draws
        ' the current state.
        If Not IsVisible Then Return
        CanvasPreviewWave.Children.Clear()

        ' Only multimeter engines supply live waves, so with any other engine the canvas just
        ' stays cleared.
        If TypeOf _connector.Engine Is IMultiMeterEngine Then
            _size.Width = CanvasPreviewWave.ActualWidth
            _size.Height = CanvasPreviewWave.ActualHeight

            ' The waves are requested at the canvas width in pixels, so their sampling follows the
            ' current width.
            _waves = MeasurementConverter.ConvertWaves(DirectCast(_connector.Engine, IMultiMeterEngine).MultiMeter.Measure.GetOnlineWaves(_size.Width, 7))
            ' The renderable list and the live renderer are created on the first call and reused
            ' afterwards, and the renderables in the list are updated in place.
            If _onlineWavesRenderable Is Nothing Then _onlineWavesRenderable = New List(Of IGraphRenderable)
            If _GraphRendererForCurrentRunningMeasurement Is Nothing Then
                _GraphRendererForCurrentRunningMeasurement = New GraphRenderer(_onlineWavesRenderable, RapiDoseFoundation.MeasurementItem.BaseUnits.Gray, Nothing)
            End If

            ' There is at most one renderable per item type. A wave whose type already has a
            ' renderable replaces that renderable's base object, and any other wave is appended.
            ' For example, two types on the first call add two entries, and the next call swaps
            ' both waves while the list stays at two.
            For Each onlineWave As Wave In _waves
                _renderable = GetRenderableByItemType(_onlineWavesRenderable, onlineWave.SourceItemType)
                If Not _renderable Is Nothing Then
                    '' renderable found, update wave
                    _onlineWavesRenderable(_onlineWavesRenderable.IndexOf(_renderable)).RenderableBaseObject = onlineWave
                Else
                    '' no renderable found, add one
                    _onlineWavesRenderable.Add(New WaveRenderable(onlineWave))
                End If
            Next
            ' The online transform runs before RenderData, so the paths are built from the updated
            ' waves.
            _GraphRendererForCurrentRunningMeasurement.OnlineTransform()

            ' Unlike the offline path, this renders synchronously and draws straight onto the
            ' canvas.
            For Each item In _GraphRendererForCurrentRunningMeasurement.RenderData(_size, New GraphRenderer.RenderOptions() With {.StartViewWindowFromZero = True})
                GraphRenderer.OutputPathFigureCollection(item.PathFigureCollection, item.ItemType, CanvasPreviewWave)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Scratch field for the lookup result inside RenderOnlineWave's loop.
    ''' </summary>
    Private _renderable As IGraphRenderable
    Private _onlineWavesRenderable As List(Of IGraphRenderable)
    Private _GraphRendererForCurrentRunningMeasurement As GraphRenderer
    ''' <summary>
    ''' Linear search that returns the first renderable with the given item type, or Nothing when
    ''' the list is empty or has no match.
    ''' </summary>
    Private Function GetRenderableByItemType(ByVal Renderables As List(Of IGraphRenderable), ByVal ItemType As RapiDoseFoundation.Measurement.ItemTypes) As IGraphRenderable
        For Each Renderable In Renderables
            If Renderable.ItemType = ItemType Then Return Renderable
        Next
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Builds a renderer over one WaveRenderable per stored wave of the completed measurement, then
    ''' renders it.
    ''' </summary>
    Private Sub HandleOfflineRendering(ByVal CurrentMeasurement As RapiDoseFoundation.Measurement)

        Dim liste As New List(Of IGraphRenderable)
        For Each item In CurrentMeasurement.Waves
            liste.Add(New WaveRenderable(item))
        Next
        _renderer = New GraphRenderer(liste, RapiDoseFoundation.MeasurementItem.BaseUnits.Gray, Nothing)

        Render()
    End Sub

    Private Sub Render()
        ' The view window is reset and the canvas cleared even when the control is hidden, so no
        ' stale graph remains when it is shown again.
        If Not _renderer Is Nothing Then _renderer.ResetWindow()

        CanvasPreviewWave.Children.Clear()

        If Not IsVisible Then Return

        ' Render new
        If Not _renderer Is Nothing Then
            _size.Width = CanvasPreviewWave.ActualWidth
            _size.Height = CanvasPreviewWave.ActualHeight

            Dim options As New GraphRenderer.RenderOptions With {.StartViewWindowFromZero = True}
            ' The placeholder stays until the preview or final event replaces it.
            CanvasPreviewWave.SetCenteredText("Rendering", Brushes.SlateGray, 25)
            _renderer.RenderDataAsync(_size, options, Dispatcher)
        End If
    End Sub

    ''' <summary>
    ''' Draws the preview paths and then labels the canvas "Preview". The final rendering event
    ''' clears all of this.
    ''' </summary>
    Private Sub _renderer_PreviewRenderingFinished(ByVal sender As Object, ByVal e As RenderedData) Handles _renderer.PreviewRenderingFinished
        For Each item In e.Data
            GraphRenderer.OutputPathFigureCollection(item.PathFigureCollection, item.ItemType, CanvasPreviewWave, Nothing, item.BaseUnit)
        Next

        CanvasPreviewWave.SetCenteredText("Preview", Brushes.SlateGray, 25)
    End Sub

    ''' <summary>
    ''' A cancelled render goes back to the "Rendering" placeholder rather than leaving partial
    ''' paths.
    ''' </summary>
    Private Sub _renderer_RenderingCanceled(ByVal sender As Object, ByVal e As EventArgs) Handles _renderer.RenderingCanceled
        CanvasPreviewWave.Children.Clear()
        CanvasPreviewWave.SetCenteredText("Rendering", Brushes.SlateGray, 25)
    End Sub

    ''' <summary>
    ''' Clears the preview and its label before drawing the final paths, so only the finished graph
    ''' remains.
    ''' </summary>
    Private Sub _renderer_RenderingFinished(ByVal sender As Object, ByVal e As RenderedData) Handles _renderer.RenderingFinished
        CanvasPreviewWave.Children.Clear()

        For Each item In e.Data
            GraphRenderer.OutputPathFigureCollection(item.PathFigureCollection, item.ItemType, CanvasPreviewWave, Nothing, item.BaseUnit)
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the label and legend; before any offline renderer exists, UpdateControl returns
    ''' without changes.
    ''' </summary>
    Private Sub _connector_MeasurementFinished(ByVal MyMeasurement As RapiDoseFoundation.Measurement) Handles _connector.MeasurementFinished
        UpdateControl()
    End Sub

    Private Sub _connector_MeasurementNew(ByVal MyMeasurement As RapiDoseFoundation.Measurement) Handles _connector.MeasurementNew
    End Sub

    ''' <summary>
    ''' Unlike the visibility handler, this does not check IsVisible here; Render itself clears and
    ''' returns while hidden. A running measurement is left for its next live update.
    ''' </summary>
    Private Sub CanvasPreviewWave_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles CanvasPreviewWave.SizeChanged

        '
        ' Dont render if treat (CurrentMeasurement) is ongoing or if measurement is new and empty!
        '
        Dim isMeasurment = If(Not _connector Is Nothing AndAlso Not _connector.CurrentMeasurement Is Nothing, 1, 0)

        'Check if a measurement exists and if it was completed
        If (isMeasurment <> 0 AndAlso _connector.CurrentMeasurement.Completed.Value) Then
            Render()
        End If

    End Sub

    ''' <summary>
    ''' Forwards the original sender and arguments, so listeners see the border as the source.
    ''' </summary>
    Private Sub PreviewWaveParentBorder_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles BorderPreviewWave.MouseUp
        RaiseEvent GraphClicked(sender, e)
    End Sub
#End Region

End Class
