' Runs a dose measurement session on the parent meter. Start checks the online state and detector,
' clones the first session profile with UsePostKV set, and wires the main dose channel 3 and an
' optional external channel 4 with a quotient. It then runs background compensation, creates and
' starts a DoseSession, publishes it as the parent's CurrentSession and starts a watchdog thread.
' The watchdog polls the session's result list every UpdateInterval milliseconds, mirrors each
' native result into a Measurement and raises New, Update and Finished events. GetOnlineWaves
' turns the current measurement's stored samples into display waveforms, and the debug methods
' build a session from a raw data file instead of live hardware.
Imports CyriVan
Imports System.Threading

Public Class Measure
    Implements IDisposable

    ''' <summary>
    ''' Triggered maps to the session's TriggerActive mode and FreeRun to TriggerFreeRun in the
    ''' TriggerMode setter.
    ''' </summary>
    Public Enum TriggerModes
        Triggered
        FreeRun
    End Enum

    '***************************************************************************
    ' Events
    '***************************************************************************

    Public Event WentOnline(ByVal sender As Measure)
    ''' <summary>
    ''' WentOnline is raised on the caller's thread at the end of a successful Start or debug stream
    ''' start; WentOffline is raised only by a StopMeasuring that succeeds.
    ''' </summary>
    Public Event WentOffline(ByVal sender As Measure)
    ''' <summary>
    ''' The three measurement events, MeasurementLoopFailure included, are raised from the watchdog
    ''' thread, not from the thread that called Start, so handlers that touch UI objects must
    ''' marshal the call themselves.
    ''' </summary>
    Public Event MeasurementNew(ByVal sender As Measure, ByVal e As Measurement)
    Public Event MeasurementUpdate(ByVal sender As Measure, ByVal e As Measurement)
    Public Event MeasurementFinished(ByVal sender As Measure, ByVal e As Measurement)
    Public Event MeasurementLoopFailure(ByVal sender As Measure)
    Public Event Paused(ByVal sender As Measure)
    Public Event Resumed(ByVal sender As Measure)

    ''' <summary>
    ''' The owning meter. It supplies State, Connection, Configuration, ConfigStore and the MagicMax
    ''' device object, and holds the CurrentSession and CurrentProfile that this class publishes and
    ''' later reads back.
    ''' </summary>
    Private WithEvents _parent As MultiMeter

    ''' <summary>
    ''' True from a successful Start or debug stream start until StopMeasuring or a detected loop
    ''' failure. ClearSettings, background compensation, trigger changes and sensitivity changes all
    ''' check it.
    ''' </summary>
    Private _active As Boolean
    Private _triggerMode As TriggerModes
    Private _mainDoseSensor As Sensor

    'MessungsRelevante Parameter
    Private _externalSensors As List(Of Sensor)
    ''' <summary>
    ''' Parallel to _externalSensors; only element 0 of each list is used. The calibration must be
    ''' one of that sensor's Calibrations, because its position in that list becomes the ray quality
    ''' index of channel 4.
    ''' </summary>
    Private _externalSensorsCalibration As List(Of Sensor.Calibration)
    ''' <summary>
    ''' Copied into the profile's Intervall. GetOnlineWaves divides Intervall by 1,000,000 to get
    ''' its time step, so the default 125 becomes 0.000125.
    ''' </summary>
    Private _sampleInterval As Integer
    Private _invertDoseRatio As Boolean
    ''' <summary>
    ''' Kept only as the last accepted value; the session's actual trigger level changes only
    ''' through SetTriggerSensitivity while measuring.
    ''' </summary>
    Private _triggerSensitivity As MultiMeterConnector.TriggerSensitivity = MultiMeterConnector.TriggerSensitivity.Normal

    'Die Session und Profile
    Private _internalkVSet As KVParameters
    ''' <summary>
    ''' _kVCoefficientSet is the selection callers make; its InternalID is used to look up
    ''' _internalkVSet in the configuration's kV parameter list, and that set is what the
    ''' DoseSession receives. Start refuses to run while _internalkVSet is Nothing or has an ID
    ''' below 1.
    ''' </summary>
    Private _kVCoefficientSet As kVCoefficientSet

    'Überwachung der Session
    Private _watchDog As Thread   'Pulser überwacht die Pulsgenerierung
    ''' <summary>
    ''' Set by StopWatchDogThread and cleared before each new watchdog starts; the watchdog loop
    ''' reads it once per pass.
    ''' </summary>
    Private _watchDogKill As Boolean = False 'Abbruchflag des puleserthreads

    ''' <summary>
    ''' Milliseconds the watchdog sleeps between polls. It is read on every pass, so a change takes
    ''' effect on the next poll.
    ''' </summary>
    Private _updateInterval As Long
    ''' <summary>
    ''' Rebuilt each time a watchdog starts. The watchdog treats position n in this list as native
    ''' measurement index n when it decides whether the current result already has an entry.
    ''' </summary>
    Private _measurementMap As List(Of MeasurementMap) 'Die Liste wird intern verwaltet und enthält die aktualisierten Messungen
    Private _currentMeasurement As Measurement 'Die gerade aktuelle Messung


    ''' <summary>
    ''' Read only by GetOnlineWaves, which compares it by reference with _currentMeasurement to
    ''' detect a new measurement and reset the stored peak values.
    ''' </summary>
    Private _lastRenderedMeasurement As Measurement

    'Für die online-waves
    Private _onlineWaves As List(Of Waveform)

    ''' <summary>
    ''' Defaults to 1.0 in ClearSettings; within this class it is only stored and returned through
    ''' OfflineWaveSmoothing.
    ''' </summary>
    Private _offlineWaveSmoothingFactor As Double

    Private _globalWaveMax As Double

    Private disposedValue As Boolean = False

    ' To detect redundant calls

    Public ReadOnly Property ExternalChannels() As List(Of Sensor)
        Get
            ' Returns the list itself, so callers add external sensors to it before Start. Start
            ' and AdjustProfile wire only element 0 into channel 4.
            Return _externalSensors
        End Get
    End Property

    ''' <summary>
    ''' Callers fill this alongside ExternalChannels; element 0 becomes the external sensor's
    ''' CurrentCalibration in Start.
    ''' </summary>
    Public ReadOnly Property ExternalChannelCalibration() As List(Of Sensor.Calibration)
        Get
            Return _externalSensorsCalibration
        End Get
    End Property

    Public ReadOnly Property MainDoseSensor() As Sensor
        Get
            Return _mainDoseSensor
        End Get
    End Property

    Public Property InvertDoseRatio() As Boolean
        Get
            InvertDoseRatio = _invertDoseRatio
        End Get
        Set(ByVal value As Boolean)
            _invertDoseRatio = value
        End Set
    End Property

    Public Property SampleInterval() As Integer
        Get
            Return _sampleInterval
        End Get
        Set(ByVal value As Integer)
            ' Accepts multiples of 5 from 100 upward. For example, 125 and 100 pass, while 99 (too
            ' small) and 102 (not a multiple of 5) throw.
            If value < 100 Or value Mod 5 <> 0 Then
                Throw New MultiMeter.MultiMeterException("parameter error")
            End If
            _sampleInterval = value
        End Set
    End Property

    Public ReadOnly Property Active() As Boolean
        Get
            Return _active
        End Get
    End Property

    Public Property UpdateInterval() As Long
        Get
            Return _updateInterval
        End Get
        Set(ByVal value As Long)
            ' The inclusive range is 50 to 2000 ms, and the value becomes the watchdog's sleep
            ' time between polls.
            If value < 50 Or value > 2000 Then
                Throw New MultiMeter.MultiMeterException("parameter out of range")
            End If
            _updateInterval = value
        End Set
    End Property

    Public ReadOnly Property MonitorThreadIsAlive() As Boolean
        Get
            'Alive zurückgeben, falls Monitor läuft
            If _watchDog Is Nothing Then Return False
            ' Reports whether the watchdog started by the last Start is still running; False
            ' before any Start.
            Return _watchDog.IsAlive
        End Get
    End Property

    Public Property OfflineWaveSmoothing() As Double
        Get
            OfflineWaveSmoothing = _offlineWaveSmoothingFactor
        End Get
        Set(ByVal value As Double)
            _offlineWaveSmoothingFactor = value
        End Set
    End Property

