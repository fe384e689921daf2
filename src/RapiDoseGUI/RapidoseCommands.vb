' Defines the routed UI commands for switching measurements, profiles and views, for starting and
' stopping measurement, for saving and loading sessions, and for screenshots and wave zoom, each
' exposed through a read-only property. The module's Shared constructor attaches keyboard gestures
' to every command except DeleteCurrentMeasurement and SessionLoad. It runs before any member is
' first read, for example by a XAML x:Static reference. As with any routed command, nothing
' happens on execution unless a window registers a CommandBinding for it.
Imports System.Windows.Input

''' <summary>
''' Module members are Shared, so each command is one object used by every window that refers to it.
''' </summary>
Public Module RapidoseCommands

    ''' <summary>
    ''' The RoutedUICommand arguments are the display text, the command name and the owner type.
    ''' Menus that use the command show the text as the item label.
    ''' </summary>
    Private _switchCurrentMeasurementNext As New RoutedUICommand( _
        "Switch to Next Measurement", "SwitchMeasurementNext", GetType(RapidoseCommands))
    ''' <summary>
    ''' Reads a field declared further down. All field initializers run before any member can be
    ''' reached, so the order of declarations does not affect reading.
    ''' </summary>
    Public ReadOnly Property DeleteCurrentMeasurement() As RoutedUICommand
        Get
            Return _deleteCurrentMeasurement
        End Get
    End Property
    Public ReadOnly Property SwitchCurrentMeasurementNext() As RoutedUICommand
        Get
            Return _switchCurrentMeasurementNext
        End Get
    End Property

    Private _switchCurrentMeasurementPrevious As New RoutedUICommand( _
        "Switch to Previous Measurement", "SwitchMeasurementPrevious", GetType(RapidoseCommands))
    Public ReadOnly Property SwitchCurrentMeasurementPrevious() As RoutedUICommand
        Get
            Return _switchCurrentMeasurementPrevious
        End Get
    End Property
    ''' <summary>
    ''' Gets no key gesture in the constructor, so it has no keyboard shortcut of its own.
    ''' </summary>
    Private _deleteCurrentMeasurement As New RoutedUICommand( _
        "Delete the current Measurement.", "DeleteCurrentMeasurement", GetType(RapidoseCommands))
    
    Private _switchCurrentProfileNext As New RoutedUICommand( _
        "Switch to Next Profile", "SwitchProfileNext", GetType(RapidoseCommands))
    Public ReadOnly Property SwitchCurrentProfileNext() As RoutedUICommand
        Get
            Return _switchCurrentProfileNext
        End Get
    End Property

    Private _switchCurrentProfilePrevious As New RoutedUICommand( _
        "Switch to Previous Profile", "SwitchProfilePrevious", GetType(RapidoseCommands))
    Public ReadOnly Property SwitchCurrentProfilePrevious() As RoutedUICommand
        Get
            Return _switchCurrentProfilePrevious
        End Get
    End Property

    ''' <summary>
    ''' Stepped through with PageDown, while the previous-view command below uses PageUp.
    ''' </summary>
    Private _switchCurrentViewNext As New RoutedUICommand( _
        "Switch to Next View", "SwitchViewNext", GetType(RapidoseCommands))

    Public ReadOnly Property SwitchCurrentViewNext() As RoutedUICommand
        Get
            Return _switchCurrentViewNext
        End Get
    End Property

    Private _switchCurrentViewPrevious As New RoutedUICommand( _
        "Switch to Previous View", "SwitchViewPrevious", GetType(RapidoseCommands))

    Public ReadOnly Property SwitchCurrentViewPrevious() As RoutedUICommand
        Get
            Return _switchCurrentViewPrevious
        End Get
    End Property

    ''' <summary>
    ''' The commands that jump straight to one view each use Alt plus a letter.
    ''' </summary>
    Private _switchCurrentViewToMeasure As New RoutedUICommand( _
        "Switch to Measure View", "SwitchViewMeasure", GetType(RapidoseCommands))
    Public ReadOnly Property SwitchCurrentViewToMeasure() As RoutedUICommand
        Get
            Return _switchCurrentViewToMeasure
        End Get
    End Property

    Private _switchCurrentViewToWave As New RoutedUICommand( _
        "Switch to Wave View", "SwitchViewWave", GetType(RapidoseCommands))

    Public ReadOnly Property SwitchCurrentViewToWave() As RoutedUICommand
        Get
            Return _switchCurrentViewToWave
        End Get
    End Property

    Private _switchCurrentViewToList As New RoutedUICommand( _
        "Switch to List View", "SwitchViewList", GetType(RapidoseCommands))

    Public ReadOnly Property SwitchCurrentViewToList() As RoutedUICommand
        Get
            Return _switchCurrentViewToList
        End Get
    End Property

    Private _switchCurrentViewToSetup As New RoutedUICommand( _
        "Switch to Setup View", "SwitchViewSetup", GetType(RapidoseCommands))

    Public ReadOnly Property SwitchCurrentViewToSetup() As RoutedUICommand
        Get
            Return _switchCurrentViewToSetup
        End Get
    End Property

    Private _switchCurrentViewToInfo As New RoutedUICommand( _
        "Switch to Info View", "SwitchViewInfo", GetType(RapidoseCommands))

    Public ReadOnly Property SwitchCurrentViewToInfo() As RoutedUICommand
        Get
            Return _switchCurrentViewToInfo
        End Get
    End Property

    Private _switchCurrentViewToBigMeasure As New RoutedUICommand( _
        "Switch to Big Measure View", "SwitchViewBigMeasure", GetType(RapidoseCommands))


    Public ReadOnly Property SwitchCurrentViewToBigMeasure() As RoutedUICommand
        Get
            Return _switchCurrentViewToBigMeasure
        End Get
    End Property
    ''' <summary>
    ''' Start and stop are given the same Ctrl+M gesture in the constructor.
    ''' </summary>
    Private _measurementStop As New RoutedUICommand( _
        "Stop measurement", "MeasureCtrlStop", GetType(RapidoseCommands))


    Public ReadOnly Property MeasurementStop() As RoutedUICommand
        Get
            Return _measurementStop
        End Get
    End Property
    Private _measurementStart As New RoutedUICommand( _
        "Start measurement", "MeasureCtrlStart", GetType(RapidoseCommands))


    Public ReadOnly Property MeasurementStart() As RoutedUICommand
        Get
            Return _measurementStart
        End Get
    End Property


    ''' <summary>
    ''' Its field is declared near the end of the module but is already set by the time this
    ''' property can be read.
    ''' </summary>
    Public ReadOnly Property SessionSave() As RoutedUICommand
        Get
            Return _sessionSave
        End Get
    End Property
    Private _measurementScreenshot As New RoutedUICommand( _
        "Do a Screenshot", "MeasureCtrlScreenshot", GetType(RapidoseCommands))


    Public ReadOnly Property MeasurementScreenshot() As RoutedUICommand
        Get
            Return _measurementScreenshot
        End Get
    End Property

    ''' <summary>
    ''' Zoom in and zoom out each receive two gestures, one for the numeric keypad and one for the
    ''' main keyboard.
    ''' </summary>
    Private _measurementWaveZoomIn As New RoutedUICommand( _
        "Zoom in Wave", "MeasureCtrlWaveZoomIn", GetType(RapidoseCommands))

    Public ReadOnly Property MeasurementWaveZoomIn() As RoutedUICommand
        Get
            Return _measurementWaveZoomIn
        End Get
    End Property


    Private _measurementWaveZoomOut As New RoutedUICommand( _
        "Zoom out of Wave", "MeasureCtrlWaveZoomOut", GetType(RapidoseCommands))


    Public ReadOnly Property MeasurementWaveZoomOut() As RoutedUICommand
        Get
            Return _measurementWaveZoomOut
        End Get
    End Property


    ''' <summary>
    ''' Like DeleteCurrentMeasurement, this command has no key gesture.
    ''' </summary>
    Private _sessionLoad As New RoutedUICommand( _
        "Load a saved Session", "SessionLoad", GetType(RapidoseCommands))

    Public ReadOnly Property SessionLoad() As RoutedUICommand
        Get
            Return _sessionLoad
        End Get
    End Property

    Private _sessionSave As New RoutedUICommand( _
        "Save Measurement Session", "MeasureCtrlSaveSession", GetType(RapidoseCommands))


    'Needs to be here after the declaration of the commands
    Sub New()
        ' The third KeyGesture argument is only the text displayed for the gesture. Which keys
        ' trigger the command depends only on the key and the modifiers.
        _switchCurrentMeasurementNext.InputGestures.Add( _
            New KeyGesture(Key.Down, ModifierKeys.None, "To Next Measurment"))

        _switchCurrentMeasurementPrevious.InputGestures.Add( _
           New KeyGesture(Key.Up, ModifierKeys.None, "To Previous Measurment"))

        _switchCurrentProfileNext.InputGestures.Add( _
            New KeyGesture(Key.Right, ModifierKeys.None, "To Next Profile"))

        _switchCurrentProfilePrevious.InputGestures.Add( _
            New KeyGesture(Key.Left, ModifierKeys.None, "To Previous Profile"))

        _switchCurrentViewNext.InputGestures.Add( _
            New KeyGesture(Key.PageDown, ModifierKeys.None, "To Next View"))

        _switchCurrentViewPrevious.InputGestures.Add( _
            New KeyGesture(Key.PageUp, ModifierKeys.None, "To Previous View"))

        ' KeyGesture refuses a letter key without a modifier, which is why every letter shortcut
        ' here carries Alt or Control.
        _switchCurrentViewToBigMeasure.InputGestures.Add( _
            New KeyGesture(Key.B, ModifierKeys.Alt, "To Big Measure View"))

        _switchCurrentViewToInfo.InputGestures.Add( _
            New KeyGesture(Key.I, ModifierKeys.Alt, "To Infos View"))

        _switchCurrentViewToMeasure.InputGestures.Add( _
            New KeyGesture(Key.M, ModifierKeys.Alt, "To Measure View"))

        ' Alt+S opens the setup view while Ctrl+S, added below, saves the session. Alt+M and
        ' Ctrl+M differ in the same way.
        _switchCurrentViewToSetup.InputGestures.Add( _
            New KeyGesture(Key.S, ModifierKeys.Alt, "To Setup View"))

        _switchCurrentViewToList.InputGestures.Add( _
            New KeyGesture(Key.L, ModifierKeys.Alt, "To List View"))

        _switchCurrentViewToWave.InputGestures.Add( _
            New KeyGesture(Key.W, ModifierKeys.Alt, "To Wave View"))

        ' MeasurementStop is given this same Ctrl+M gesture just below.
        _measurementStart.InputGestures.Add( _
          New KeyGesture(Key.M, ModifierKeys.Control, "Start Measurement"))

        _measurementStop.InputGestures.Add( _
          New KeyGesture(Key.M, ModifierKeys.Control, "Stop Measurement"))

        _sessionSave.InputGestures.Add( _
          New KeyGesture(Key.S, ModifierKeys.Control, "Save Measurement Session"))

        _measurementScreenshot.InputGestures.Add( _
          New KeyGesture(Key.P, ModifierKeys.Control, "Do Screenshot"))

        ' Key.Add is the keypad plus key and Key.OemPlus the main-keyboard one, so either key
        ' zooms in. Subtract and OemMinus do the same for zooming out.
        _measurementWaveZoomIn.InputGestures.Add( _
          New KeyGesture(Key.Add, ModifierKeys.None, "Zoom In"))

        _measurementWaveZoomIn.InputGestures.Add( _
          New KeyGesture(Key.OemPlus, ModifierKeys.None, "Zoom In"))

        _measurementWaveZoomOut.InputGestures.Add( _
        New KeyGesture(Key.Subtract, ModifierKeys.None, "Zoom Out"))

        _measurementWaveZoomOut.InputGestures.Add( _
         New KeyGesture(Key.OemMinus, ModifierKeys.None, "Zoom Out"))

    End Sub


End Module
