Imports System.Threading
Imports System.Windows.Threading
Imports MultiMeterConnector

''' <summary>
''' The program's demo meter: a managed engine with no device. While started it produces
''' exposures one after the other (New, several Changed, then Changed and Finished), each a
''' connector measurement computed here and run through the same MeasurementConverter as a real
''' one. Events are raised on the Dispatcher's thread.
''' </summary>
Public Class MultiMeterSimEngine
    Implements IRapiDoseEngine

    Public Event Connected(ByVal MultiMeterEngine As IRapiDoseEngine) Implements IRapiDoseEngine.Connected
    Public Event Disconnected(ByVal MultiMeterEngine As IRapiDoseEngine) Implements IRapiDoseEngine.Disconnected
    Public Event NewMeasurement(ByVal MyMeasurement As Measurement) Implements IRapiDoseEngine.NewMeasurement
    Public Event MeasurementChanged(ByVal MyMeasurement As Measurement) Implements IRapiDoseEngine.MeasurementChanged
    Public Event MeasurementFinished(ByVal MyMeasurement As Measurement) Implements IRapiDoseEngine.MeasurementFinished
    Public Event StateChanged(ByVal state As State) Implements IRapiDoseEngine.StateChanged
    Public Event OnlineStateChanged(ByVal State As IRapiDoseEngine.States) Implements IRapiDoseEngine.OnlineStateChanged

    ' Exposure timing in milliseconds: each lasts ExposureTime plus up to two more update steps.
    Public Const UpdateTime As Integer = 100
    ''' <summary>
    ''' With these values an exposure takes four update steps (at 100, 200, 300 and 400 ms), and the
    ''' pause between exposures is 300 \ 100 = 3 sleeps.
    ''' </summary>
    Public Const ExposureTime As Integer = 400
    Public Const PauseTime As Integer = 300
    ''' <summary>
    ''' Seconds between wave samples, so a 0.4 s reading holds 400 samples.
    ''' </summary>
    Private Const SampleInterval As Double = 0.001

    Private ReadOnly _dispatcher As Dispatcher
    ''' <summary>
    ''' SetState replaces this object rather than changing it, and GetStates hands out whichever one
    ''' is current.
    ''' </summary>
    Private _state As New State(State.OnlineStates.Offline, State.ErrorLevels.OK, State.States.Offline)
    Private _thread As Thread
    ''' <summary>
    ''' StopMeasurement sets this on the caller's thread. The loop reads it at each step and at each
    ''' pause sleep, so a stop is noticed within one UpdateTime.
    ''' </summary>
    Private _stopRequested As Boolean
    ''' <summary>
    ''' Counts exposures across starts and picks each exposure's kV and pulse count, so a stop and
    ''' restart continues the series rather than repeating it.
    ''' </summary>
    Private _exposureCount As Integer

    Public Sub New(ByVal dispatcher As Dispatcher)
        _dispatcher = dispatcher
    End Sub

    Public ReadOnly Property MeasurementIsActive() As Boolean Implements IRapiDoseEngine.MeasurementIsActive
        Get
            Return _thread IsNot Nothing AndAlso _thread.IsAlive
        End Get
    End Property

    Public Function GetStates() As State Implements IRapiDoseEngine.GetStates
        Return _state
    End Function

    Public Function Connect() As Boolean Implements IRapiDoseEngine.Connect
        ' The demo meter always connects. Going Online also posts OnlineStateChanged when the
        ' state was Offline.
        SetState(State.OnlineStates.Online, State.States.ReadyToMeasure)
        Post(Sub() RaiseEvent Connected(Me))
        Return True
    End Function

    Public Sub Disconnect() Implements IRapiDoseEngine.Disconnect
        ' Waits for the loop before going Offline, so the loop's last SetState to ReadyToMeasure
        ' cannot come after the Offline one.
        StopMeasurement()
        SetState(State.OnlineStates.Offline, State.States.Offline)
        Post(Sub() RaiseEvent Disconnected(Me))
    End Sub

    Public Sub StartMeasurement() Implements IRapiDoseEngine.StartMeasurement
        If MeasurementIsActive Then Exit Sub
        ' Starting without a connection connects first, which raises Connected.
        If _state.OnlineState <> State.OnlineStates.Online Then Connect()
        _stopRequested = False
        ' A background thread does not keep the process alive if Dispose is never called.
        _thread = New Thread(AddressOf ExposureLoop) With {.IsBackground = True}
        _thread.Start()
    End Sub

    Public Sub StopMeasurement() Implements IRapiDoseEngine.StopMeasurement
        _stopRequested = True
        ' Join blocks the caller until the loop ends. Post uses BeginInvoke, which does not wait,
        ' so joining from the dispatcher thread cannot stall the loop; the events the loop posted
        ' run after this returns.
        If _thread IsNot Nothing Then _thread.Join()
    End Sub

    Public Sub ConfigureExternalSensors(ByVal Sensors As List(Of Sensor), ByVal Calibrations As Dictionary(Of String, Sensor.Calibration), ByVal InvertDoseRatio As Boolean) Implements IRapiDoseEngine.ConfigureExternalSensors
        ' The demo meter has no external channels.
    End Sub

    <Obsolete()>
    Public Function Update(ByRef CurrentMeasurement As Measurement, ByVal CurrentOnlineState As IRapiDoseEngine.OnlineStates) As Boolean Implements IRapiDoseEngine.Update
        Return False
    End Function

    Public Sub Dispose() Implements IRapiDoseEngine.Dispose
        StopMeasurement()
    End Sub

    Private Sub Post(ByVal action As Action)
        _dispatcher.BeginInvoke(DispatcherPriority.Normal, action)
    End Sub

    Private Sub SetState(ByVal online As State.OnlineStates, ByVal detail As State.States)
        Dim wasOnline = _state.OnlineState
        ' Each lambda captures its own newState, so every StateChanged carries the state of its
        ' own call, even if _state is replaced again before it runs.
        Dim newState As New State(online, State.ErrorLevels.OK, detail)
        _state = newState
        Post(Sub() RaiseEvent StateChanged(newState))
        If wasOnline <> online Then
            ' The connector's and the interface's online enums are matched by name.
            Dim mapped = CType([Enum].Parse(GetType(IRapiDoseEngine.States), online.ToString()), IRapiDoseEngine.States)
            Post(Sub() RaiseEvent OnlineStateChanged(mapped))
        End If
    End Sub

    ''' <summary>
    ''' One exposure after the other until stopped; a stop ends the current exposure early.
    ''' </summary>
    Private Sub ExposureLoop()
        Do Until _stopRequested
            _exposureCount += 1
            ' Each exposure differs a little: 60 to 100 kV, 2 to 4 pulses.
            Dim kV As Double = 60 + 10 * (_exposureCount Mod 5)
            Dim rate As Double = 0.000002 * kV * kV          ' Gy/s
            Dim pulses As Integer = 2 + _exposureCount Mod 3
            Dim startTime As Date = Now
            ' Converted on the dispatcher's thread, one fresh reading a step, in order.
            Dim m As New Measurement(Version.GetMultiMeterVersionInfos)
            SetState(State.OnlineStates.Online, State.States.Measuring)
            Dim elapsed As Integer = 0
            Do
                Thread.Sleep(UpdateTime)
                elapsed += UpdateTime
                ' A stop ends the exposure at the next step, which is then sent as completed with
                ' the shorter duration.
                Dim done = elapsed >= ExposureTime OrElse _stopRequested
                ' A fresh connector measurement each step means a posted conversion never sees a
                ' later step's values.
                Dim source As New MultiMeterConnector.Measurement
                Fill(source, startTime, elapsed / 1000.0, kV, rate, pulses, done)
                ' True only on the 100 ms step, so NewMeasurement is raised once, before the first
                ' MeasurementChanged.
                Dim first = elapsed = UpdateTime
                Post(Sub()
                         MeasurementConverter.Convert(source, m)
                         If first Then RaiseEvent NewMeasurement(m)
                         RaiseEvent MeasurementChanged(m)
                         If done Then RaiseEvent MeasurementFinished(m)
                     End Sub)
                If done Then Exit Do
            Loop
            ' Returns to ReadyToMeasure for the pause. After a stop this still runs before the
            ' loop exits.
            SetState(State.OnlineStates.Online, State.States.ReadyToMeasure)
            For i = 1 To PauseTime \ UpdateTime
                If _stopRequested Then Exit For
                Thread.Sleep(UpdateTime)
            Next
        Loop
    End Sub

    Private Shared Sub SetResult(ByVal item As MultiMeterConnector.Measurement.ResultItem, ByVal value As Object, ByVal digits As Integer)
        item.Active = True
        item.IsValid = True
        item.Changed = True
        item.SignificantDigitCount = digits
        item.Value = value
    End Sub

    ''' <summary>
    ''' The exposure's values after duration seconds: the dose grows with the rate, the kV
    ''' values follow the set kV, and the waves and pulses cover the time so far.
    ''' </summary>
    Private Shared Sub Fill(ByVal m As MultiMeterConnector.Measurement, ByVal startTime As Date, ByVal duration As Double, ByVal kV As Double, ByVal rate As Double, ByVal pulses As Integer, ByVal completed As Boolean)
        ' At the first exposure's last step, a duration of 0.4 gives 400 samples and pulseLength =
        ' 400 \ 3 = 133. A sample is on while i Mod 133 < 99, because * binds before \ (399 \ 4).
        Dim samples As Integer = CInt(duration / SampleInterval)
        Dim pulseLength As Integer = samples \ pulses
        Dim doseRate(samples - 1) As Single, kVWave(samples - 1) As Single
        ' Each pulse is on for its first three quarters, so the dose is 3/4 of rate * duration.
        For i = 0 To samples - 1
            Dim isOn = (i Mod pulseLength) < pulseLength * 3 \ 4
            doseRate(i) = CSng(If(isOn, rate, 0))
            kVWave(i) = CSng(If(isOn, kV, 0))
        Next
        ' For example, 0.0098 × 0.4 × 0.75 = 0.00294 Gy. Rate below is then dose / duration = 0.75
        ' × rate, the mean over on and off time, while OnlineRate keeps the full rate.
        Dim dose As Double = rate * duration * 0.75
        m.Completed = completed
        m.Pulsed = True
        ' SetResult marks each item active, valid and changed on every step, not only when its
        ' value moved.
        SetResult(m.StartTime, startTime, 0)
        SetResult(m.Duration, duration, 4)
        SetResult(m.InternalDoseChannel.Dose, dose, 4)
        SetResult(m.InternalDoseChannel.Rate, dose / duration, 4)
        SetResult(m.InternalDoseChannel.OnlineRate, rate, 4)
        m.ValidkVValues = True
        m.ValidkVWave = True
        SetResult(m.kVp, kV, 3)
        SetResult(m.AvekV, kV * 0.98, 3)
        SetResult(m.PPV, kV * 0.99, 3)
        SetResult(m.HVL, kV / 30.0, 3)
        SetResult(m.Filtration, 2.5, 2)
        m.Pulses.PulseCount = pulses
        m.PulseSections.Clear()
        ' Pulse p spans its own on part and gets an equal share of the dose. With 133 samples per
        ' pulse, pulse 1 covers indexes 133 to 232 and starts at 0.133 s.
        For p = 0 To pulses - 1
            m.PulseSections.Add(New MultiMeterConnector.Measurement.DosePulse With {
                .PulseIndex = p, .WaveStartIndex = p * pulseLength, .WaveStopIndex = p * pulseLength + pulseLength * 3 \ 4,
                .StartTime = p * pulseLength * SampleInterval, .Duration = pulseLength * 0.75 * SampleInterval,
                .EndTime = (p + 0.75) * pulseLength * SampleInterval, .MainSensorDose = dose / pulses, .MainSensorRate = rate})
        Next
        m.Waves.Clear()
        m.Waves.Add(Wave(Waveform.WaveformTypes.DoseRate, doseRate))
        m.Waves.Add(Wave(Waveform.WaveformTypes.kV, kVWave))
    End Sub

    Private Shared Function Wave(ByVal type As Waveform.WaveformTypes, ByVal data() As Single) As Waveform
        ' Duration counts all samples, while EndTime is the time of the last one: 400 samples give
        ' 0.4 s and 0.399 s. Fill is only called with a duration of at least 0.1 s, so data is
        ' never empty for Min and Max.
        Return New Waveform With {.WaveformType = type, .SourceChannel = Waveform.SourceChannels.Multi,
            .SampleInterval = SampleInterval, .StartTime = 0, .Duration = data.Length * SampleInterval,
            .EndTime = (data.Length - 1) * SampleInterval, .WaveArray = data, .ValueMin = data.Min(), .ValueMax = data.Max()}
    End Function

End Class