#Region "Construction and destruction: New and Dispose"
    ''' <summary>
    ''' A parent is required because every operation reads its state or connection. ClearSettings
    ''' cannot throw here, since a new instance has _active False.
    ''' </summary>
    Friend Sub New(ByRef parent As MultiMeter)
        If parent Is Nothing Then Throw New MultiMeter.MultiMeterException("Missing reference to parent object.")
        _parent = parent
        ClearSettings()
    End Sub

    ''' <summary>
    ''' Restores the defaults and drops the external sensors and the kV selection. After this call
    ''' Start returns False until a kV coefficient set is assigned again. It throws while a
    ''' measurement is active so that the running session's setup is not pulled away.
    ''' </summary>
    Friend Sub ClearSettings()
        If _active Then
            Throw New MultiMeter.MultiMeterException("Can not reset values while measuring!")
        End If

        _externalSensors = New List(Of Sensor)
        _externalSensorsCalibration = New List(Of Sensor.Calibration)
        _sampleInterval = 125
        _updateInterval = 300
        _offlineWaveSmoothingFactor = 1.0
        _internalkVSet = Nothing
        _kVCoefficientSet = Nothing
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Stops an active measurement and the watchdog before anything else, so no watchdog pass
        ' runs against a released kV set. The kV set is disposed only on the explicit Dispose
        ' path.
        If Not Me.disposedValue Then
            If _active Then Me.StopMeasuring()
            Me.StopWatchDogThread()
            If disposing Then
                If Not _internalkVSet Is Nothing Then
                    _internalkVSet.Dispose()
                End If
                _internalkVSet = Nothing

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) has already released everything, so finalization is not needed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Start"
    ''' <summary>
    ''' Starts a measurement. If the detector is not already online it will connect 
    ''' and go online.
    ''' </summary>
    ''' <param name="recordRawData">optional. Defines, whether the sessions raw data should be recorded or not</param>
    ''' <param name="rawDataFileName">optional. Gives the file path/name of the raw data file, if enabled</param>
    ''' <returns>Returns True, if the start succeeded, False, if not.</returns>
    ''' <remarks>This command starts a MagicMax session and collects the measurements. 
    ''' If there are any errors in the sessionprofile or other parts of the process,
    ''' the ApplicationState will return "Error". To get a detailed description of the
    ''' actual issue, refer to the log-file.</remarks>
    Public Function Start(Optional ByVal recordRawData As Boolean = False, Optional ByVal rawDataFileName As String = "") As Boolean


        Dim profile0 As SessionProfile = Nothing

        ' Raw data recording is turned off without an error when no file name is given, and the
        ' rest of the start goes on normally.
        If recordRawData And String.IsNullOrEmpty(rawDataFileName) Then
            recordRawData = False
        End If


        'Check state
        If _parent.State.OnlineState <> State.OnlineStates.Online Then
            ' When the meter is not online this returns False and marks it Offline and Critical,
            ' while an already active measurement throws instead.
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Return False
        End If

        'Check state
        If _active Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Throw New MultiMeter.MultiMeterException("Measurement is already active!")
        End If

        'Check Modul
        If _parent.Configuration.Detector.Type <> Detector.DetectorTypes.MultiMeter And _
           _parent.Configuration.Detector.Type <> Detector.DetectorTypes.MammoMeter And _
           _parent.Configuration.Detector.Type <> Detector.DetectorTypes.RadMammoMeter Then
            ' The detector must be one of the three meter types; any other type disconnects the
            ' device and returns False.
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalModuleTypeNotSupported)
            Return False
        End If

        'Check Detector
        If Not (_parent.Configuration.Detector.RadFluAbility Or _parent.Configuration.Detector.MammoAbility) Then
            ' A detector with neither RadFlu nor Mammo ability is treated like missing parameters:
            ' the device is disconnected and Start returns False.
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalMeasurementParametersMissing)
            Return False
        End If

