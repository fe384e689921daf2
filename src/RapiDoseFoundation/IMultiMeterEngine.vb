''' <summary>
''' Declares a contract that exposes one read-only MultiMeterConnector.MultiMeter instance.
''' </summary>
Public Interface IMultiMeterEngine
  ReadOnly Property MultiMeter() As MultiMeterConnector.MultiMeter
End Interface
