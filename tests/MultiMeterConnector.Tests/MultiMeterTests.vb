Imports System.IO
Imports CyriVan
Imports MultiMeterConnector
Imports Xunit

''' <summary>
''' The connector's jobs against the stand-in meter (stubs/MagicMaxEngine), with a configuration
''' file and an exposure script written here and named by MAGICMAX_CONFIG / MAGICMAX_EXPOSURES.
''' </summary>
Public Class MultiMeterTests
    Implements IDisposable

    ''' <summary>
    ''' Created empty by GetTempFileName; the constructor writes the meter configuration into it and
    ''' points MAGICMAX_CONFIG at it.
    ''' </summary>
    Private ReadOnly _config As String = Path.GetTempFileName()
    ''' <summary>
    ''' Exposure script named by MAGICMAX_EXPOSURES; several tests overwrite it before connecting,
    ''' to script their own exposures, errors or none at all.
    ''' </summary>
    Private ReadOnly _script As String = Path.GetTempFileName()
    ''' <summary>
    ''' Stays empty unless a test writes to it: LogFileAndDisposal uses it as log file, the replay
    ''' tests as raw recording, and the no-device test needs it empty so that a simulated connection
    ''' from it fails.
    ''' </summary>
    Private ReadOnly _raw As String = Path.GetTempFileName()

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts from these file contents
    ''' and environment variables.
    ''' </summary>
    Public Sub New()
        ' Sections are read in file order: Sensors(0) is Multi, Sensors(1) the inactive kV diode
        ' with id 9, and Sensors(2) the Chamber; kVCoefficientSets(0) is RF Standard and (1) is RF
        ' High. In a1 the semicolon separates rows. With polynom 0 1 0 a scripted 70 kV is
        ' expected back as 70; with RF High's 0.5 1 0 it is expected as 70.5.
        File.WriteAllText(_config, "[module]
name = Sim
serial = SIM-7
type = 1
caldate = 2021-06-15
firmware = 3.12
firmwarecrc = 5A3C
bootcrc = 1F2E
[sensor]
id = 1
name = Multi
baseunit = 2
type = 1
rayqualities = RQR3:1e-8; RQR5:2e-8
standard = 1
[sensor]
id = 9
name = kV diode
type = 3
active = 0
rayqualities = kV:1
[sensor]
id = 2
name = Chamber
baseunit = 2
type = 2
rayqualities = RQR5:4e-8
[kv]
id = 1
name = RF Standard
standard = 1
anode = 3
filter = 4
polynom = 0 1 0
a1 = 1 0.5; 0.25 0
[kv]
id = 2
name = RF High
polynom = 0.5 1 0
[lin]
enabled = 1
[profile]
usepostkv = 1
channeltypes = 3 4 5 1
sensors = 9 9 9 1
rayqualities = 0 0 0 1
triggerchannel = 3
usetimepostfilter = 1")
        ' Dose is duration times rate3: 0.2 s at 0.01 gives 0.002, and 0.3 s at 0.02 gives 0.006,
        ' the values the two-exposure test expects.
        File.WriteAllText(_script, "exposure start=0.3 duration=0.2 kV=70 filtration=2.5 rate3=0.01
exposure start=4 duration=0.3 kV=81 filtration=3 rate3=0.02")
        ' These variables are process-wide and Dispose does not reset them; the next test's
        ' constructor overwrites both.
        Environment.SetEnvironmentVariable("MAGICMAX_CONFIG", _config)
        Environment.SetEnvironmentVariable("MAGICMAX_EXPOSURES", _script)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the device variable is cleared, so a "0" set by a no-device test does not hide the
        ' detector from the tests that follow.
        Environment.SetEnvironmentVariable("MAGICMAX_DEVICE", Nothing)
        For Each f In {_config, _script, _raw}
            File.Delete(f)
        Next
    End Sub

    ''' <summary>
    ''' Fails the test at once if Connect returns False, so callers can assume an established
    ''' connection.
    ''' </summary>
    Private Shared Function Connected() As MultiMeter
        Dim mm As New MultiMeter()
        Assert.True(mm.Connection.Connect())
        Return mm
    End Function

    ''' <summary>Runs one session until count measurements finished (20 s at most), then stops it.</summary>
    Private Shared Function Run(mm As MultiMeter, count As Integer, start As Func(Of Boolean)) As List(Of Measurement)
        Dim done As New List(Of Measurement)
        ' Subscribed before start() runs, so no finished measurement can be missed.
        AddHandler mm.Measure.MeasurementFinished, Sub(s, m) done.Add(m)
        Assert.True(start())
        ' TickCount is in milliseconds; polling every 100 ms, the loop gives up after 20000 ms and
        ' returns whatever finished, leaving a short list for the caller's assertions to catch.
        Dim t = Environment.TickCount
        Do While done.Count < count AndAlso Environment.TickCount - t < 20000
            Threading.Thread.Sleep(100)
        Loop
        ' Because the stop is asserted, the session must still be active when the loop ends.
        Assert.True(mm.Measure.StopMeasuring())
        Return done
    End Function

    ''' <summary>
    ''' Accepts ±3 %: for 0.002, any value from 0.00194 to 0.00206 passes.
    ''' </summary>
    Private Shared Sub Near(expected As Double, actual As Object)
        Assert.InRange(CDbl(actual), expected * 0.97, expected * 1.03)
    End Sub

    <Fact>
    Public Sub ConnectReadsDetectorSensorsAndkVSets()
        Using mm As New MultiMeter()
            ' Detect only counts detectors; the state stays Offline until Connect.
            Assert.Equal(1, mm.Connection.Detect())
            Assert.Equal(State.States.Offline, mm.State.State)
            Assert.True(mm.Connection.Connect())
            Assert.Equal(State.States.ConnectionEstablished, mm.State.State)
            Dim d = mm.Configuration.Detector
            Assert.Equal("SIM-7", d.Serial)
            Assert.Equal(Detector.DetectorTypes.MultiMeter, d.Type)
            ' firmware = 3.12 is split at the dot into major 3 and minor 12.
            Assert.Equal({3, 12}, {d.FirmwareMajorVersion, d.FirmwareMinorVersion})
            ' firmwarecrc is read as hexadecimal, so 5A3C gives the UShort &H5A3C.
            Assert.Equal(&H5A3CUS, d.FirmwareCRC)
            Assert.Equal(New Date(2021, 6, 15), d.CalibrationDate)
            Assert.True(d.RadFluAbility)
            Dim s = mm.Configuration.Sensors(0)
            Assert.Equal({"RQR3", "RQR5"}, s.Calibrations.Select(Function(c) c.Name))
            ' With standard = 1, the sensor's standard calibration is RQR5, its second ray
            ' quality, with factor 2e-8.
            Assert.Equal(2.0E-8, s.StandardCalibration.Factor)
            ' The section with active = 0 stays in the list but is marked hidden.
            Assert.True(mm.Configuration.Sensors(1).Hidden)
            ' A clone compares equal to its source with the = operator, while the null sensor
            ' compares unequal.
            Assert.True(DirectCast(s.Clone(), Sensor) = s)
            Assert.True(s <> Sensor.GetNullSensor())
            Assert.Equal(2, d.kVCoefficientSets.Count)
            ' The kv section with standard = 1 is selected for measuring as soon as the connection
            ' is made.
            Assert.Equal("RF Standard", mm.Measure.kVCoefficientSet.Name)
            Assert.True(mm.Connection.Disconnect())
            Assert.Equal(State.States.Offline, mm.State.State)
        End Using
    End Sub

    <Fact>
    Public Sub LogFileAndDisposal()
        Dim mm As New MultiMeter()
        ' The log file is set while logging is on; turning logging off before Dispose still leaves
        ' the START UP line in it.
        mm.LogEnabled = True
        mm.SetLogFile(_raw)
        mm.LogEnabled = False
        mm.Dispose()
        ' After Dispose, even reading Connection throws.
        Assert.Throws(Of MultiMeter.MultiMeterException)(Function() mm.Connection)
        Assert.Contains("START UP", File.ReadAllText(_raw))
    End Sub

    <Fact>
    Public Sub TwoExposuresGiveTwoFinishedMeasurements()
        Using mm = Connected()
            ' news counts MeasurementNew events, and online keeps the waves fetched at the last
            ' one.
            Dim news = 0, online As List(Of Waveform) = Nothing
            AddHandler mm.Measure.MeasurementNew, Sub(s, m)
                                                      news += 1
                                                      ' Fetched while the measurement has only just
                                                      ' started, yet its first wave must already hold data
                                                      ' with ValueMax above zero.
                                                      online = mm.Measure.GetOnlineWaves(100, 2.0)
                                                  End Sub
            Dim done = Run(mm, 2, Function() mm.Measure.Start())
            Assert.Equal(2, news)
            Assert.Equal(2, done.Count)
            Near(0.002, done(0).InternalDoseChannel.Dose.Value)
            Near(0.01, done(0).InternalDoseChannel.Rate.Value)
            Near(0.006, done(1).InternalDoseChannel.Dose.Value)
            ' RF Standard's polynomial 0 1 0 passes the scripted 70 and 81 kV through unchanged.
            Near(70, done(0).AvekV.Value)
            Near(81, done(1).AvekV.Value)
            Assert.Contains(done(1).Waves, Function(w) w.WaveformType = Waveform.WaveformTypes.kV)
            Assert.True(online(0).ValueMax > 0)
            ' Once Run has stopped the session, the meter is back to ConnectionEstablished and can
            ' disconnect.
            Assert.Equal(State.States.ConnectionEstablished, mm.State.State)
            Assert.True(mm.Connection.Disconnect())
        End Using
    End Sub

    <Fact>
    Public Sub ExternalChannelGivesItsDoseAndTheInvertedRatio()
        ' rate4 feeds the second channel: 0.2 s at 0.005 gives the external dose 0.001, against
        ' 0.002 internal, and with InvertDoseRatio the ratio is 0.001 / 0.002 = 0.5.
        File.WriteAllText(_script, "exposure start=0.3 duration=0.2 kV=70 rate3=0.01 rate4=0.005")
        Using mm = Connected()
            Dim chamber = mm.Configuration.Sensors(2)
            ' Channel and calibration go into separate lists in the same order; the Chamber's only
            ' calibration is RQR5.
            mm.Measure.ExternalChannels.Add(chamber)
            mm.Measure.ExternalChannelCalibration.Add(chamber.Calibrations(0))
            mm.Measure.InvertDoseRatio = True
            Dim m = Run(mm, 1, Function() mm.Measure.Start())(0)
            Near(0.001, m.ExternalDoseChannel1.Dose.Value)
            Near(0.5, m.DoseRatio.Value)
            Assert.Equal("Chamber", m.OptionalSensor.Name)
        End Using
    End Sub

    <Fact>
    Public Sub PauseTriggerModeResumeAndStop()
        ' With an empty script no exposure happens, so the session keeps running until it is
        ' stopped.
        File.WriteAllText(_script, "")
        Using mm = Connected()
            ' Before Start both setters throw; once the session runs, TriggerMode is accepted and
            ' passed on to the current session.
            Assert.Throws(Of MultiMeter.MultiMeterException)(Sub() mm.Measure.SampleInterval = 128)
            Assert.Throws(Of MultiMeter.MultiMeterException)(Sub() mm.Measure.TriggerMode = Measure.TriggerModes.FreeRun)
            Assert.True(mm.Measure.Start())
            mm.Measure.Pause()
            Assert.Equal(State.States.Paused, mm.State.State)
            Assert.Equal(DoseSession.SessionStates.SessionPaused, mm.CurrentSession.SessionState)
            ' Disconnect is refused while a session is paused.
            Assert.False(mm.Connection.Disconnect())
            mm.Measure.ResumeFromPause()
            Assert.Equal(DoseSession.SessionStates.SessionRun, mm.CurrentSession.SessionState)
            mm.Measure.TriggerMode = Measure.TriggerModes.FreeRun
            Assert.Equal(CyriVan.Measurement.TriggerModes.TriggerFreeRun, mm.CurrentSession.TriggerMode)
            Assert.True(mm.Measure.StopMeasuring())
            Assert.False(mm.Measure.Active)
            ' A second stop returns False because no session is active any more.
            Assert.False(mm.Measure.StopMeasuring())
            Assert.True(mm.Connection.Disconnect())
        End Using
    End Sub

    <Fact>
    Public Sub RawRecordingReplaysInAFreshConnectorWithItsBackgroundAndTheChosenkVSet()
        ' The background line gives channel 3 a background, which the replayed measurement must
        ' report as compensated.
        File.WriteAllText(_script, "exposure start=0.3 duration=0.2 kV=70 rate3=0.01
background ch3=20000")
        Using mm = Connected()
            ' Start(True, _raw) records the raw stream into _raw; this connector is disposed
            ' before the replay, so the second one learns everything from the file.
            Run(mm, 1, Function() mm.Measure.Start(True, _raw))
        End Using
        Using mm = Connected()
            ' Choosing RF High (polynom 0.5 1 0) before the replay turns the recorded 70 kV into
            ' 70.5, so the kV set is applied at replay rather than taken from the recording.
            mm.Measure.kVCoefficientSet = mm.Configuration.Detector.kVCoefficientSets(1)
            Dim done = Run(mm, 1, Function() mm.Measure.DebugMeasureStream(_raw))
            Near(0.002, done(0).InternalDoseChannel.Dose.Value)
            Assert.True(done(0).BackgroundCompensated)
            Near(70.5, done(0).AvekV.Value)
            Assert.Equal("RF High", done(0).kVCoefficientsSetName)
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectAfterAReplay()
        File.WriteAllText(_script, "exposure start=0.3 duration=0.2 kV=70 rate3=0.01")
        Using mm = Connected()
            Run(mm, 1, Function() mm.Measure.Start(True, _raw))
            ' Converting the recording while still connected must leave the connector able to
            ' disconnect.
            mm.Measure.ConvertRawDataToDoseSession(_raw)
            Assert.True(mm.Connection.Disconnect())
        End Using
    End Sub

    <Fact>
    Public Sub WithoutDeviceOnlyTheSimulatedConnectionGoesOnline()
        ' "0" makes the device report no detector; Dispose clears it again.
        Environment.SetEnvironmentVariable("MAGICMAX_DEVICE", "0")
        Using mm As New MultiMeter()
            Assert.Equal(0, mm.Connection.Detect())
            Assert.Equal(State.States.OfflineNoDetector, mm.State.State)
            Assert.False(mm.Connection.Connect())
            Assert.Equal(State.States.WarnNoDetector, mm.State.State)
            ' Start is refused on a failed connection and raises the state to
            ' CriticalCanNotStartMeasuring.
            Assert.False(mm.Measure.Start())
            Assert.Equal(State.States.CriticalCanNotStartMeasuring, mm.State.State)
            ' Simulating from the configuration file goes online without a device and loads the
            ' same detector and default kV set as a real connection.
            Assert.True(mm.Connection.SimulateConnection(_config))
            Assert.Equal(State.OnlineStates.Online, mm.State.OnlineState)
            Assert.Equal("SIM-7", mm.Configuration.Detector.Serial)
            Assert.Equal("RF Standard", mm.Measure.kVCoefficientSet.Name)
            Assert.True(mm.Connection.Disconnect())
            ' _raw is still empty in this test, so a simulation from it fails.
            Assert.False(mm.Connection.SimulateConnection(_raw))
            Assert.Equal(State.States.CriticalCanNotInitConnection, mm.State.State)
        End Using
    End Sub

    <Fact>
    Public Sub LowLevelErrorsRefuseConnectAndStart()
        ' A low-level error in the state makes Connect fail.
        File.WriteAllText(_script, "errors state=1")
        Using mm As New MultiMeter()
            Assert.False(mm.Connection.Connect())
            Assert.Equal(State.States.CriticalLowLevelVoltage, mm.State.State)
            ' The script is rewritten before the second Connect, which then sees the new error:
            ' back compensation 32768 still allows connecting but not starting.
            File.WriteAllText(_script, "errors backcomp=32768")
            Assert.True(mm.Connection.Connect())
            Assert.False(mm.Measure.Start())
            Assert.Equal(State.States.CriticalBCTooHigh, mm.State.State)
        End Using
    End Sub

    <Fact>
    Public Sub kVSetsConvertBothWaysAndLicensedCorrectionsMerge()
        Using mm = Connected()
            Dim flash = mm.Configuration.Detector.kVCoefficientSets(0)
            Dim native = KVParameters.CreateStandardSet()
            ' The flash set is written into a native standard KVParameters and converted back,
            ' which must give an equal set with identical a1 values.
            kVCoefficientsConverter.Convert(flash, native)
            Dim back = kVCoefficientsConverter.Convert(native)
            Assert.Equal(0, flash.Compare(flash, back))
            Assert.Equal(flash.a1.Cast(Of Double), back.a1.Cast(Of Double))
            ' a1 = 1 0.5; 0.25 0 puts 0.25 in row 1, column 0.
            Assert.Equal(0.25, back.a1(1, 0))
            Dim correction = flash.Clone()
            correction.Name = "Tube X"
            correction.DoseCorrectionFactor = 1.1
            ' The set is passed twice under the same name; the total of three sets (two from flash
            ' plus Tube X) shows that the second call replaces it rather than adding another.
            mm.Configuration.SetExternalCoefficientSets({correction})
            mm.Configuration.SetExternalCoefficientSets({correction})
            Dim merged = mm.Configuration.Detector.kVCoefficientSets.Single(Function(k) k.Name = "Tube X")
            ' The external set is marked user-defined and not standard, although the RF Standard
            ' set it was cloned from was standard.
            Assert.Equal(kVCoefficientSet.DefinitionSources.Userdefined, merged.DefinitionSource)
            Assert.Equal(1.1, merged.DoseCorrectionFactor)
            Assert.False(merged.StandardSet)
            Assert.Equal(3, mm.Configuration.Detector.kVCoefficientSets.Count)
        End Using
    End Sub
End Class