#Region "Build up the runtime measurement profile"
        Dim cfg As ConfigurationStore = _parent.ConfigStore
        Dim sensorID As Integer
        Dim rayQualityID As Integer
        Dim maxEndPendingTime As Single
        Dim TmpSession As DoseSession
        Dim TmpProfile As SessionProfile
        Dim potentialProfiles As Integer = cfg.ConfigSessionProfiles.Count
        Dim startAttempts As Integer
        Dim MMTickCount As Integer

        'Get dose module profile(s)
        Dim modulProfile As SessionProfile = Nothing
        ' Takes the first profile in list order that has UsePostKV set. If none has it, the state
        ' becomes Critical but stays Online, and Start returns False without disconnecting.
        For i As Integer = 0 To potentialProfiles - 1
            TmpProfile = cfg.ConfigSessionProfiles.GetByListIndex(i)
            If TmpProfile.UsePostKV Then
                modulProfile = TmpProfile
                Exit For
            End If
        Next

        If modulProfile Is Nothing Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalModuleTypeNotSupported)
            Return False
        End If

        '->Clone the profile
        profile0 = modulProfile.Clone()

        ' These overrides are made on the object Clone returned, not on modulProfile. The debug
        ' path uses MaxStoreTime 400 and no auto store reset, while this live path uses 300 and
        ' auto reset.
        With profile0
            .TimePostFilterMethod = SessionProfile.TimePostFilterMethods.PostFilterStandard

            .UseLinearizer = True
            .UseBackgroundCompensation = True
            .Intervall = _sampleInterval
            .MaxStoreTime = 300
            .RateBaseTime = SessionProfile.RateBaseTimes.RateBaseTimeSecond
            .UseAutoStoreReset = True
            .UsePulseTrigger = True
            .UseSensorThresholds = False
            .UseSensorUserFactors = False
            .UseTimePostFilter = True
            .TimePostFilterThreshold = 0.1
        End With

        'Get main sensor from profile, to store it as reference in the app
        sensorID = profile0.SensorAssignment(3)
        ' The main dose channel is channel 3. If no configured sensor matches its assignment,
        ' _mainDoseSensor keeps its value from an earlier Start, or Nothing on the first one.
        For Each configSensor As Sensor In _parent.Configuration.Sensors
            If configSensor.InternalID = sensorID Then
                _mainDoseSensor = configSensor
                Exit For
            End If
        Next
        'Get ray quality for main channel
        rayQualityID = profile0.RayQualityIndex(3)
        'Fill the annotation on the main channel

        _mainDoseSensor.CurrentCalibration = _mainDoseSensor.Calibrations(rayQualityID)

        'Build up the external sensors
        If _externalSensors.Count > 0 Then
            ' The external sensor's active calibration is the caller's choice in
            ' ExternalChannelCalibration, not one taken from the profile.
            With _externalSensors(0)
                .CurrentCalibration = _externalSensorsCalibration(0)
            End With

            With profile0
                ' The external channel's ray quality index is the position of the chosen
                ' calibration in the sensor's own list; IndexOf gives -1 when that calibration is
                ' not in the list.
                .ChannelType(4) = SessionProfile.ChannelTypes.ChannelTypeDoseExternal
                .SensorAssignment(4) = _externalSensors(0).InternalID
                .RayQualityIndex(4) = _externalSensors(0).Calibrations.IndexOf(_externalSensorsCalibration(0))
                ' A count of 5 means channels 0 to 4. With a count of 4, channel 4 is outside the
                ' profile and CalculateBCExclusionMap excludes it from background compensation.
                .ChannelCount = 5

                'Build up the external channel and the quotient of external channel and main channel.

                If _mainDoseSensor.BaseUnit <> _externalSensors(0).BaseUnit Then
                    ' A ratio is formed only when both sensors share a base unit. The default is
                    ' main divided by external (3/4); InvertDoseRatio swaps it to external divided
                    ' by main (4/3).
                    .UseQuotient = False
                Else
                    .UseQuotient = True
                    If _invertDoseRatio = False Then
                        .DividentChIndex = 3
                        .DivisorChIndex = 4
                    Else
                        .DividentChIndex = 4
                        .DivisorChIndex = 3
                    End If
                End If
            End With
        Else
            ' Without an external sensor, channel 4 is marked unused and no ratio is formed.
            With profile0
                .ChannelType(4) = SessionProfile.ChannelTypes.ChannelTypeUnused
                .ChannelCount = 4
                .UseQuotient = False
            End With
        End If


        ' This must follow the channel setup, because InitOnlineWaves adds the second wave only
        ' when an external sensor is present, and GetOnlineWaves indexes _onlineWaves by output
        ' position.
        InitOnlineWaves()

        '->Prepare low level interface
        If Not _parent.MagicMax.CmdResetErrorState() Then
            ' The device error state is reset before background compensation, which runs next.
            ' That step throws when the meter is offline or _active is already True, so it has to
            ' come before _active is set.
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalCanNotInitConnection)
            Return False
        End If

        '->execute background compensation (command does this automatically for now)

        If Not ExecuteBackgroundCompensation(profile0) Then Return False

        '->check the linearization set
        If cfg.ConfigLinParameters Is Nothing Then
            ' Without linearization parameters no session can be built, so the device is
            ' disconnected before returning.
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalMeasurementParametersMissing)
            Return False
        End If

        '->IF there is a valid kV set (or there is one prepared), setup everything:
        If _internalkVSet Is Nothing OrElse _internalkVSet.ID < 1 Then
            ' A kV set must have been chosen through kVCoefficientSet and must have an ID of 1 or
            ' more; otherwise the device is disconnected and Start returns False.
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalMeasurementParametersMissing)
            Return False

        End If

        'put in the current kV profile into the sessionprofile (if we had one, otherwise, just undefined '0'
        profile0.kVProfileID = _internalkVSet.ID

        ' Becomes the session's MaxMeasurementEndPendingTime: 1.0 by default, and 3.0 when the kV
        ' set's modality is RadFlu.
        maxEndPendingTime = 1.0

        If _internalkVSet.ModalityType = KVParameters.Modalities.RadFlu Then
            maxEndPendingTime = 3.0
        End If

        '->start a session
        TmpSession = Nothing

        Dim sflags As DoseSession.SessionDebugFlags

        Try
            'Start the session to establish the module session in the current context
            sflags = DoseSession.SessionDebugFlags.NoFlags
            ' The session combines the device object, module info, the adjusted profile, the
            ' chosen kV set and the linearization parameters. Any exception while building or
            ' configuring it disconnects the device and makes Start return False.
            TmpSession = New DoseSession(_parent.MagicMax, cfg.ConfigModuleInfo, _
                                        profile0, _internalkVSet, _
                                        cfg.ConfigLinParameters, sflags)
            TmpSession.MeasRingTimeSpan = 300
            TmpSession.ApplicationPriorityClass = DoseSession.PriorityClasses.AboveNormalPriorityClass

            TmpSession.EnableTimeFilterOnPulsedMeasurements = True
            TmpSession.RateCalculationBase = DoseSession.RateCalculationBases.BaseTriggerDose
            TmpSession.TimePostFilter = DoseSession.TimePostFilters.TimePostFilterDose
            TmpSession.MaxMeasurementEndPendingTime = maxEndPendingTime
            ' Raw data goes to the given file only when recording survived the file name check at
            ' the top.
            If recordRawData Then
                TmpSession.SetDebugSaveRawData(rawDataFileName)
            End If

        Catch ex As Exception
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Return False
        End Try

        startAttempts = 0
        Dim isStarted As Boolean = False

        ' Makes up to three start attempts with no delay between them. A negative return or an
        ' exception counts as a failure, so two failures followed by a success on the third try
        ' still go ahead, and three failures disconnect.
        Do
            Try
                'Start command must not be executed too soon, after last SetKV call, (CyriVan V1.91 or later, MagicMaxDriver V2.53 or later).
                isStarted = TmpSession.Start() >= 0
            Catch ex As Exception
                isStarted = False
            End Try
            startAttempts += 1
        Loop While startAttempts < 3 And isStarted = False

        If Not isStarted Then
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Return False
        End If


        ' This polls every 50 ms for up to 3.5 s until the session loop leaves LoopInactive. On a
        ' timeout the start still proceeds.
        Dim t0 As Integer = Environment.TickCount

        Do While TmpSession.LoopState = DoseSession.LoopStates.LoopInactive And (Environment.TickCount - t0) < 3500
            Thread.Sleep(50)
        Loop
        MMTickCount = Environment.TickCount - t0

        'Change the environment to show a measurement
        _active = True
        ' The local mode is reset to Triggered without writing to the session, so the TriggerMode
        ' setter now treats Triggered as current and ignores a request for it.
        _triggerMode = TriggerModes.Triggered

        'Sleep 500 ms
        Thread.Sleep(500)


        ' The profile and session are published only after the session loop is running. The
        ' watchdog reads CurrentSession when it starts, so both must be set before the thread
        ' below is started.
        _parent.CurrentProfile = profile0


        _parent.CurrentSession = TmpSession

        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.ReadyToMeasure)

        'Initialize the watchdog thread to react on new measurements in the session
        _watchDogKill = False
        ' The kill flag was cleared just above. A flag left True by the last StopWatchDogThread
        ' would make the new loop exit without polling.
        _watchDog = New Thread(AddressOf WatchDogThread)
        _watchDog.Priority = ThreadPriority.Normal
        _watchDog.Start()

        ' Raised after the watchdog is already running, so MeasurementNew can arrive on the
        ' watchdog thread before or while WentOnline handlers run.
        RaiseEvent WentOnline(Me)

        Return True

#End Region

    End Function
#End Region

#Region "Pause and Resume"
    ''' <summary>
    ''' Can not pause a nonrunning session
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Pause()

        ' Pausing needs an online meter, an active measurement and a current session. Each missing
        ' condition throws the same plain Exception rather than a MultiMeterException.
        If _parent.State.OnlineState <> State.OnlineStates.Online Then
            Throw New Exception("Can not pause a non running session!")
        End If

        If _active = False Then
            Throw New Exception("Can not pause a non running session!")
        End If

        If _parent.CurrentSession Is Nothing Then
            Throw New Exception("Can not pause a non running session!")
        End If

        Try
            _parent.CurrentSession.Pause()
        Catch ex As Exception
            Throw New Exception("Could not pause measurement", ex)
        End Try

        ' The watchdog keeps running while paused, and if it reports new measurements it sets the
        ' state to Measuring or ReadyToMeasure again.
        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.Paused)
        RaiseEvent Paused(Me)
    End Sub
    ''' <summary>
    ''' Can not Resume a nonrunning session
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResumeFromPause()

        ' There are no state checks here. With no current session the NullReferenceException is
        ' wrapped in the same "Could not resume measurement" exception as a session failure.
        Try
            _parent.CurrentSession.Resume()
        Catch ex As Exception
            Throw New Exception("Could not resume measurement", ex)
        End Try

        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.ReadyToMeasure)
        RaiseEvent Resumed(Me)

    End Sub
#End Region

