' Holds display data for one measurement result: unit, colors, validity flags, the result text,
' and labels that MeasurementFormatter builds from the item type. SensorName is the only
' overridable member. Derived items supply it so the combined labels can put the sensor in front.
Option Strict On

Public Class FormattedSimpleMeasurementItem

#Region "Properties"

  Public Property BaseUnitEnum() As MeasurementItem.BaseUnits = MeasurementItem.BaseUnits.None

  Public Property ScaledValue() As String

  Public Property BackColor() As System.Windows.Media.Color = System.Windows.Media.Colors.White

  Public Property ForeColor() As System.Windows.Media.Color = System.Windows.Media.Colors.Black

  Public Property IsValid() As Boolean

  Public Property IsActive() As Boolean

  Public Property ItemType() As Measurement.ItemTypes = Measurement.ItemTypes.None

  Public Property Unit() As String

  Public Property Result() As String

  Public ReadOnly Property ValidResult() As String
    Get
      ' Uses And, not AndAlso, so both flags are read. The result text appears only when the item
      ' is both active and valid, otherwise an empty string.
      If Me.IsActive And Me.IsValid Then
        Return Me.Result
      Else
        Return ""
      End If
    End Get
  End Property

  Public ReadOnly Property LabelShort() As String
    Get
      Return MeasurementFormatter.LabelShort(Me.ItemType)
    End Get
  End Property

  Public ReadOnly Property LabelVeryShort() As String
    Get
      Return MeasurementFormatter.LabelVeryShort(Me.ItemType)
    End Get
  End Property

  Public ReadOnly Property LabelLong() As String
    Get
      Return MeasurementFormatter.LabelLong(Me.ItemType)
    End Get
  End Property

  Public ReadOnly Property LabelShortCombined() As String
    Get
      ' Whitespace-only names count as absent. Sensor "S1" with short label L gives "S1 L".
      If Me.SensorName IsNot Nothing AndAlso Me.SensorName.Trim <> "" Then
        Return Me.SensorName & " " & (MeasurementFormatter.LabelShort(Me.ItemType))
      Else
        Return Me.LabelShort
      End If
    End Get
  End Property

  Public ReadOnly Property LabelLongCombined() As String
    Get
      If Me.SensorName IsNot Nothing AndAlso Me.SensorName.Trim <> "" Then
        Return Me.SensorName & " " & (MeasurementFormatter.LabelLong(Me.ItemType))
      Else
        Return Me.LabelLong
      End If
    End Get
  End Property

  ''' <summary>
  ''' Base items have no sensor, so the combined labels fall back to the plain ones unless a
  ''' subclass overrides this.
  ''' </summary>
  Public Overridable ReadOnly Property SensorName() As String
    Get
      Return ""
    End Get
  End Property

#End Region

End Class
