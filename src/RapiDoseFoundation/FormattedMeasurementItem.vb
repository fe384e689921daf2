''' <summary>
''' Links a formatted display item to its source MeasurementItem and unit text parts, and reports
''' the source's sensor name, or an empty string when the item or its sensor is missing.
''' </summary>
Public Class FormattedMeasurementItem
  Inherits FormattedSimpleMeasurementItem


#Region "Properties"

  Public Property BaseItem() As MeasurementItem

  Public BaseUnit As String
  Public UnitPrefix As String
  Public UnitPostfix As String

  Public Overrides ReadOnly Property SensorName() As String
    Get
      If Me.BaseItem Is Nothing Then
        Return ""
      End If
      If Me.BaseItem.Sensor Is Nothing Then
        Return ""
      End If
      Return Me.BaseItem.Sensor.Name
    End Get
  End Property


#End Region

End Class