#Region "Background Compensation execution and low level operations"
    ''' <summary>
    ''' Throws when the meter is offline or a measurement is active. It returns False when the
    ''' low-level command fails, and True otherwise. The state shows ExecutingBC at the Wait level
    ''' while the command runs.
    ''' </summary>
    Public Function ExecuteBackgroundCompensation(ByVal profile As SessionProfile) As Boolean

        If _parent.State.OnlineState <> State.OnlineStates.Online Then
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalCanNotExecuteBC)
            Throw New MultiMeter.MultiMeterException("Need to be online for BC")
        End If

        If _active Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotExecuteBC)
            Throw New MultiMeter.MultiMeterException("Session needs to be offline for BC")
        End If

        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Wait, State.States.ExecutingBC)

        Try
            SendExecuteLowLevelBCCommand(profile)
        Catch ex As Exception
            ' When SendExecuteLowLevelBCCommand has already set a Critical state, such as
            ' CriticalBCTooHigh, that more specific state is kept instead of being overwritten.
            If _parent.State.ErrorLevel <> State.ErrorLevels.Critical Then
                _parent.Connection.Disconnect()
                _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalCanNotExecuteBC)
            End If
            Return False
        End Try
        Return True
    End Function


    Private Sub SendExecuteLowLevelBCCommand(ByVal profile As SessionProfile)
        ' The queue is flushed before the command. Throwing on low-level errors is switched off so
        ' errors can be read back from LastLowLevelErrorCode, and it is switched on again only
        ' after both error checks pass.
        _parent.MagicMax.USBQueueFlush()
        _parent.MagicMax.ThrowOnLowLevelError = False

        'Get the exclusion Map (bit 0 to bit 4 each represent one channel
        'bit 4: ch4 disabled, bit 3, /ch3 disabled, 2: ch2 disabled, 1: ch1 disabled 0: ch0 disabled.
        Dim exclusionMap As Byte = CalculateBCExclusionMap(profile)
        ' 31 means all five channel bits are set (1+2+4+8+16), so every channel is excluded and
        ' the command is skipped entirely. The error code checks below still run in that case.
        If exclusionMap < 31 Then
            If Not _parent.MagicMax.CmdLowLevelBackComp(exclusionMap) Then
                Throw New MultiMeter.MultiMeterException("Low level background compensation failed!")
            End If
        End If

        ' The background error bit is tested first so that a background that is too high gets its
        ' own state; any other non-zero code is then reported as a general low-level error.
        If (_parent.MagicMax.LastLowLevelErrorCode And CyriVan.MagicMax.LowLevelErrors.BkgCompError) > 0 Then
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalBCTooHigh)
            Throw New MultiMeter.MultiMeterException("Background too high!")
        End If

        If _parent.MagicMax.LastLowLevelErrorCode <> 0 Then
            _parent.Connection.Disconnect()
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalLowLevelError)
            Throw New MultiMeter.MultiMeterException("Low level background compensation error!")
        End If
        _parent.MagicMax.ThrowOnLowLevelError = True

    End Sub
    ''' <summary>
    ''' Builds a five-bit mask of channels to leave out of background compensation. The first loop
    ''' sets bits from ChannelCount to 4 (with 4 channels it adds 16; with 5 it does not run). The
    ''' second loop adds the bit of each used channel whose sensor has IgnoreFirmwareBackComp set.
    ''' For example, 4 channels with channel 3's sensor flagged gives 16 + 8 = 24.
    ''' </summary>
    Private Function CalculateBCExclusionMap(ByVal profile As SessionProfile) As Byte
        Dim exclusionMap As Byte = 0

        '->calculate the disable BC bits, regarding to the session profile used:
        For dis As Integer = profile.ChannelCount To 4
            exclusionMap = exclusionMap + Math.Pow(2, dis)
        Next

        '->build what to disable regarding to defines in the config file:
        Dim cfgModuleInfo As ModuleInfo = _parent.ConfigStore.ConfigModuleInfo

        For chIndex As Integer = 0 To profile.ChannelCount - 1
            Dim sensorId As Integer = profile.SensorAssignment(chIndex)
            ' Math.Pow returns a Double, which is narrowed back into the Byte on each addition. No
            ' bit is added twice, because the two loops cover disjoint channel ranges.
            Dim channelSensor As CyriVan.Sensor = _parent.ConfigStore.ConfigModuleInfo.GetSensorByID(sensorId)

            If channelSensor.IgnoreFirmwareBackComp = True Then
                exclusionMap = exclusionMap + Math.Pow(2, chIndex)
            End If

        Next
        Return exclusionMap
    End Function


#End Region


#Region "Stop measurement"
    'The routine terminates the current session and stops the watchdog
    ''' <summary>
    ''' Stops a running measurement sssion. If there is no active measurement the
    ''' function is ignored and returns.
    ''' </summary>
    ''' <remarks>The function returns True, if the stop succeeded, False if it failed.</remarks>
    Public Function StopMeasuring() As Boolean

        ' Returns False and changes nothing when no measurement is active, there is no parent, or
        ' there is no session. If the session's Stop throws, this also returns False, and _active
        ' and the watchdog stay as they were.
        If _active = False Then Return False
        If _parent Is Nothing Then Return False
        If _parent.CurrentSession Is Nothing Then Return False

        'Stop the current session
        Try
            _parent.CurrentSession.Stop()
        Catch ex As Exception
            Return False
        End Try

        ' After a 200 ms pause the watchdog is stopped before the state changes, so a final
        ' watchdog pass cannot set Measuring or ReadyToMeasure after ConnectionEstablished.
        Thread.Sleep(200)
        StopWatchDogThread()
        If _parent.State IsNot Nothing Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.ConnectionEstablished)
        End If
        ' _active is cleared only after the watchdog has stopped. Because the kill flag is already
        ' set, the watchdog does not report this stop as a loop failure.
        _active = False    'Deaktiviert messung
        RaiseEvent WentOffline(Me)
        Return True

    End Function


#End Region

