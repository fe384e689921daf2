Imports RapiDoseFoundation

''' <summary>
''' Base of the three views of the Measurement page (profile, wave, list). Each view fills its four
''' menu lists; the page shows the lists of the current view beside it.
''' </summary>
Public Class Measurement_AbstractView
    Inherits UserControl

    ''' <summary>
    ''' Shared by every view instance: the first read of SubMenuButtonScreenCapture creates it and
    ''' nothing resets it, so all views put the same button object into their menus.
    ''' </summary>
    Private Shared _subMenuButtonScreenCapture As SubMenuButton
    ''' <summary>
    ''' Shared like the screenshot button; its up and down handlers are attached only once, when the
    ''' getter creates it.
    ''' </summary>
    Private Shared _subMenuButtonMeasurementSwitcher As SubMenuSwitcherButton

    Private ReadOnly _parentMeasurement As Measurement
    ''' <summary>
    ''' Not assigned in this class; derived views set and use it.
    ''' </summary>
    Protected _formattedMeasurement As FormattedMeasurement

    Public Property MyView As Measurement.ViewsEnum
    ''' <summary>
    ''' The list references are fixed, but each view adds its own elements to them.
    ''' </summary>
    Public ReadOnly Property MenuItemsLeftTop As New List(Of UIElement)
    Public ReadOnly Property MenuItemsLeftBottom As New List(Of UIElement)
    Public ReadOnly Property MenuItemsRightTop As New List(Of UIElement)
    Public ReadOnly Property MenuItemsRightBottom As New List(Of UIElement)

    Public Sub New(ByVal parent As Measurement)
        _parentMeasurement = parent
    End Sub

    Public ReadOnly Property ParentMeasurement As Measurement
        Get
            Return _parentMeasurement
        End Get
    End Property

    ''' <summary>
    ''' Returns the same field as ParentMeasurement, so both properties always give the same object.
    ''' </summary>
    Public ReadOnly Property ParentWPFMeasurement As Measurement
        Get
            Return _parentMeasurement
        End Get
    End Property

    ''' <summary>
    ''' One screenshot button for all views; each view handles its Click while it is visible.
    ''' </summary>
    Public Shared ReadOnly Property SubMenuButtonScreenCapture As SubMenuButton
        Get
            If _subMenuButtonScreenCapture Is Nothing Then
                _subMenuButtonScreenCapture = New SubMenuButton() With {
                    .Name = "ButtonScreenshot",
                    .Label = "Screenshot",
                    .Icon = New Uri("pack://application:,,/Images/ActionIconScreenshot.png"),
                    .ToolTip = "Take a screenshot"}
            End If
            Return _subMenuButtonScreenCapture
        End Get
    End Property

    ''' <summary>
    ''' Up steps to the previous measurement of the session, down to the next one.
    ''' </summary>
    Public Shared ReadOnly Property SubMenuButtonMeasurementSwitcher As SubMenuSwitcherButton
        Get
            If _subMenuButtonMeasurementSwitcher Is Nothing Then
                _subMenuButtonMeasurementSwitcher = New SubMenuSwitcherButton() With {
                    .Name = "MeasurementSwitcher",
                    .Label = "Meas 0/0",
                    .ToolTip = "Switch to the previous or next measurement"}
                _subMenuButtonMeasurementSwitcher.IconUp(New Uri("pack://application:,,/Images/ActionIconUp.png"))
                _subMenuButtonMeasurementSwitcher.IconDown(New Uri("pack://application:,,/Images/ActionIconDown.png"))
                ' The handlers sit inside the creation branch, so each click runs its command
                ' exactly once, however many views read the property; the button itself is passed
                ' as command target.
                AddHandler _subMenuButtonMeasurementSwitcher.ClickUp, Sub(s, e) RapidoseCommands.SwitchCurrentMeasurementPrevious.Execute(Nothing, _subMenuButtonMeasurementSwitcher)
                AddHandler _subMenuButtonMeasurementSwitcher.ClickDown, Sub(s, e) RapidoseCommands.SwitchCurrentMeasurementNext.Execute(Nothing, _subMenuButtonMeasurementSwitcher)
            End If
            Return _subMenuButtonMeasurementSwitcher
        End Get
    End Property

    ''' <summary>
    ''' Copies the window to the clipboard and, as set up, saves it as PNG file and prints it.
    ''' </summary>
    Protected Overridable Sub MenuButtonScreenshot(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' All views share one button, so hidden views return here and only the visible one
        ' captures.
        If Not IsVisible Then Exit Sub
        ' Captures the parent's window when there is one, otherwise only this control.
        Dim target As FrameworkElement = If(CType(_parentMeasurement.ParentWindow, FrameworkElement), Me)
        ' Math.Max keeps both sizes at least 1, since RenderTargetBitmap refuses zero; a window
        ' not laid out yet, with ActualWidth 0, gives a 1-pixel width. At 96 dpi one
        ' device-independent unit is one pixel, and CInt rounds, so a width of 640.4 becomes 640.
        Dim bitmap As New RenderTargetBitmap(CInt(Math.Max(1, target.ActualWidth)), CInt(Math.Max(1, target.ActualHeight)), 96, 96, PixelFormats.Pbgra32)
        bitmap.Render(target)
        ' The clipboard copy happens every time; the file, printer and message steps below depend
        ' on settings.
        Clipboard.SetImage(bitmap)
        Dim message As String = "The screenshot was copied to the clipboard."
        With My.Settings.ApplicationSettings
            If CBool(.Item("Screenshots_toFile").Value) Then
                ' The name carries the time to the second, and File.Create replaces an existing
                ' file of that name.
                Dim fileName As String = IO.Path.Combine(CStr(.Item("Screenshots_FilePath").Value), "Screenshot_" & Now.ToString("yyyyMMdd_HHmmss") & ".png")
                Dim encoder As New PngBitmapEncoder()
                encoder.Frames.Add(BitmapFrame.Create(bitmap))
                Using stream As IO.FileStream = IO.File.Create(fileName)
                    encoder.Save(stream)
                End Using
                message &= vbNewLine & "It was saved as " & fileName
            End If
            If CBool(.Item("Screenshots_toPrinter").Value) Then
                ' ShowDialog is never called, so no dialog appears and PrintVisual goes to the
                ' default print queue.
                Call New PrintDialog().PrintVisual(target, "Screenshot")
                message &= vbNewLine & "It was sent to the standard printer."
            End If
            ' The message gathers one line per step taken; with confirmation off the capture ends
            ' silently.
            If CBool(.Item("Program_ConfirmScreenshot").Value) Then MsgBox(message, MsgBoxStyle.Information, "Screenshot")
        End With
    End Sub
End Class
