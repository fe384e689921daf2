Imports System.IO
Imports System.Threading
Imports System.Windows.Threading
Imports Xunit

''' <summary>
''' The engines as the GUI's page drives them, their events received on this test's dispatcher.
''' The meter engine runs against the stand-in meter with its shipped configuration.
''' </summary>
Public Class EngineTests
    Implements IDisposable

    ''' <summary>
    ''' One exposure of 0.2 s at rate 0.01, so the finished dose is expected as 0.002.
    ''' </summary>
    Private ReadOnly _script As String = Path.GetTempFileName()
    ''' <summary>
    ''' Event names in arrival order, filled by the handlers.
    ''' </summary>
    Private ReadOnly _events As New List(Of String)
    Private ReadOnly _finished As New List(Of Measurement)
    ''' <summary>
    ''' Distinct thread ids of the measurement events; a single entry equal to the test thread shows
    ''' that all of them ran on the dispatcher.
    ''' </summary>
    Private ReadOnly _threads As New HashSet(Of Integer)

    Public Sub New()
        File.WriteAllText(_script, "exposure start=0.3 duration=0.2 kV=70 filtration=2.5 rate3=0.01")
        Environment.SetEnvironmentVariable("MAGICMAX_EXPOSURES", _script)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("MAGICMAX_DEVICE", Nothing)
        File.Delete(_script)
    End Sub

    Private Sub Listen(ByVal engine As IRapiDoseEngine)
        ' Connected is added directly rather than through Record, so its thread is not checked.
        AddHandler engine.Connected, Sub(e) _events.Add("Connected")
        AddHandler engine.NewMeasurement, Sub(m) Record("New")
        AddHandler engine.MeasurementChanged, Sub(m) Record("Changed")
        AddHandler engine.MeasurementFinished, Sub(m)
                                                   Record("Finished")
                                                   _finished.Add(m)
                                               End Sub
    End Sub

    Private Sub Record(ByVal name As String)
        _events.Add(name)
        _threads.Add(Thread.CurrentThread.ManagedThreadId)
    End Sub

    ''' <summary>
    ''' Runs the dispatcher until the condition holds or the time is up.
    ''' </summary>
    Private Shared Sub PumpUntil(ByVal done As Func(Of Boolean), ByVal seconds As Integer)
        ' Each pass posts a Background-priority callback that ends a nested frame, so PushFrame
        ' runs the queued items of higher priority, including the engine's events, and then
        ' returns. Without this, events posted to this thread's dispatcher would never run,
        ' because the test runs no message loop. The condition is checked before each pass, so if
        ' it already holds the method returns at once.
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until done() OrElse Now > limit
            Dim frame As New DispatcherFrame()
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub() frame.Continue = False))
            Dispatcher.PushFrame(frame)
            ' The short sleep gives the engine's thread time to work before the next pass.
            Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub MeterEngineHandsOnEachMeasurementOnTheDispatcherThread()
        Dim engine As New MultiMeterEngine(Dispatcher.CurrentDispatcher)
        Listen(engine)
        Assert.True(engine.Connect())
        Assert.Contains(engine.MultiMeter.Configuration.Sensors, Function(s) s.Name <> "")
        ' The GUI's order: EngineConnector's sensor list holds the null sensor ("no external sensor").
        engine.ConfigureExternalSensors(New List(Of MultiMeterConnector.Sensor) From {MultiMeterConnector.Sensor.GetNullSensor()}, New Dictionary(Of String, MultiMeterConnector.Sensor.Calibration), False)
        engine.StartMeasurement()
        Assert.True(engine.MeasurementIsActive)
        PumpUntil(Function() _finished.Count > 0, 20)
        engine.StopMeasurement()
        engine.Dispose()
        ' Only the first two and the last two events are checked, because the test does not fix
        ' how many Changed events come between them.
        Assert.Equal({"Connected", "New"}, _events.Take(2))
        Assert.Equal({"Changed", "Finished"}, _events.Skip(_events.Count - 2))
        Assert.Equal({Thread.CurrentThread.ManagedThreadId}, _threads)
        ' Compared to four decimal places.
        Assert.Equal(0.002, CDbl(_finished(0).InternalDoseChannelDose.Value), 4)
    End Sub

    <Fact>
    Public Sub MeterEngineWithoutDeviceDoesNotConnect()
        Environment.SetEnvironmentVariable("MAGICMAX_DEVICE", "0")
        Dim engine As New MultiMeterEngine(Dispatcher.CurrentDispatcher)
        Listen(engine)
        Assert.False(engine.Connect())
        Assert.Equal(MultiMeterConnector.State.States.OfflineNoDetector, engine.GetStates().State)
        ' Pumps for a full second so that any late event would arrive; none may.
        PumpUntil(Function() False, 1)
        Assert.Empty(_events)
    End Sub

    <Fact>
    Public Sub SimEngineMeasuresUntilStopped()
        Dim engine As New MultiMeterSimEngine(Dispatcher.CurrentDispatcher)
        Listen(engine)
        Assert.True(engine.Connect())
        engine.StartMeasurement()
        PumpUntil(Function() _finished.Count >= 2, 10)
        engine.StopMeasurement()
        ' Pumps once more after stopping, so events already queued run before the assertions.
        PumpUntil(Function() False, 1)
        Assert.Equal({"Connected", "New", "Changed"}, _events.Take(3))
        Assert.False(engine.MeasurementIsActive)
        ' Each exposure yields its own measurement object.
        Assert.NotEqual(_finished(0), _finished(1))
        For Each m In _finished.Take(2)
            Assert.True(CBool(m.Completed.Value))
            Assert.True(CDbl(m.InternalDoseChannelDose.Value) > 0)
            Assert.True(CDbl(m.kVp.Value) >= 60000)
            Assert.NotEmpty(m.Waves)
        Next
    End Sub
End Class