#Region "debug measuring tools"
    ''' <summary>
    ''' State check failures throw to the caller, because that check runs outside the Try; any
    ''' failure while building or starting the stream session returns False instead.
    ''' </summary>
    Public Function DebugMeasureStream(ByVal InputFile As String) As Boolean

        ThrowIfStateDoesNotFitMeasureStart()
        Try
            TryDebugMeasureStream(InputFile)
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Runs the same checks as Start, but every failure throws, nothing is disconnected, and
    ''' OnlineState stays Online even when the device is not online.
    ''' </summary>
    Private Sub ThrowIfStateDoesNotFitMeasureStart()

        If _parent.State.OnlineState <> State.OnlineStates.Online Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Throw New MultiMeter.MultiMeterException("Device is not online!")
        End If

        'Check state
        If _active Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Throw New MultiMeter.MultiMeterException("Measurement is already active!")
        End If

        'Check Modul
        If _parent.Configuration.Detector.Type <> Detector.DetectorTypes.MultiMeter And _
           _parent.Configuration.Detector.Type <> Detector.DetectorTypes.MammoMeter And _
           _parent.Configuration.Detector.Type <> Detector.DetectorTypes.RadMammoMeter Then

            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalModuleTypeNotSupported)
            Throw New MultiMeter.MultiMeterException("Device type does not fit")
        End If
    End Sub

    ''' <summary>
    ''' The order matters. The profile is adjusted and published before the waves are initialised,
    ''' the kV set comes from the current kVCoefficientSet, which must be assigned or its InternalID
    ''' read fails, and the file header then fixes the channel count and interval before the session
    ''' is built.
    ''' </summary>
    Private Sub TryDebugMeasureStream(ByVal inputFile As String)

        CheckLinParameters()

        Dim TmpSession As DoseSession
        Dim adjustedProfile As SessionProfile
        Dim sourceProfile As SessionProfile = FindSourceProfile()

        adjustedProfile = AdjustProfile(sourceProfile)
        _parent.CurrentProfile = adjustedProfile
        InitOnlineWaves()

        ' Unlike Start, a missing or unknown kV set ID falls back to the standard set instead of
        ' refusing to run.
        CheckAndSetkVSetSelection(kVCoefficientSet.InternalID)
        AdjustProfileToRawFile(adjustedProfile, inputFile)

        TmpSession = CreateRawDataDoseSession(adjustedProfile)
        _parent.CurrentSession = TmpSession

        ' A failed stream start throws a MultiMeterException, which DebugMeasureStream turns into
        ' False. At that point CurrentProfile and CurrentSession already point to the new objects.
        If TmpSession.StartStreamDebug(inputFile) = False Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Throw New MultiMeter.MultiMeterException()
        End If

        Dim ms0 As Integer = Environment.TickCount
        ' Waits up to 3.5 s, polling every 50 ms, for the session loop to leave LoopInactive, and
        ' goes on even on a timeout, as Start does.
        Do While TmpSession.LoopState = DoseSession.LoopStates.LoopInactive And (Environment.TickCount - ms0) < 3500
            Thread.Sleep(50)
        Loop
        Dim MMTickCount As Integer = Environment.TickCount - ms0

        'Change the environment to show a measurement
        _active = True

        'Sleep 500 ms
        Thread.Sleep(500)

        ' Unlike Start, this does not reset _triggerMode, so it keeps whatever mode the last live
        ' session used.
        _parent.CurrentProfile = adjustedProfile
        _parent.CurrentSession = TmpSession
        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.ReadyToMeasure)

        'Initialize the watchdog thread to react on new measurements in the session
        _watchDogKill = False
        _watchDog = New Thread(AddressOf WatchDogThread)
        _watchDog.Priority = ThreadPriority.Normal
        _watchDog.Start()

        RaiseEvent WentOnline(Me)

    End Sub

    ''' <summary>
    ''' Uses the same selection rule as Start, the first profile with UsePostKV, but throws a
    ''' ConfigurationException instead of returning False.
    ''' </summary>
    Private Function FindSourceProfile() As CyriVan.SessionProfile
        Dim cfg As ConfigurationStore = _parent.ConfigStore

        Dim potentialProfiles As Integer = cfg.ConfigSessionProfiles.Count
        Dim sourceProfile As SessionProfile = Nothing
        Dim tmpProfile As SessionProfile

        For i As Integer = 0 To potentialProfiles - 1
            tmpProfile = cfg.ConfigSessionProfiles.GetByListIndex(i)
            If tmpProfile.UsePostKV Then
                sourceProfile = tmpProfile
                Exit For
            End If
        Next

        If sourceProfile Is Nothing Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalModuleTypeNotSupported)
            Throw New ConfigurationException()
        End If

        Return sourceProfile

    End Function

    ''' <summary>
    ''' The state stays Online here, whereas Start disconnects and goes Offline for the same missing
    ''' parameters.
    ''' </summary>
    Private Sub CheckLinParameters()
        If _parent.ConfigStore.ConfigLinParameters Is Nothing Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalMeasurementParametersMissing)
            Throw New ConfigurationException()
        End If
    End Sub

    ''' <summary>
    ''' Differs from Start's setup in several ways. MaxStoreTime is 400 and auto store reset is off.
    ''' The ratio is always main over external (3/4), whatever the base units or InvertDoseRatio
    ''' say. No calibration is assigned to the sensors. Without an external sensor, ChannelCount
    ''' keeps the source profile's value for AdjustProfileToRawFile to reconcile.
    ''' </summary>
    Private Function AdjustProfile(ByVal srcProfile As SessionProfile) As SessionProfile
        Dim adjustedProfile As SessionProfile = srcProfile.Clone()

        With adjustedProfile
            .TimePostFilterMethod = SessionProfile.TimePostFilterMethods.PostFilterStandard
            .UseLinearizer = True
            .UseBackgroundCompensation = True
            .Intervall = _sampleInterval
            .MaxStoreTime = 400
            .RateBaseTime = SessionProfile.RateBaseTimes.RateBaseTimeSecond
            .UseAutoStoreReset = False
            .UsePulseTrigger = True
            .UseSensorThresholds = False
            .UseSensorUserFactors = False
            .UseTimePostFilter = True
            .TimePostFilterThreshold = 0.1
        End With
        If _externalSensors.Count > 0 Then
            With adjustedProfile
                .ChannelType(4) = SessionProfile.ChannelTypes.ChannelTypeDoseExternal
                .SensorAssignment(4) = _externalSensors(0).InternalID
                .RayQualityIndex(4) = _externalSensors(0).Calibrations.IndexOf(_externalSensorsCalibration(0))
                .ChannelCount = 5
                .UseQuotient = True
                .DividentChIndex = 3
                .DivisorChIndex = 4

            End With
        Else
            With adjustedProfile
                .ChannelType(4) = SessionProfile.ChannelTypes.ChannelTypeUnused
                .UseQuotient = False
            End With

        End If
        Return adjustedProfile
    End Function

    ''' <summary>
    ''' An ID below 1 selects the standard set, and so does an ID whose lookup throws; this path
    ''' therefore always ends with some kV set.
    ''' </summary>
    Private Sub CheckAndSetkVSetSelection(ByVal kVSetId As Integer)
        If kVSetId < 1 Then
            _internalkVSet = KVParameters.CreateStandardSet()
        Else
            Try
                _internalkVSet = _parent.ConfigStore.ConfigKVParameterList.GetByID(kVSetId)
            Catch ex As Exception
                _internalkVSet = KVParameters.CreateStandardSet()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Only the channel count and measure interval from the header are applied. With no external
    ''' sensor and a 4-channel file, the profile is set to 4 channels. Otherwise the file must match
    ''' the profile: with an external sensor the profile has 5, so a 5-channel file passes and a
    ''' 4-channel file throws.
    ''' </summary>
    Private Sub AdjustProfileToRawFile(ByVal adjustedProfile As SessionProfile, _
                                        ByVal inputFile As String)

        Dim channelCount As Integer = 0
        Dim measureInterval As Integer = 0
        Dim hasQuotient As Boolean = True
        Dim fileHeader As New DoseSession.DumpFileHeader

        If DoseSession.GetRawDebugFileHeader(inputFile, channelCount, measureInterval, _
                    hasQuotient, fileHeader) = False Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Throw New ConfigurationException("Can not read file")
        End If

        '->Adjust profile to the channel configuration in the file


        If _externalSensors.Count = 0 And channelCount = 4 Then
            adjustedProfile.ChannelCount = 4
        ElseIf channelCount <> adjustedProfile.ChannelCount Then
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Throw New Exception("Channel count mismatch!")
        End If

        '-> adjust the sample interval of the stored file
        adjustedProfile.Intervall = measureInterval

    End Sub

    ''' <summary>
    ''' Configures the session like Start does, except that there is no end pending time and no raw
    ''' data recording. A failure sets the Critical state and rethrows the original exception.
    ''' </summary>
    Private Function CreateRawDataDoseSession(ByVal profile As SessionProfile) As DoseSession
        Dim TmpSession As DoseSession

        Try
            'Start the session to establish the module session in the current context
            Dim sflags As DoseSession.SessionDebugFlags = DoseSession.SessionDebugFlags.NoFlags
            TmpSession = New DoseSession(_parent.MagicMax, _parent.ConfigStore.ConfigModuleInfo, _
                                        profile, _internalkVSet, _
                                        _parent.ConfigStore.ConfigLinParameters, sflags)
            TmpSession.MeasRingTimeSpan = 300
            TmpSession.ApplicationPriorityClass = DoseSession.PriorityClasses.AboveNormalPriorityClass

            TmpSession.EnableTimeFilterOnPulsedMeasurements = True
            TmpSession.RateCalculationBase = DoseSession.RateCalculationBases.BaseTriggerDose
            TmpSession.TimePostFilter = DoseSession.TimePostFilters.TimePostFilterDose
            Return TmpSession

        Catch ex As Exception

            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotStartMeasuring)
            Throw
        End Try

    End Function

    'The following three methods are just parted version of Start function.
    Public Function ConvertRawDataToDoseSession(ByVal rawDataFile As String) As CyriVan.DoseSession

        ' Builds the same debug session as TryDebugMeasureStream, but calls StartDebug, ignores
        ' its result, leaves _active False and starts no watchdog. The session is handed to the
        ' caller, who polls it directly, and exceptions reach the caller.
        Dim TmpSession As DoseSession

        'These are duplicated
        ThrowIfStateDoesNotFitMeasureStart()
        CheckLinParameters()
        Dim sourceProfile As SessionProfile = FindSourceProfile()
        Dim adjustedProfile As SessionProfile
        adjustedProfile = AdjustProfile(sourceProfile)
        _parent.CurrentProfile = adjustedProfile
        InitOnlineWaves()
        CheckAndSetkVSetSelection(kVCoefficientSet.InternalID)
        'And here, there is some adjustment needed
        AdjustProfileToRawFile(adjustedProfile, rawDataFile)
        TmpSession = CreateRawDataDoseSession(adjustedProfile)
        _parent.CurrentSession = TmpSession
        'And start the raw data session
        TmpSession.StartDebug(rawDataFile)

        Return TmpSession

    End Function

