Imports System.Windows.Threading

''' <summary>
''' The engine over the USB multimeter: drives a MultiMeterConnector.MultiMeter and hands each
''' device measurement on as one RapiDose Measurement. The connector raises its events on its
''' watchdog thread; every engine event is raised on the Dispatcher's thread.
''' </summary>
Public Class MultiMeterEngine
    Implements IRapiDoseEngine, IMultiMeterEngine

    Public Event Connected(ByVal MultiMeterEngine As IRapiDoseEngine) Implements IRapiDoseEngine.Connected
    Public Event Disconnected(ByVal MultiMeterEngine As IRapiDoseEngine) Implements IRapiDoseEngine.Disconnected
    Public Event NewMeasurement(ByVal MyMeasurement As Measurement) Implements IRapiDoseEngine.NewMeasurement
    Public Event MeasurementChanged(ByVal MyMeasurement As Measurement) Implements IRapiDoseEngine.MeasurementChanged
    Public Event MeasurementFinished(ByVal MyMeasurement As Measurement) Implements IRapiDoseEngine.MeasurementFinished
    Public Event StateChanged(ByVal state As MultiMeterConnector.State) Implements IRapiDoseEngine.StateChanged
    Public Event OnlineStateChanged(ByVal State As IRapiDoseEngine.States) Implements IRapiDoseEngine.OnlineStateChanged

    ''' <summary>
    ''' Every engine event goes through this dispatcher by way of Post. Handlers therefore run on
    ''' its thread, whichever thread the connector raised the source event on.
    ''' </summary>
    Private ReadOnly _dispatcher As Dispatcher
    Private ReadOnly _multiMeter As New MultiMeterConnector.MultiMeter
    Private WithEvents _measure As MultiMeterConnector.Measure
    Private WithEvents _state As MultiMeterConnector.State
    ' connector measurement -> the RapiDose measurement made from it; touched on the dispatcher thread only
    Private ReadOnly _measurements As New Dictionary(Of MultiMeterConnector.Measurement, Measurement)
    ''' <summary>
    ''' Holds the last connector online state seen. _state_Changed compares against it so that
    ''' OnlineStateChanged is posted only on a real change, while StateChanged is posted on every
    ''' change.
    ''' </summary>
    Private _lastOnlineState As MultiMeterConnector.State.OnlineStates

    Public Sub New(ByVal dispatcher As Dispatcher)
        _dispatcher = dispatcher
        _measure = _multiMeter.Measure
        _state = _multiMeter.State
        ' Seeding from the current state means the first Changed maps an online state only if it
        ' differs from the state at construction.
        _lastOnlineState = _state.OnlineState
        ' Looks for the meter once, so the state reads Offline (or no detector) before the first
        ' connect: the GUI's start button connects only from Offline.
        _multiMeter.Connection.Detect()
    End Sub

    Public ReadOnly Property MultiMeter() As MultiMeterConnector.MultiMeter Implements IMultiMeterEngine.MultiMeter
        Get
            Return _multiMeter
        End Get
    End Property

    Public ReadOnly Property MeasurementIsActive() As Boolean Implements IRapiDoseEngine.MeasurementIsActive
        Get
            Return _multiMeter.Measure.Active
        End Get
    End Property

    Public Function GetStates() As MultiMeterConnector.State Implements IRapiDoseEngine.GetStates
        Return _multiMeter.State
    End Function

    Public Function Connect() As Boolean Implements IRapiDoseEngine.Connect
        ' Detect runs again on each connect. If it finds nothing (a count of zero or below),
        ' OrElse short-circuits, Connection.Connect is never tried and no event is posted.
        If _multiMeter.Connection.Detect() <= 0 OrElse Not _multiMeter.Connection.Connect() Then Return False
        ' Configuration.Sensors is filled by now: EngineConnector reads it in its Connected handler.
        Post(Sub() RaiseEvent Connected(Me))
        Return True
    End Function

    Public Sub Disconnect() Implements IRapiDoseEngine.Disconnect
        ' The running measurement is stopped before the connection is closed. Disconnected is
        ' posted only when Connection.Disconnect reports success.
        If _multiMeter.Measure.Active Then _multiMeter.Measure.StopMeasuring()
        If _multiMeter.Connection.Disconnect() Then Post(Sub() RaiseEvent Disconnected(Me))
    End Sub

    Public Sub StartMeasurement() Implements IRapiDoseEngine.StartMeasurement
        _multiMeter.Measure.Start()
    End Sub

    Public Sub StopMeasurement() Implements IRapiDoseEngine.StopMeasurement
        _multiMeter.Measure.StopMeasuring()
    End Sub

    Public Sub ConfigureExternalSensors(ByVal Sensors As List(Of MultiMeterConnector.Sensor), ByVal Calibrations As Dictionary(Of String, MultiMeterConnector.Sensor.Calibration), ByVal InvertDoseRatio As Boolean) Implements IRapiDoseEngine.ConfigureExternalSensors
        With _multiMeter.Measure
            ' Both lists are cleared first, so each call replaces the previous set rather than
            ' adding to it. They are filled in step, so calibration n belongs to channel n.
            .ExternalChannels.Clear()
            .ExternalChannelCalibration.Clear()
            For Each sen In Sensors
                ' The null sensor means "no external sensor": it gets no channel.
                If sen = MultiMeterConnector.Sensor.GetNullSensor() Then Continue For
                .ExternalChannels.Add(sen)
                ' A calibration given for the sensor's serial wins; otherwise the sensor keeps its
                ' current one.
                .ExternalChannelCalibration.Add(If(Calibrations.ContainsKey(sen.Serial), Calibrations(sen.Serial), sen.CurrentCalibration))
            Next
            .InvertDoseRatio = InvertDoseRatio
        End With
    End Sub

    <Obsolete()>
    Public Function Update(ByRef CurrentMeasurement As Measurement, ByVal CurrentOnlineState As IRapiDoseEngine.OnlineStates) As Boolean Implements IRapiDoseEngine.Update
        ' It always returns False and leaves both arguments as they are.
        Return False
    End Function

    Public Sub Dispose() Implements IRapiDoseEngine.Dispose
        ' Uses the same order as Disconnect, but posts no Disconnected event before the connector
        ' is disposed.
        If _multiMeter.Measure.Active Then _multiMeter.Measure.StopMeasuring()
        _multiMeter.Connection.Disconnect()
        _multiMeter.Dispose()
    End Sub

    Private Sub Post(ByVal action As Action)
        ' BeginInvoke returns at once. Actions posted at the same priority run in the order
        ' posted, so a measurement's New, Update and Finished reach listeners in that order.
        _dispatcher.BeginInvoke(DispatcherPriority.Normal, action)
    End Sub

    Private Sub _state_Changed(ByVal sender As Object) Handles _state.Changed
        ' The comparison and the write to _lastOnlineState run on the connector's thread; only the
        ' raising of events moves to the dispatcher.
        Dim state = CType(sender, MultiMeterConnector.State)
        Dim onlineState = state.OnlineState
        Post(Sub() RaiseEvent StateChanged(state))
        If onlineState = _lastOnlineState Then Exit Sub
        _lastOnlineState = onlineState
        ' The connector's online states have other numbers than the interface's: map them by name.
        Dim mapped As IRapiDoseEngine.States
        ' If the connector's name has no match in IRapiDoseEngine.States, no OnlineStateChanged is
        ' posted, although _lastOnlineState has already moved on.
        If [Enum].TryParse(onlineState.ToString(), mapped) Then Post(Sub() RaiseEvent OnlineStateChanged(mapped))
    End Sub

    Private Sub _measure_MeasurementNew(ByVal sender As MultiMeterConnector.Measure, ByVal e As MultiMeterConnector.Measurement) Handles _measure.MeasurementNew
        Post(Sub()
                 Dim m As Measurement = Nothing
                 ' Convert starts from Nothing here. The object it leaves in m is the one stored
                 ' and handed to listeners.
                 MeasurementConverter.Convert(e, m)
                 _measurements(e) = m
                 RaiseEvent NewMeasurement(m)
             End Sub)
    End Sub

    Private Sub _measure_MeasurementUpdate(ByVal sender As MultiMeterConnector.Measure, ByVal e As MultiMeterConnector.Measurement) Handles _measure.MeasurementUpdate
        Post(Sub()
                 Dim m As Measurement = Nothing
                 ' Updates for a connector measurement with no entry, one whose New this engine
                 ' never handled, are dropped.
                 If Not _measurements.TryGetValue(e, m) Then Exit Sub
                 MeasurementConverter.Convert(e, m)
                 RaiseEvent MeasurementChanged(m)
             End Sub)
    End Sub

    Private Sub _measure_MeasurementFinished(ByVal sender As MultiMeterConnector.Measure, ByVal e As MultiMeterConnector.Measurement) Handles _measure.MeasurementFinished
        Post(Sub()
                 Dim m As Measurement = Nothing
                 If Not _measurements.TryGetValue(e, m) Then Exit Sub
                 ' Removing the entry keeps the dictionary to unfinished measurements only. A
                 ' later update for the same measurement then finds nothing.
                 _measurements.Remove(e)
                 MeasurementConverter.Convert(e, m)
                 ' Changed is raised before Finished, so listeners of either event see the final
                 ' values.
                 RaiseEvent MeasurementChanged(m)
                 RaiseEvent MeasurementFinished(m)
             End Sub)
    End Sub

End Class
