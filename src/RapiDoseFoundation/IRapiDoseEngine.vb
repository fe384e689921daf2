''' <summary>
''' Declares the engine contract for connecting to a meter, starting and stopping measurements, and
''' configuring external sensors with calibrations keyed by string. Connection, measurement and
''' state changes are reported through events, and queries give whether a measurement is active and
''' the current connector state. OnlineStates and Update are marked Obsolete, and States repeats the
''' same Online and Offline values. Dispose is a plain Sub, not IDisposable.
''' </summary>
Public Interface IRapiDoseEngine

#Region "Types"

  <Obsolete()>
  Enum OnlineStates As Integer
    Online = 0
    Offline = 1
  End Enum

  Enum States As Integer
    Online = 0
    Offline = 1
  End Enum

#End Region

#Region "Events"

  Event Connected(ByVal MultiMeterEngine As IRapiDoseEngine)
  Event Disconnected(ByVal MultiMeterEngine As IRapiDoseEngine)
  Event NewMeasurement(ByVal MyMeasurement As Measurement)
  Event MeasurementChanged(ByVal MyMeasurement As Measurement)
  Event MeasurementFinished(ByVal MyMeasurement As Measurement)
  Event StateChanged(ByVal state As MultiMeterConnector.State)
  Event OnlineStateChanged(ByVal State As States)

#End Region

#Region "Commands"

  <Obsolete()>
  Function Update(ByRef CurrentMeasurement As Measurement, ByVal CurrentOnlineState As OnlineStates) As Boolean
  Function Connect() As Boolean
  Sub Disconnect()
  Sub StartMeasurement()
  Sub StopMeasurement()
  Sub Dispose()
  Sub ConfigureExternalSensors(ByVal Sensors As List(Of MultiMeterConnector.Sensor), ByVal Calibrations As Dictionary(Of String, MultiMeterConnector.Sensor.Calibration), ByVal InvertDoseRatio As Boolean)

#End Region

#Region "Queries"

  ReadOnly Property MeasurementIsActive() As Boolean
  Function GetStates() As MultiMeterConnector.State

#End Region

End Interface