#End Region


#Region "Trigger mode switch"
    ''' <summary>
    ''' Determines whether the session is triggered and shows no measurement until a resonable 
    ''' dose rate is started, or if the session shows the background dose rate as well.
    ''' </summary>
    ''' <value>The trigger mode can be either TriggerModes.Triggered, or TriggerModes.FreeRun</value>
    ''' <returns>Returns the actual trigger behavior as a TriggerModes member</returns>
    ''' <remarks></remarks>
    Public Property TriggerMode() As TriggerModes
        Get
            Return _triggerMode
        End Get
        Set(ByVal value As TriggerModes)
            ' Setting the current value returns at once, even when nothing is measuring; any real
            ' change needs an active session.
            If _triggerMode = value Then Exit Property

            If _active = False Then Throw New MultiMeter.MultiMeterException("set trigger mode allowed only when measuring")
            If _parent Is Nothing Then Throw New MultiMeter.MultiMeterException("state error")
            If _parent.CurrentSession Is Nothing Then Throw New MultiMeter.MultiMeterException("state error")

            ' On failure the measurement is stopped, the Critical state is set and the exception
            ' is swallowed, so _triggerMode keeps its old value and the caller sees no exception.
            Try
                Dim tmode As CyriVan.Measurement.TriggerModes = CyriVan.Measurement.TriggerModes.TriggerActive
                If value = TriggerModes.FreeRun Then tmode = CyriVan.Measurement.TriggerModes.TriggerFreeRun
                _parent.CurrentSession.TriggerMode = tmode
                _triggerMode = value
            Catch ex As Exception
                StopMeasuring()
                _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotChangeTriggerMode)
            End Try

        End Set
    End Property
#End Region

#Region "kVCoefficient set selection property"

    Public Property kVCoefficientSet() As kVCoefficientSet
        Get
            Return _kVCoefficientSet
        End Get
        Set(ByVal value As kVCoefficientSet)
            SetKvCoefficientSet(value)
        End Set
    End Property


    'Read access and write operations
    Private Sub SetKvCoefficientSet(ByVal coeffSet As kVCoefficientSet)
        ' This guard uses the parent's state, not _active, so a change is allowed during an active
        ' session that is ReadyToMeasure between measurements.
        If _parent.State.State = State.States.Measuring Then
            Throw New MultiMeter.MultiMeterException("kV coefficient can not be set while measuring.")
        End If


        ' The set must be registered with the detector first; membership is tested with Contains
        ' on the detector's registered list.
        If Not _parent.Configuration.Detector._kVCoefficentSets.Contains(coeffSet) Then
            Throw New MultiMeter.MultiMeterException("It is not possible to set a coefficient set, that was not registered with the subsystem first.")
        End If

        ' The old values are kept so that both fields can be restored together if the running
        ' session rejects the new set.
        Dim oldConfCoeffSet As kVCoefficientSet = _kVCoefficientSet
        Dim oldInternalSet As KVParameters = _internalkVSet

        _kVCoefficientSet = coeffSet
        _internalkVSet = _parent.ConfigStore.ConfigKVParameterList.GetByID(coeffSet.InternalID)


        If _active Then
            If _parent.CurrentSession IsNot Nothing Then
                Dim success As Boolean = False
                Try
                    success = _parent.CurrentSession.SetNewkVCoeffSet(_internalkVSet)
                Catch ex As Exception
                    success = False
                End Try

                ' A rejected change is rolled back silently, with no exception or state change;
                ' callers can only see it by reading kVCoefficientSet back.
                If success = False Then
                    _kVCoefficientSet = oldConfCoeffSet
                    _internalkVSet = oldInternalSet
                End If
            End If
        End If
    End Sub

#End Region

#Region "Watchdog and measurement management"
    ''' <summary>
    ''' Pairs a native result with its converted Measurement and records whether New and Finished
    ''' have been raised, so each event fires at most once per measurement.
    ''' </summary>
    Private Class MeasurementMap
        Public NativeMeasurement As CyriVan.MeasurementResult
        Public ConnectorMeasurement As Measurement
        Public EventNewFired As Boolean
        Public EventClosedFired As Boolean
    End Class

    ''' <summary>
    ''' Runs until the kill flag is set, CurrentSession becomes Nothing or the session loop stops by
    ''' itself. It works on the session and result list captured at start, even if CurrentSession is
    ''' later replaced by another session.
    ''' </summary>
    Private Sub WatchDogThread()

        'Check conditions
        If _active = False Then Exit Sub
        If _parent Is Nothing Then Exit Sub
        If _parent.CurrentSession Is Nothing Then Exit Sub

        'variables:
        Dim TmpSession As DoseSession
        ' -1 means no measurement has been seen yet, so a first current index of 0 gives a
        ' distance of 1 and no missed measurements.
        Dim Lastindex As Integer = -1
        Dim currentMeasurementIndex As Integer
        Dim collMeas As MeasurementResultList

        TmpSession = _parent.CurrentSession
        _measurementMap = New List(Of MeasurementMap)
        Lastindex = -1

        collMeas = TmpSession.MeasurementResults
        _currentMeasurement = Nothing

        Do While _watchDogKill = False
            Thread.Sleep(_updateInterval)

            If _parent.CurrentSession Is Nothing Then Exit Sub

            'check whether loop is stopped:
            If _watchDogKill = False And _
               TmpSession.SessionState = DoseSession.SessionStates.SessionStop And _
               TmpSession.LoopState = DoseSession.LoopStates.LoopInactive Then
                ' A session that is stopped with an idle loop, without StopMeasuring, is
                ' treated as a failure. The connection is dropped, state goes Offline,
                ' MeasurementLoopFailure is raised and the thread ends. The kill flag is
                ' read again after the sleep, as StopMeasuring sets it while this sleeps.
                Try
                    _parent.CurrentSession.Stop()
                    _active = False
                    _parent.Connection.Disconnect()
                Catch ex As Exception
                End Try
                _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalMeasurementStopped)
                RaiseEvent MeasurementLoopFailure(Me)
                Exit Sub
            End If

            ' Update reports what changed since the last poll; ReqNone skips the pass entirely.
            Dim changeFlags As CyriVan.MeasurementResult.RequestStates = collMeas.Update()

            If changeFlags <> CyriVan.MeasurementResult.RequestStates.ReqNone Then

                Dim currentResult As MeasurementResult = collMeas.Current
                currentMeasurementIndex = currentResult.Index

                ' For example, with Lastindex 2 and a current index of 5 the distance is 3:
                ' indices 3 and 4 are handled as missed measurements below, and 5 as the current
                ' one.
                Dim measurementDistance As Integer = currentMeasurementIndex - Lastindex
                '# of new measurements: currentMeasurementIndex - LastIndex

                'Close off all non-finish measurements, which are not accounted by update...
                If measurementDistance > 0 Then
                    ' Once a newer index appears, every entry whose Finished event is still
                    ' pending gets a last conversion and Finished is raised for it, even if the
                    ' session never marked it completed.
                    For Each closeMeas As MeasurementMap In _measurementMap
                        If closeMeas.ConnectorMeasurement IsNot Nothing AndAlso _
                                closeMeas.EventClosedFired = False Then

                            If closeMeas.ConnectorMeasurement.Completed = False Then
                                MeasurementConverter.Convert(_parent, closeMeas.NativeMeasurement, closeMeas.ConnectorMeasurement)
                            End If
                            closeMeas.EventClosedFired = True
                            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.ReadyToMeasure)
                            RaiseEvent MeasurementFinished(Me, closeMeas.ConnectorMeasurement)
                        End If
                    Next


                    'Add new measurements (missed or old) if there are any available

                    For newIndex As Integer = Lastindex + 1 To currentMeasurementIndex - 1
                        ' Missed measurements are converted once and then get New and Finished
                        ' immediately, one after the other, with the state switching to Measuring
                        ' and back to ReadyToMeasure.
                        Dim measItem As New MeasurementMap, convertedMeas As New Measurement
                        Dim newNativeMeas As MeasurementResult = collMeas.GetAt(newIndex)
                        MeasurementConverter.Convert(_parent, newNativeMeas, convertedMeas)

                        With measItem
                            .ConnectorMeasurement = convertedMeas
                            .NativeMeasurement = newNativeMeas
                            .EventNewFired = True
                            .EventClosedFired = True
                        End With

                        _measurementMap.Add(measItem)
                        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.Measuring)
                        RaiseEvent MeasurementNew(Me, measItem.ConnectorMeasurement)
                        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.ReadyToMeasure)
                        RaiseEvent MeasurementFinished(Me, measItem.ConnectorMeasurement)
                    Next

                End If
                Lastindex = currentMeasurementIndex


                ' A ReqClosed change skips the current-measurement handling for this pass; the
                ' closed measurement is finished when the next index appears.
                Dim measurementClosed As Boolean = (changeFlags = CyriVan.MeasurementResult.RequestStates.ReqClosed)
                If measurementClosed = False Then

                    Dim cmo As MeasurementMap = Nothing

                    ' An entry is reused only when the list's last position equals the current
                    ' index. For example, a list with 3 entries covers indices 0 to 2, so index 3
                    ' gets a new entry and index 2 reuses the last one.
                    If _measurementMap.Count - 1 <> currentMeasurementIndex Then
                        cmo = New MeasurementMap

                        With cmo
                            .NativeMeasurement = currentResult
                            .ConnectorMeasurement = New Measurement
                            .EventNewFired = False
                            .EventClosedFired = False
                        End With
                        _measurementMap.Add(cmo)
                    Else
                        cmo = _measurementMap(_measurementMap.Count - 1)
                    End If

                    _currentMeasurement = cmo.ConnectorMeasurement


                    ' Conversion repeats on every pass until the converted measurement reports
                    ' Completed, and then stops, which freezes its values.
                    If cmo.ConnectorMeasurement.Completed = False Then
                        MeasurementConverter.Convert(_parent, cmo.NativeMeasurement, _currentMeasurement)
                    End If

                    If cmo.EventNewFired = False Then
                        cmo.EventNewFired = True
                        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.Measuring)
                        RaiseEvent MeasurementNew(Me, _currentMeasurement)
                    End If

                    ' Finished fires for the current measurement once its conversion reports
                    ' Completed, and only once.
                    If cmo.EventClosedFired = False And _currentMeasurement.Completed = True Then
                        cmo.EventClosedFired = True
                        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.ReadyToMeasure)
                        RaiseEvent MeasurementFinished(Me, _currentMeasurement)
                    End If

                    ' Update is raised only for changes reported as ReqCurrent and only until
                    ' Finished has been raised.
                    If changeFlags = CyriVan.MeasurementResult.RequestStates.ReqCurrent And cmo.EventClosedFired = False Then
                        RaiseEvent MeasurementUpdate(Me, _currentMeasurement)
                    End If

                End If

            End If

        Loop

    End Sub


    ''' <summary>
    ''' Sets the kill flag and waits up to 20 × 100 ms = 2 s for the thread to end on its own before
    ''' aborting it. With UpdateInterval near its 2000 ms limit, the thread may still be asleep when
    ''' the wait runs out.
    ''' </summary>
    Private Sub StopWatchDogThread()
        If _watchDog Is Nothing Then Exit Sub
        If _watchDog.IsAlive = False Then Exit Sub
        Dim wdtc As Integer = 0
        _watchDogKill = True

        'Try to stop the thread for two seconds
        Do
            wdtc += 1
            Thread.Sleep(100)
        Loop While wdtc < 20 And _watchDog.IsAlive = True

        'Kill the thread
        If _watchDog.IsAlive Then
            _watchDog.Abort()
            Thread.Sleep(100)
        End If
    End Sub

#End Region

#Region "Get the online waves and implement a trigger to show"
    ''' <summary>
    ''' Returns Nothing unless more than 10 output samples and a window longer than 0.5 are
    ''' requested, a measurement is active and the current result has a raw measurement with a valid
    ''' wave link and a positive CurrentIndex.
    ''' </summary>
    Public Function GetOnlineWaves(ByVal OutputSampleCount As Long, ByVal TimeWindowWidth As Double) As List(Of Waveform)

        If OutputSampleCount <= 10 Then Return Nothing
        If TimeWindowWidth <= 0.5 Then Return Nothing

        Try
            If _parent IsNot Nothing Then
                ' A missing parent also leads to the empty set, because the checks are skipped and
                ' control falls through to EmptySet.
                If _parent.CurrentSession Is Nothing Then GoTo EmptySet
                If _parent.CurrentSession.MeasurementResults Is Nothing Then GoTo EmptySet
                If _parent.CurrentSession.MeasurementResults.Current Is Nothing Then GoTo EmptySet
                If _parent.CurrentSession.MeasurementResults.Current.RawMeasurement IsNot Nothing Then GoTo Proceed
            End If
