''' <summary>
''' A stretch of a measurement's waves: sample indices and times in seconds, with the item type and
''' base unit it is drawn under (time-trigger sections are TimeTrigger in Gray).
''' </summary>
Public Class Section
    Public StartWaveIndex As Long
    Public StopWaveIndex As Long
    Public StartTime As Double
    Public EndTime As Double
    Public Duration As Double
    Public BaseUnit As MeasurementItem.BaseUnits = MeasurementItem.BaseUnits.None
    Public ItemType As Measurement.ItemTypes = Measurement.ItemTypes.None
End Class

''' <summary>
''' One dose pulse: its section, whether it is typical, and the dose and dose rate of the main
''' and the optional sensor.
''' </summary>
Public Class PulseSection
    Inherits Section

    Public IsTypical As Boolean
    Public MainSensorDose As Double
    Public MainSensorDoseRate As Double
    Public OptionalSensorDose As Double
    Public OptionalSensorRate As Double
    Public PulseIndex As Long

    Public Sub New()
        Me.BaseUnit = MeasurementItem.BaseUnits.Gray
        Me.ItemType = Measurement.ItemTypes.PulseSection
    End Sub
End Class
