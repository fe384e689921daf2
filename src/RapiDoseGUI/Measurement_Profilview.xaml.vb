' Shows the live values of the current measurement as a grid of labelled tiles, one tile per field
' of the selected display profile, and holds the toolbar and keyboard commands for that view. At
' startup the saved profiles are loaded, the built-in profiles are merged in by equality, and one
' default profile is selected on the shared EngineConnector. The connector then raises
' DisplayProfileViewChanged, and OnDisplayProfileViewChanged either rewrites the existing tiles in
' place or rebuilds the grid. A separate BigView window can take over the display; while it is
' open the in-place updates stop, and RestoreProfileView triggers a repaint. Measurement events
' update the "Meas i/c" switcher label and the mammography feature switch.
Imports RapiDoseFoundation
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Profile-grid page of the Measurement control. The base class supplies the menu item collections,
''' the shared screen capture and measurement switcher buttons, and the parent references.
''' </summary>
Public Class Measurement_ProfilView : Inherits Measurement_AbstractView

#Region " Private Attributes/Properties "

    ''' <summary>
    ''' Shared with the parent Measurement. Its events (current measurement changed, profile view
    ''' changed, measurement new/finished, collection changed) drive every refresh of this view.
    ''' </summary>
    Private WithEvents _measurementConnector As EngineConnector
    ''' <summary>
    ''' The profile last passed to OnDisplayProfileViewChanged. It is compared by reference to
    ''' decide whether the tiles can be updated in place or the grid must be rebuilt.
    ''' </summary>
    Private _oldProfile As DisplayProfile
    Private _buttonStartStop As SubMenuButton
    ''' <summary>
    ''' True while the BigView window is meant to be on top. It suppresses in-place tile updates so
    ''' the hidden grid is not refreshed.
    ''' </summary>
    Private _bigViewIsShowing As Boolean = False

#End Region

#Region " Public Attributes/Properties "

    ''' <summary>
    ''' Returns the connector's live list, so it is only usable after the constructor has assigned
    ''' _measurementConnector.
    ''' </summary>
    Public ReadOnly Property DisplayProfiles() As ObjectModel.ObservableCollection(Of DisplayProfile)
        Get
            Return _measurementConnector.DisplayProfileList
        End Get
    End Property

    Public ReadOnly Property ButtonStartStop() As SubMenuButton
        Get
            Return _buttonStartStop
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the selection held on the connector, so every view sharing that connector
    ''' sees the same current profile.
    ''' </summary>
    Public Property CurrentDisplayProfile() As DisplayProfile
        Get
            Return _measurementConnector.DisplayProfile
        End Get
        Set(ByVal value As DisplayProfile)
            ' The connector is updated before the list is checked. Adding a new profile fires
            ' CollectionChanged, whose Add branch calls this setter again with the same value;
            ' Contains is then true, so the second call does not recurse.
            _measurementConnector.DisplayProfile = value

            If Not _measurementConnector.DisplayProfileList.Contains(value) Then
                Me.DisplayProfiles.Add(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' These bindings are created in the constructor. The first three are registered on the parent
    ''' window once; the next/previous profile bindings are added and removed as visibility changes.
    ''' </summary>
    Private WithEvents commandSwitchCurrentViewToBigMeasure As CommandBinding
    Private WithEvents commandMeasurementStart As CommandBinding
    Private WithEvents commandMeasurementStop As CommandBinding
    Private WithEvents commandSwitchCurrentProfileNext As CommandBinding
    Private WithEvents commandSwitchCurrentProfilePrevious As CommandBinding

#End Region

#Region " Constructor "

    Public Sub New(ByVal parent As Measurement)
        MyBase.New(parent)

        ' The bindings are created before InitializeComponent so that they exist before any
        ' element loaded from the markup is set up.
        commandSwitchCurrentViewToBigMeasure = New CommandBinding(RapidoseCommands.SwitchCurrentViewToBigMeasure)
        commandMeasurementStart = New CommandBinding(RapidoseCommands.MeasurementStart)
        commandMeasurementStop = New CommandBinding(RapidoseCommands.MeasurementStop)
        commandSwitchCurrentProfileNext = New CommandBinding(RapidoseCommands.SwitchCurrentProfileNext)
        commandSwitchCurrentProfilePrevious = New CommandBinding(RapidoseCommands.SwitchCurrentProfilePrevious)

        Me.InitializeComponent()

        ' Identifies this instance to the parent as the profile view, for example when the parent
        ' switches between views.
        Me.MyView = Measurement.ViewsEnum.ProfileView

        ' The connector must be set before LoadProfilesAndCreatePredefined, which writes its
        ' DisplayProfileList and selects its current profile.
        Me._measurementConnector = parent.MeasurementConnector
        Me.MyProfilViewWaveControl.EngineConnector = Me._measurementConnector

        ' Profiles are loaded before ProfilSwitcher and MammoInfo are given their parent, so both
        ' find a populated list and a current profile.
        Me.LoadProfilesAndCreatePredefined()
        ProfilSwitcher.SetParent(Me)
        MammoInfo.SetParent(Me)

        'Startstop...
        _buttonStartStop = New SubMenuButton
        _buttonStartStop.Name = "ButtonStartStop"
        _buttonStartStop.Label = "Start"
        _buttonStartStop.Icon = New System.Uri("pack://application:,,/Images/ActionIconStart.png")
        _buttonStartStop.IsEnabled = True
        _buttonStartStop.ToolTip = "Start or pause measurement"
        MyBase.MenuItemsLeftTop.Add(_buttonStartStop)
        ' Clicking the button toggles between start/resume and pause according to the engine
        ' state; see MenuButtonPause.
        AddHandler _buttonStartStop.Click, AddressOf MenuButtonPause

        'Zoom
        Dim zoomButton As New SubMenuButton
        zoomButton.Name = "ButtonZoom"
        zoomButton.Label = "Big View"
        zoomButton.Icon = New System.Uri("pack://application:,,/Images/ActionIconValueZoom.png")
        zoomButton.IsEnabled = True
        zoomButton.ToolTip = "Switch to big view"
        MyBase.MenuItemsLeftBottom.Add(zoomButton)
        ' The button opens or closes the BigView window.
        AddHandler zoomButton.Click, AddressOf MenuButtonZoom

        'Screenshots
        MyBase.MenuItemsRightBottom.Add(MyBase.SubMenuButtonScreenCapture)
        AddHandler SubMenuButtonScreenCapture.Click, AddressOf MenuButtonScreenshot

        'Measurement switching
        MyBase.MenuItemsRightTop.Add(MyBase.SubMenuButtonMeasurementSwitcher)

        ' The handler is attached only after loading. For that reason
        ' LoadProfilesAndCreatePredefined calls _displayProfiles_CollectionChanged directly
        ' instead of relying on the event.
        AddHandler _measurementConnector.DisplayProfileList.CollectionChanged, AddressOf _displayProfiles_CollectionChanged
        ' Setting up Profile feature switches....
        With _measurementConnector.FeatureSwitcher
            ' MammoInfo's Visibility follows the "mammomeasurement" feature, with Visible and
            ' Collapsed as the two values. The feature is set in
            ' _measurementConnector_CurrentMeasurementChanged from the measurement's anode/filter
            ' combination.
            .RegisterUIFeatureSwitch("mammomeasurement", MammoInfo, UIElement.VisibilityProperty, Visibility.Visible, Visibility.Collapsed)
        End With


        ' Start, stop and big-view commands stay bound on the parent window for the life of this
        ' view. Only the profile next/previous bindings depend on visibility.
        parent.ParentWindow.CommandBindings.Add(commandSwitchCurrentViewToBigMeasure)
        parent.ParentWindow.CommandBindings.Add(commandMeasurementStart)
        parent.ParentWindow.CommandBindings.Add(commandMeasurementStop)

    End Sub

#End Region

#Region " Own Toolbar "

    ''' <summary>
    ''' Picks one action from the engine state: a paused measurement resumes, an online meter
    ''' pauses, and an offline meter is initialised asynchronously through
    ''' MultiMeterInitHandler.BeginInvoke. Any exception from these calls is shown in a message box
    ''' instead of propagating to the button.
    ''' </summary>
    Private Sub MenuButtonPause(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim myState As MultiMeterConnector.State = Me.ParentWPFMeasurement.MeasurementConnector.Engine.GetStates
        Try
            ' The paused state is checked first, so a paused meter resumes even though it may also
            ' report Online.
            If myState.State = MultiMeterConnector.State.States.Paused Then
                DirectCast(_measurementConnector.Engine, MultiMeterEngine).MultiMeter.Measure.ResumeFromPause()
            ElseIf myState.OnlineState = MultiMeterConnector.State.OnlineStates.Online Then
                DirectCast(_measurementConnector.Engine, MultiMeterEngine).MultiMeter.Measure.Pause()
            ElseIf myState.OnlineState = MultiMeterConnector.State.OnlineStates.Offline Then
                Me.ParentMeasurement.MultiMeterInitHandler.BeginInvoke(Nothing, Nothing)
            End If
        Catch ex As Exception
            MsgBox("Error while changing measurement state: " & ex.Message)
        End Try
        ' The flag is set after every click, whichever branch ran and even after an error.
        Me.ParentMeasurement.ManualMeasurementStopPerformed = True
    End Sub

    ''' <summary>
    ''' Toggles the big view. If a window exists, it is closed and released; otherwise a new one is
    ''' opened, provided the connector is set.
    ''' </summary>
    Private Sub MenuButtonZoom(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not bigViewWindow Is Nothing Then
            bigViewWindow.Close()
            bigViewWindow = Nothing
        ElseIf Not _measurementConnector Is Nothing Then

            _bigViewIsShowing = True
            ' Clears the tiles before the window opens. The next DisplayProfileViewChanged then
            ' finds an empty grid and takes the rebuild path instead of the in-place update.
            Measurement_ProfilView_Unloaded(Nothing, Nothing)
            bigViewWindow = New BigView(_measurementConnector, Me)
            bigViewWindow.Show()

        End If
    End Sub

#End Region

#Region " MeasurementProfiles "

    ''' <summary>
    ''' Builds the profile list: it loads the saved list, marks every loaded profile as not
    ''' predefined, then merges in the built-in profiles. It hands the list to the connector and
    ''' selects a default profile.
    ''' </summary>
    Private Sub LoadProfilesAndCreatePredefined()
        Dim profiles As DisplayProfileList

        Try
            ' A missing or unreadable profile file is not an error; any exception falls back to an
            ' empty list, so only the built-in profiles are used.
            profiles = DisplayProfileList.Deserialize(DisplayProfileList.GetDefaultFilename)
        Catch ex As Exception
            profiles = New DisplayProfileList
        End Try

        For Each Profile As DisplayProfile In profiles
            ' Loaded entries lose the Predefined flag. Only built-in definitions merged below can
            ' set it again, so a stale flag from the saved file does not survive.
            Profile.Predefined = False
        Next

        ' start creating the new ones...

        Dim gXray As New DisplayProfile(New Guid("00000000-0000-0000-0000-000000000031"))
        With gXray
            ' Two columns by three rows give six cells, matching the six fields added below. The
            ' grid shows fields in the order they are added here.
            .ColumnCount = 2 : .RowCount = 3
            .Name = "General X-ray"
            .Predefined = True
            ' This is the only built-in profile marked as default. If a saved copy equal to it
            ' exists, AddToTempListIfNotAlreadyThere keeps the saved copy's flag instead.
            .DefaultProfile = True
            Dim LineDP1 As New DisplayProfileItem
            With LineDP1
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_Product
            End With
            .Fields.Add(LineDP1)
            LineDP1 = New DisplayProfileItem
            With LineDP1
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL
            End With
            .Fields.Add(LineDP1)
            LineDP1 = New DisplayProfileItem
            With LineDP1
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose
            End With
            .Fields.Add(LineDP1)
            LineDP1 = New DisplayProfileItem
            With LineDP1
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelPulseAllAverageDose
            End With
            .Fields.Add(LineDP1)
            LineDP1 = New DisplayProfileItem
            With LineDP1
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate
            End With
            .Fields.Add(LineDP1)

            LineDP1 = New DisplayProfileItem
            With LineDP1
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.UserSetComment
            End With
            .Fields.Add(LineDP1)
        End With

        ' If an equal profile was loaded from file, the built-in definition replaces it in the
        ' same position. Otherwise it is appended.
        Me.AddToTempListIfNotAlreadyThere(profiles, gXray)

        Dim mammo As New DisplayProfile(New Guid("00000000-0000-0000-0000-000000000027"))
        With mammo
            ' Same six-cell layout as the general X-ray profile, but without the default flag.
            .ColumnCount = 2 : .RowCount = 3
            .Name = "Mammo"
            .Predefined = True
            Dim LineDP2 As New DisplayProfileItem
            With LineDP2
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_Product
            End With
            .Fields.Add(LineDP2)
            LineDP2 = New DisplayProfileItem
            With LineDP2
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose
            End With
            .Fields.Add(LineDP2)
            LineDP2 = New DisplayProfileItem
            With LineDP2
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL
            End With
            .Fields.Add(LineDP2)
            LineDP2 = New DisplayProfileItem
            With LineDP2
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelPulseAllAverageDose
            End With
            .Fields.Add(LineDP2)
            LineDP2 = New DisplayProfileItem
            With LineDP2
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate
            End With
            .Fields.Add(LineDP2)
            LineDP2 = New DisplayProfileItem
            With LineDP2
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.UserSetComment
            End With
            .Fields.Add(LineDP2)
        End With

        Me.AddToTempListIfNotAlreadyThere(profiles, mammo)

        Dim FP As New DisplayProfile(New Guid("00000000-0000-0000-0000-000000000026"))
        With FP
            ' Fluoroscopy layout: six fields, starting with the fluoroscopy dose-area product and
            ' ending with the two air kerma rates.
            .ColumnCount = 2 : .RowCount = 3
            .Name = "General Fluoro"
            .Predefined = True
            Dim LineDP3 As New DisplayProfileItem
            With LineDP3
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_ProductFluoro
            End With
            .Fields.Add(LineDP3)
            LineDP3 = New DisplayProfileItem
            With LineDP3
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelPulseAllAverageDose
            End With
            .Fields.Add(LineDP3)
            LineDP3 = New DisplayProfileItem
            With LineDP3
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseTypicalAveragePulseRate
            End With
            .Fields.Add(LineDP3)
            LineDP3 = New DisplayProfileItem
            With LineDP3
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ExposureModeFluoro
            End With
            .Fields.Add(LineDP3)
            LineDP3 = New DisplayProfileItem
            With LineDP3
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.IsocenterAirKermaRateFluoro
            End With
            .Fields.Add(LineDP3)
            LineDP3 = New DisplayProfileItem
            With LineDP3
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ReferencePointAirKermaRateFluoro
            End With
            .Fields.Add(LineDP3)
        End With

        Me.AddToTempListIfNotAlreadyThere(profiles, FP)

        Dim fpDetail As New DisplayProfile(New Guid("00000000-0000-0000-0000-000000000028"))
        With fpDetail
            ' Four by four gives sixteen cells, matching the sixteen fields added to this profile.
            .ColumnCount = 4 : .RowCount = 4
            .Name = "Pulsed Fluoro Detail"
            ' Not predefined, unlike the first three built-ins, even though it is merged the same
            ' way.
            .Predefined = False
            Dim LineDP4 As New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_ProductFluoro
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelPulseAllAverageDose
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DfpPoint
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.StartStopDoseMeasurement
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.Duration
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseTypicalAverageWidth
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.IsocenterAirKermaRateFluoro
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.FluoroDfpDoseRate
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.FluoroDfpDAP
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.UserSetComment
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ReferencePointAirKermaRateFluoro
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.FluoroDfpDosePerPulse
            End With
            .Fields.Add(LineDP4)
            LineDP4 = New DisplayProfileItem
            With LineDP4
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.FluoroDfpDose
            End With
            .Fields.Add(LineDP4)
        End With

        Me.AddToTempListIfNotAlreadyThere(profiles, fpDetail)

        Dim cteval As New DisplayProfile(New Guid("00000000-0000-0000-0000-000000000032"))
        With cteval
            ' Six fields in a two by three grid, including the average kV reading.
            .ColumnCount = 2 : .RowCount = 3
            .Name = "kV Evaluation (CT)"
            .Predefined = False
            Dim LineDP5 As New DisplayProfileItem
            With LineDP5
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_ProductFluoro
            End With
            .Fields.Add(LineDP5)
            LineDP5 = New DisplayProfileItem
            With LineDP5
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL
            End With
            .Fields.Add(LineDP5)
            LineDP5 = New DisplayProfileItem
            With LineDP5
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_Product
            End With
            .Fields.Add(LineDP5)
            LineDP5 = New DisplayProfileItem
            With LineDP5
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose
            End With
            .Fields.Add(LineDP5)
            LineDP5 = New DisplayProfileItem
            With LineDP5
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DfpPoint
            End With
            .Fields.Add(LineDP5)
            LineDP5 = New DisplayProfileItem
            With LineDP5
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.AvekV
            End With
            .Fields.Add(LineDP5)

        End With

        Me.AddToTempListIfNotAlreadyThere(profiles, cteval)

        Dim ct As New DisplayProfile(New Guid("00000000-0000-0000-0000-000000000030"))
        With ct
            ' Six fields in a two by three grid; it differs from the general X-ray layout by
            ' ending with average kV instead of the user comment.
            .ColumnCount = 2 : .RowCount = 3
            .Name = "CT"
            .Predefined = False
            Dim LineDP6 As New DisplayProfileItem
            With LineDP6
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_Product
            End With
            .Fields.Add(LineDP6)
            LineDP6 = New DisplayProfileItem
            With LineDP6
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL
            End With
            .Fields.Add(LineDP6)
            LineDP6 = New DisplayProfileItem
            With LineDP6
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose
            End With
            .Fields.Add(LineDP6)
            LineDP6 = New DisplayProfileItem
            With LineDP6
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelPulseAllAverageDose
            End With
            .Fields.Add(LineDP6)
            LineDP6 = New DisplayProfileItem
            With LineDP6
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate
            End With
            .Fields.Add(LineDP6)
            LineDP6 = New DisplayProfileItem
            With LineDP6
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.AvekV
            End With
            .Fields.Add(LineDP6)
        End With

        Me.AddToTempListIfNotAlreadyThere(profiles, ct)

        Dim DDR As New DisplayProfile(New Guid("00000000-0000-0000-0000-000000000025"))
        With DDR
            ' Six fields in a two by three grid, ending with the typical average pulse rate.
            .ColumnCount = 2 : .RowCount = 3
            .Name = "General Dose & Dose Rate"
            .Predefined = False
            Dim LineDP7 As New DisplayProfileItem
            With LineDP7
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_ProductFluoro
            End With
            .Fields.Add(LineDP7)
            LineDP7 = New DisplayProfileItem
            With LineDP7
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL
            End With
            .Fields.Add(LineDP7)
            LineDP7 = New DisplayProfileItem
            With LineDP7
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose
            End With
            .Fields.Add(LineDP7)
            LineDP7 = New DisplayProfileItem
            With LineDP7
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelPulseAllAverageDose
            End With
            .Fields.Add(LineDP7)
            LineDP7 = New DisplayProfileItem
            With LineDP7
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate
            End With
            .Fields.Add(LineDP7)
            LineDP7 = New DisplayProfileItem
            With LineDP7
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseTypicalAveragePulseRate
            End With
            .Fields.Add(LineDP7)
        End With

        Me.AddToTempListIfNotAlreadyThere(profiles, DDR)


        Dim phantomstudy As New DisplayProfile(New Guid("00000000-0000-0000-0000-000000000029"))
        With phantomstudy
            ' Six fields in a two by three grid, including dose area and the lifetime kerma item.
            .ColumnCount = 2 : .RowCount = 3
            .Name = "Phantom Study"
            .Predefined = False
            Dim LineDP8 As New DisplayProfileItem
            With LineDP8
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_ProductFluoro
            End With
            .Fields.Add(LineDP8)
            LineDP8 = New DisplayProfileItem
            With LineDP8
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose
            End With
            .Fields.Add(LineDP8)
            LineDP8 = New DisplayProfileItem
            With LineDP8
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL
            End With
            .Fields.Add(LineDP8)
            LineDP8 = New DisplayProfileItem
            With LineDP8
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea
            End With
            .Fields.Add(LineDP8)
            LineDP8 = New DisplayProfileItem
            With LineDP8
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate
            End With
            .Fields.Add(LineDP8)
            LineDP8 = New DisplayProfileItem
            With LineDP8
                .ItemType = RapiDoseFoundation.Measurement.ItemTypes.LifeTimeKermaItem
            End With
            .Fields.Add(LineDP8)
        End With

        Me.AddToTempListIfNotAlreadyThere(profiles, phantomstudy)

        ' The merged list replaces the connector's list. The CollectionChanged handler attached
        ' later in the constructor is bound to this new list.
        Me._measurementConnector.DisplayProfileList = profiles

        ' Simulates an Add notification so the handler selects the last entry in NewItems. The
        ' default-profile selection that follows then decides which profile is finally current.
        Me._displayProfiles_CollectionChanged(Nothing, New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Add, profiles))

        ' The first profile flagged as default wins. If none is flagged, the first profile in the
        ' list is selected and marked default, so the next save has a default. The list is never
        ' empty here, because the built-in profiles were just merged in.
        If _measurementConnector.DisplayProfileList.Where(Function(p As DisplayProfile) p.DefaultProfile).Count >= 1 Then
            Me.CurrentDisplayProfile = _measurementConnector.DisplayProfileList.Where(Function(p As DisplayProfile) p.DefaultProfile).First
        ElseIf _measurementConnector.DisplayProfileList.Where(Function(p As DisplayProfile) p.DefaultProfile).Count = 0 Then
            Me.CurrentDisplayProfile = _measurementConnector.DisplayProfileList.First
            _measurementConnector.DisplayProfileList.First.DefaultProfile = True
        End If
    End Sub

    ''' <summary>
    ''' Merges one built-in profile into the list using DisplayProfile equality (Contains/IndexOf).
    ''' A new profile is appended. An existing one is replaced in place by the built-in definition,
    ''' and the stored entry's DefaultProfile flag is carried over, so the user's choice of default
    ''' survives a restart.
    ''' </summary>
    Private Shared Sub AddToTempListIfNotAlreadyThere(ByVal MyList As DisplayProfileList, ByVal MyProfile As DisplayProfile)
        If Not (MyList.Contains(MyProfile)) Then
            MyList.Add(MyProfile)
        Else
            'There is an object like that....
            Dim index As Integer = MyList.IndexOf(MyProfile)
            Dim wasDefault As Boolean = MyList(index).DefaultProfile
            ' Drops further entries equal to the built-in profile, other than the one at index.
            Call RemoveAllOther(MyList, MyProfile, index)
            ' The built-in object replaces the loaded one, so its fields and layout win over the
            ' saved version.
            MyList(index) = MyProfile
            MyList(index).DefaultProfile = wasDefault
            ' Device gets overwritten with their likes....
        End If
    End Sub

    ''' <summary>
    ''' Removes every entry equal to myProfile except the one at indexToHold. For example, matches
    ''' at 1, 4 and 6 with indexToHold 1 are walked as 6, 4, 1: entries 6 and 4 are removed, and 1
    ''' is kept.
    ''' </summary>
    Private Shared Sub RemoveAllOther(ByVal myList As DisplayProfileList, ByVal myProfile As DisplayProfile, ByVal indexToHold As Integer)
        ' Note... find all identical profiels and put them into a list. Loop it and remove all except index... 
        Dim Indexes As New Generic.List(Of Integer)
        For I As Integer = 0 To myList.Count - 1
            If myList(I).Equals(myProfile) Then
                Indexes.Add(I)
            End If
        Next

        ' Indices are removed from highest to lowest, so each RemoveAt does not shift the
        ' positions still waiting to be removed.
        Indexes.Reverse()
        For Each Index As Integer In Indexes
            If Index <> indexToHold Then
                myList.RemoveAt(Index)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Runs whenever the connector's current measurement changes. It refreshes the switcher button
    ''' and its label, and sets the mammography feature from the new measurement.
    ''' </summary>
    Private Sub _measurementConnector_CurrentMeasurementChanged(ByVal formattedMeasurement As FormattedMeasurement) Handles _measurementConnector.CurrentMeasurementChanged
        If Not Me._measurementConnector.MyMeasurementSession Is Nothing Then
            ' Switching between measurements only makes sense with at least two in the session.
            ' With zero or one, the button is disabled. Without a session, the enabled state is
            ' left unchanged.
            If Me._measurementConnector.MyMeasurementSession.Items.Count > 1 Then
                Me.SubMenuButtonMeasurementSwitcher.IsEnabled = True
            Else
                Me.SubMenuButtonMeasurementSwitcher.IsEnabled = False
            End If
        End If
        Call Me.UpdateMeasurementSwitcherLabel()

        ' Setting up feature switches... 
        If Not formattedMeasurement.BaseMeasurement Is Nothing Then
            ' When the measurement has no base measurement, the feature keeps its previous value.
            If formattedMeasurement.BaseMeasurement.MammoAnodeFilterCombination.IsActive Then
                _measurementConnector.FeatureSwitcher.Feature("mammomeasurement") = True
            Else
                _measurementConnector.FeatureSwitcher.Feature("mammomeasurement") = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Receives the formatted items for a profile and shows them. If the same profile is shown with
    ''' the same field count, the existing tiles are rewritten. Otherwise the grid is cleared and
    ''' refilled with one DisplayProfilItemViewer per item.
    ''' </summary>
    Private Sub OnDisplayProfileViewChanged(ByVal view As FormattedMeasurementItemList, ByVal Profile As DisplayProfile) Handles _measurementConnector.DisplayProfileViewChanged

        ' A Static local keeps its value between calls on this instance. It records the item count
        ' of the last rebuild and starts at 0.
        Static _numberOfFields As Integer

        ' In-place update path. It runs only when the same profile object is shown again, the grid
        ' already holds viewers, the view is visible, the big view is not open, and the field
        ' count matches the last rebuild. A new profile or a changed field count rebuilds the grid
        ' below.
        If Not _oldProfile Is Nothing AndAlso _oldProfile Is Profile AndAlso Me.MainProfilGrid.Children.Count <> 0 Then

            If Me.IsVisible AndAlso Not _bigViewIsShowing AndAlso _numberOfFields = view.Count Then

                ' Tile i is matched to item i by position. The counter advances for every child,
                ' including non-viewer children, so the grid's child order must match the view's
                ' item order.
                Dim i As Integer = 0
                For Each child As Object In Me.MainProfilGrid.Children

                    If child.GetType() Is GetType(DisplayProfilItemViewer) Then
                        With DirectCast(child, DisplayProfilItemViewer)
                            ' Only value, unit, validity and activity are refreshed. Label and
                            ' colours stay as set when the grid was built.
                            .Value = view.Item(i).Result
                            .Unit = view.Item(i).Unit
                            .IsValid = view.Item(i).IsValid
                            .IsActive = view.Item(i).IsActive
                        End With
                    End If
                    i = i + 1
                Next

                MyBase._formattedMeasurement = _measurementConnector.CurrentFormattedMeasurement
                ' Skips the rebuild block but still records the profile in _oldProfile.
                GoTo endIt
            End If


        End If


        ' repainting...
        If Me.MainProfilGrid Is Nothing OrElse Me.MainProfilGrid.Children.Count = 0 OrElse _oldProfile Is Nothing OrElse _oldProfile IsNot Profile OrElse _numberOfFields <> view.Count Then


            Me.MainProfilGrid.Children.Clear()

            DisplayProfilItemViewer.DisplayProfileChanged()

            ' Rows and columns come from the view. For the two by three profiles, six tiles fill
            ' the grid row by row.
            Me.MainProfilGrid.Columns = view.ColumnCount
            Me.MainProfilGrid.Rows = view.RowCount

            For Each item As FormattedSimpleMeasurementItem In view
                Dim newItem As DisplayProfilItemViewer = New DisplayProfilItemViewer()
                With newItem
                    .Value = item.Result
                    .Label = item.LabelLong
                    .Unit = item.Unit
                    .IsValid = item.IsValid
                    .IsActive = item.IsActive
                    .Foreground = New SolidColorBrush(item.ForeColor)
                    .Background = New SolidColorBrush(item.BackColor)
                End With

                MyBase._formattedMeasurement = _measurementConnector.CurrentFormattedMeasurement
                Me.MainProfilGrid.Children.Add(newItem)

            Next

            ' Stored only after a full rebuild, so the next call can tell whether the existing
            ' tiles still match item for item.
            _numberOfFields = view.Count
        End If
endIt:
        _oldProfile = Profile

    End Sub


#End Region

#Region "CollectionChanged"


    ''' <summary>
    ''' Chooses the current profile after a list change. An Add selects the last newly added item.
    ''' Any other change (remove, replace, reset) selects the first default profile, or the first
    ''' profile if none is default. If the list is empty, the selection is left unchanged.
    ''' </summary>
    Private Sub _displayProfiles_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                Me.CurrentDisplayProfile = e.NewItems(e.NewItems.Count - 1)
            Case Else
                If Me._measurementConnector.DisplayProfileList.Count > 0 Then
                    If _measurementConnector.DisplayProfileList.Where(Function(p As DisplayProfile) p.DefaultProfile).Count > 0 Then
                        Me.CurrentDisplayProfile = _measurementConnector.DisplayProfileList.Where(Function(p As DisplayProfile) p.DefaultProfile).First
                    Else
                        Me.CurrentDisplayProfile = _measurementConnector.DisplayProfileList.First
                    End If
                End If
        End Select
    End Sub

    Private Sub Measurement_ProfilView_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.IsVisible Then
            ' Next/previous profile bindings live on the parent window only while this view is
            ' visible, so those shortcuts do not act on a hidden profile view.
            MyBase.ParentMeasurement.ParentWindow.CommandBindings.Add(Me.commandSwitchCurrentProfileNext)
            MyBase.ParentMeasurement.ParentWindow.CommandBindings.Add(Me.commandSwitchCurrentProfilePrevious)
        Else
            MyBase.ParentMeasurement.ParentWindow.CommandBindings.Remove(Me.commandSwitchCurrentProfileNext)
            MyBase.ParentMeasurement.ParentWindow.CommandBindings.Remove(Me.commandSwitchCurrentProfilePrevious)
        End If
    End Sub

#End Region

#Region " EngineConnector Events "

    Private Sub Measurement_ProfilView_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Asks the connector to re-raise DisplayProfileViewChanged. The grid cleared on Unloaded
        ' is then rebuilt as soon as the view is shown again.
        If Not _measurementConnector Is Nothing Then _measurementConnector.RaiseDisplayProfileViewChanged()
    End Sub

    Private Sub Measurement_ProfilView_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Emptying the grid forces the next DisplayProfileViewChanged to rebuild the tiles. Both
        ' the big view and the auto big view call this handler directly for that reason.
        MainProfilGrid.Children.Clear()
    End Sub

#End Region

    Private Sub Measurement_ProfilView_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' The wave panel takes a quarter of the view's height.
        Dim lowerPanelHeight As Double = Me.ActualHeight / 4
        ' If Measure_HideWave is off, the wave is always shown at a quarter height. If it is on,
        ' the wave is shown only when that quarter exceeds 120: a height of 600 gives 150 (shown),
        ' and 400 gives 100 (collapsed).
        If Not My.Settings.ApplicationSettings("Measure_HideWave").Value Then
            Me.MyProfilViewWaveControl.Visibility = Windows.Visibility.Visible
            Me.MyProfilViewWaveControl.Height = lowerPanelHeight
        Else
            If lowerPanelHeight > 120 Then
                Me.MyProfilViewWaveControl.Visibility = Windows.Visibility.Visible
                Me.MyProfilViewWaveControl.Height = Me.ActualHeight / 4
            Else
                Me.MyProfilViewWaveControl.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub

    Private Sub _measurementConnector_MeasurementCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _measurementConnector.MeasurementCollectionChanged
        Call Me.UpdateMeasurementSwitcherLabel()
    End Sub

    ''' <summary>
    ''' Builds the label "Meas i/c" from the 1-based position of the current measurement in the
    ''' session and the session's count. For example, the second of five gives "Meas 2/5".
    ''' </summary>
    Private Sub UpdateMeasurementSwitcherLabel()
        Dim i As Integer
        Dim c As Integer
        If Not ParentWPFMeasurement.MeasurementConnector Is Nothing AndAlso _
           Not ParentWPFMeasurement.MeasurementConnector.MyMeasurementSession Is Nothing Then
            ' IndexOf returns -1 when the current measurement is not in the session, which yields
            ' 0 here.
            i = Me.ParentWPFMeasurement.MeasurementConnector.MyMeasurementSession.Items.IndexOf(Me.ParentWPFMeasurement.MeasurementConnector.CurrentMeasurement) + 1
            c = Me.ParentWPFMeasurement.MeasurementConnector.MyMeasurementSession.Items.Count
            ' An empty session shows "Meas 0/0" rather than a position.
            If c = 0 Then
                i = 0
            End If
            Me.SubMenuButtonMeasurementSwitcher.Label = "Meas " & i & "/" & c
        Else
            Me.SubMenuButtonMeasurementSwitcher.Label = "Meas 0/0"
        End If
    End Sub

    ''' <summary>
    ''' With Measure_AutoBigView on, the big view opened for a new measurement is closed when that
    ''' measurement finishes, and the grid is repainted.
    ''' </summary>
    Private Sub _measurementConnector_MeasurementFinished(ByVal MyMeasurement As RapiDoseFoundation.Measurement) Handles _measurementConnector.MeasurementFinished
        If My.Settings.ApplicationSettings("Measure_AutoBigView").Value Then
            If Not bigViewWindow Is Nothing Then
                ' Cleared before RestoreProfileView raises the view event, so in-place updates are
                ' allowed again.
                _bigViewIsShowing = False
                bigViewWindow.Close()
                bigViewWindow = Nothing
                RestoreProfileView()
            End If
        End If
    End Sub

    ''' <summary>
    ''' With Measure_AutoBigView on, each new measurement opens the big view unless one is already
    ''' open. The same steps as MenuButtonZoom are used: flag set, grid cleared, window shown.
    ''' </summary>
    Private Sub _measurementConnector_MeasurementNew(ByVal MyMeasurement As RapiDoseFoundation.Measurement) Handles _measurementConnector.MeasurementNew
        If My.Settings.ApplicationSettings("Measure_AutoBigView").Value Then
            If bigViewWindow Is Nothing Then
                _bigViewIsShowing = True
                Measurement_ProfilView_Unloaded(Nothing, Nothing)
                bigViewWindow = New BigView(_measurementConnector, Me)
                bigViewWindow.Show()
            End If
        End If
    End Sub


#Region " BigView "

    ''' <summary>
    ''' Holds the windows that is currently on top of this usercontrol
    ''' </summary>
    Private bigViewWindow As BigView

    Private Sub MyProfilViewWaveControl_GraphClicked(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MyProfilViewWaveControl.GraphClicked
        ' Clicking the wave graph switches the parent to the full wave view.
        ParentWPFMeasurement.View = Measurement.ViewsEnum.WaveView

    End Sub

    ''' <summary>
    ''' Called to return from the big view. It clears the flag, closes any open window, and asks the
    ''' connector to re-raise DisplayProfileViewChanged so the grid is filled again.
    ''' </summary>
    Public Sub RestoreProfileView()

        _bigViewIsShowing = False
        If Not bigViewWindow Is Nothing Then
            bigViewWindow.Close()
            bigViewWindow = Nothing
        End If

        If Not _measurementConnector Is Nothing Then _measurementConnector.RaiseDisplayProfileViewChanged()


    End Sub

#End Region

    Protected Overrides Sub MenuButtonScreenshot(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A hidden profile view ignores the screen capture click and leaves the capture to the
        ' base implementation only when visible.
        If Me.IsVisible = False Then
            Exit Sub
        End If
        MyBase.MenuButtonScreenshot(sender, e)
    End Sub

    ''' <summary>
    ''' Start and stop are always enabled and share one handler.
    ''' </summary>
    Private Sub commandMeasurementStart_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs) Handles commandMeasurementStart.CanExecute, commandMeasurementStop.CanExecute
        e.CanExecute = True
    End Sub

    Private Sub commandMeasurementStart_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs) Handles commandMeasurementStart.Executed, commandMeasurementStop.Executed
        ' Both branches start MultiMeterInitHandler asynchronously. Only when a measurement is
        ' active is the stop additionally recorded as manual.
        If Not ParentMeasurement.MeasurementConnector.Engine.MeasurementIsActive Then
            ParentMeasurement.MultiMeterInitHandler.BeginInvoke(Nothing, Nothing)
        Else
            ParentMeasurement.MultiMeterInitHandler.BeginInvoke(Nothing, Nothing)
            ParentMeasurement.ManualMeasurementStopPerformed = True
        End If
    End Sub

    Private Sub commandSwitchCurrentViewToBigMeasure_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs) Handles commandSwitchCurrentViewToBigMeasure.CanExecute
        e.CanExecute = True
    End Sub

    Private Sub commandSwitchCurrentViewToBigMeasure_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) Handles commandSwitchCurrentViewToBigMeasure.Executed
        ' The big-view command behaves exactly like the toolbar zoom button, toggling the window.
        MenuButtonZoom(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' CanExecute is left false until ProfilSwitcher exists. This covers both the next and previous
    ''' commands.
    ''' </summary>
    Private Sub commandSwitchCurrentProfileNext_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs) Handles commandSwitchCurrentProfileNext.CanExecute, commandSwitchCurrentProfilePrevious.CanExecute
        If Not ProfilSwitcher Is Nothing Then
            e.CanExecute = True
        End If
    End Sub

    Private Sub commandSwitchCurrentProfileNext_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs) Handles commandSwitchCurrentProfileNext.Executed
        ' Passes +1 to ProfilSwitcher.CalculateNextIndex for the next profile.
        ProfilSwitcher.CalculateNextIndex(1)
    End Sub

    Private Sub commandSwitchCurrentProfilePrevious_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs) Handles commandSwitchCurrentProfilePrevious.Executed
        ' Passes -1 to ProfilSwitcher.CalculateNextIndex for the previous profile.
        ProfilSwitcher.CalculateNextIndex(-1)
    End Sub

End Class