EmptySet:
            Return Nothing
Proceed:
        Catch ex As NullReferenceException
            Return Nothing
        End Try

        If _active = False Then Return Nothing
        If _parent.CurrentSession Is Nothing Then Return Nothing
        Dim TmpSession As DoseSession = _parent.CurrentSession
        Dim tmpMeasurement As MeasurementResult
        Dim currentMeasurement As CyriVan.Measurement

        tmpMeasurement = TmpSession.MeasurementResults.Current
        currentMeasurement = tmpMeasurement.RawMeasurement
        Dim sessionStore As DataStore = TmpSession.SessionDataStore

        'Perfom a check of the wave link
        If currentMeasurement.ValidWaveLink = False Then
            Return Nothing
        End If
        If currentMeasurement.CurrentIndex <= 0 Then
            Return Nothing
        End If

        'If measurement is a different one, reset the max value and store the currently rendered measurement
        If _lastRenderedMeasurement IsNot _currentMeasurement Then
            For Each w As Waveform In _onlineWaves
                w.ValueMax = 0.0F
            Next
        End If
        _lastRenderedMeasurement = _currentMeasurement

        Dim interval As Double = _parent.CurrentProfile.Intervall / 1000000.0
        Dim MeasStart As Long = currentMeasurement.StartIndex
        Dim MeasEnd As Long = currentMeasurement.CurrentIndex
        ' The span counts samples inclusively. For example, StartIndex 1000 and CurrentIndex 1999
        ' give 1000 samples, which at a 0.000125 step is 0.125.
        Dim MeasSpan As Long = MeasEnd - currentMeasurement.StartIndex + 1
        Dim MeasTimeSpan As Double = MeasSpan * interval

        ' For example, a window width of 2.0 at a 0.000125 step covers 16000 source samples.
        Dim SourceWindowSize As Long = CLng(TimeWindowWidth / interval)


        'if the measurement length is only one measurement point, or less, this wont make sense
        If MeasSpan < 3 Then Return Nothing
        If SourceWindowSize < 3 Then Return Nothing


        Dim WavBeginIndex As Long = MeasStart
        Dim WavEndIndex As Long = MeasEnd

        Dim TimeWindowFactor As Double = OutputSampleCount / TimeWindowWidth * MeasTimeSpan

        ' A measurement longer than the window shows only its newest samples. For example, indices
        ' 1000 to 40999 (5.0 long) with a 16000-sample window start at 24999, while a shorter
        ' measurement is shown from its start.
        If MeasTimeSpan >= TimeWindowWidth Then
            WavEndIndex = MeasEnd
            WavBeginIndex = WavEndIndex - SourceWindowSize
            TimeWindowFactor = OutputSampleCount
        End If

        If WavBeginIndex < 0 Then WavBeginIndex = 0

        'Compile the output list
        Dim WavBeginTime As Double = WavBeginIndex * interval
        Dim WavEndTime As Double = WavEndIndex * interval
        ' Begin time is the begin index times the step. EndTime below is begin time plus the
        ' window width, so a short measurement leaves the rest of the window empty.
        Dim output As New List(Of Waveform)


#Region "Extract Channel 0 and copy it to Channel 3 as first output"

        ' The output order matches _onlineWaves: main wave first, then the external wave only when
        ' an external sensor exists. This lets xi index both lists.
        Dim mainWaveform As New Waveform
        With mainWaveform
            .SourceChannel = _onlineWaves(0).SourceChannel
            .WaveformType = _onlineWaves(0).WaveformType
        End With
        output.Add(mainWaveform)

        If _externalSensors.Count > 0 Then
            Dim extWaveform As New Waveform
            With extWaveform
                .SourceChannel = _onlineWaves(1).SourceChannel
                .WaveformType = _onlineWaves(1).WaveformType
            End With
            output.Add(extWaveform)
        End If


        Dim ChIndex As Integer
        Dim ChannelIndex4Raw As Integer
        Dim ConversionFactor As Double
        For xi As Integer = 0 To output.Count - 1
            Dim wave As Waveform = output(xi)
            With wave
                .StartTime = WavBeginTime
                .EndTime = WavBeginTime + TimeWindowWidth
                .SampleInterval = TimeWindowWidth / OutputSampleCount
                .Duration = TimeWindowWidth

            End With


            ' The cached array is reused when its length matches. InitOnlineWaves makes
            ' 901-element arrays, so a request for 901 samples writes into them directly.
            Dim waveArray As Single() = _onlineWaves(xi).WaveArray
            If waveArray Is Nothing OrElse waveArray.Count <> OutputSampleCount Then
                waveArray = New Single(OutputSampleCount - 1) {}
            End If

            'Copy source array into target arrray.
            'dz = (z1-z0)/(t1-t0)
            ChIndex = 3 + xi
            ' The main channel is 3 and the external channel is 4. The data store column read for
            ' each is one higher, 4 and 5.
            ChannelIndex4Raw = ChIndex + 1

            ConversionFactor = MeasurementConverter.GetChannelConversionFactor(ChIndex, _parent, tmpMeasurement)

            ' For example, 16000 source samples over 800 output samples gives a step of 20 source
            ' samples per output point.
            Dim sourceIndexStep As Double = SourceWindowSize / OutputSampleCount

            ' Each output sample is the change between scaled stored values one step apart, not
            ' the stored value itself. The first read sets the starting point for that change.
            Dim prevValue As Double = 0.0
            Dim currValue As Double
            Dim deltaValue As Double


            Try
                prevValue = sessionStore.ReadValue(WavBeginIndex, ChannelIndex4Raw) * ConversionFactor
            Catch ex As Exception
                Throw ex
            End Try

            'should be just hardware error, no need for absolutely perfect
            Dim outputIndex As Long = 0
            Dim sourceIndexPointForward As Double
            ' CLng rounds each fractional source position to the nearest index. A measurement
            ' shorter than the window produces fewer points than OutputSampleCount, and the rest
            ' is zeroed further down.
            For sourceIndexPointForward = WavBeginIndex + sourceIndexStep To WavEndIndex Step sourceIndexStep
                If sourceIndexPointForward > WavEndIndex Then
                    waveArray(outputIndex) = 0.0
                Else
                    currValue = sessionStore.ReadValue(CLng(sourceIndexPointForward), ChannelIndex4Raw) * ConversionFactor
                    deltaValue = currValue - prevValue
                    waveArray(outputIndex) = CSng(deltaValue)
                    prevValue = currValue
                End If

                outputIndex += 1
            Next

            ' The peaks of this call are merged into the running peaks held in _onlineWaves, so
            ' the display scale only widens until a new measurement resets ValueMax.
            wave.ValueMax = waveArray.Max
            wave.ValueMin = waveArray.Min

            If wave.ValueMax < _onlineWaves(xi).ValueMax Then
                wave.ValueMax = _onlineWaves(xi).ValueMax
            Else
                _onlineWaves(xi).ValueMax = wave.ValueMax
            End If

            If wave.ValueMin > _onlineWaves(xi).ValueMin Then
                wave.ValueMin = _onlineWaves(xi).ValueMin
            Else
                _onlineWaves(xi).ValueMin = wave.ValueMin
            End If

            wave.WaveArray = waveArray
            ' The returned array and the cached one are the same object, so an array returned
            ' earlier is overwritten by the next call with the same OutputSampleCount.
            _onlineWaves(xi).WaveArray = waveArray

            ' Clears entries that this call did not write, so a reused array from a longer earlier
            ' measurement keeps no stale values.
            Dim positiveBufferSize As Long = wave.WaveArray.Length - 1
            For i2 As Long = outputIndex To positiveBufferSize
                wave.WaveArray(i2) = 0.0
            Next
        Next
#End Region

        Return output

    End Function

    ''' <summary>
    ''' Discards the cached arrays and peaks and creates one 901-element dose-rate wave for the main
    ''' channel, plus one for the first external channel when external sensors are set.
    ''' </summary>
    Public Sub InitOnlineWaves()
        _onlineWaves = New List(Of Waveform)

        'Prepare the waves
        Dim mainWave As New Waveform

        With mainWave
            .WaveformType = Waveform.WaveformTypes.DoseRate
            .SourceChannel = Waveform.SourceChannels.Multi
            .WaveArray = New Single(900) {}
        End With

        _onlineWaves.Add(mainWave)

        If _externalSensors.Count > 0 Then
            Dim externalWave As New Waveform
            With externalWave
                .WaveformType = Waveform.WaveformTypes.DoseRate
                .SourceChannel = Waveform.SourceChannels.External1
                .WaveArray = New Single(900) {}
            End With
            _onlineWaves.Add(externalWave)
        End If

    End Sub

#End Region

    Public Property TriggerSensitivity() As MultiMeterConnector.TriggerSensitivity
        Get
            Return _triggerSensitivity
        End Get
        Set(ByVal value As MultiMeterConnector.TriggerSensitivity)
            ' The session change runs before the field is stored. Outside a measurement it throws
            ' and the field keeps its old value, but after a failure inside the session the
            ' measurement is stopped and the new value is still stored.
            SetTriggerSensitivity(value)
            _triggerSensitivity = value
        End Set
    End Property

    Private Sub SetTriggerSensitivity(ByVal value As MultiMeterConnector.TriggerSensitivity)

        If _active = False Then Throw New MultiMeter.MultiMeterException("not allowed when not measuring")
        If _parent Is Nothing Then Throw New MultiMeter.MultiMeterException("state error")
        If _parent.CurrentSession Is Nothing Then Throw New MultiMeter.MultiMeterException("state error")

        Try
            ' Normal restores the session's own trigger level; any other value overrides it with
            ' this fixed level of 10.
            Dim lowSensitivityTriggerLevel As Integer = 10
            'Check which level currently is active and change it accordingly
            If value = MultiMeterConnector.TriggerSensitivity.Normal Then
                _parent.CurrentSession.RestoreTriggerLevel()
            Else
                _parent.CurrentSession.SetOverrideTriggerLevel(lowSensitivityTriggerLevel)
            End If
        Catch ex As Exception
            StopMeasuring()
            _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Critical, State.States.CriticalCanNotChangeTriggerMode)
        End Try
    End Sub

End Class
