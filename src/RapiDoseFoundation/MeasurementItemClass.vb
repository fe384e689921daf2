' Holds one measured value with its unit, display precision and status flags, plus a record of the
' detector and sensors behind a measurement. MeasurementItem keeps its reading as an untyped
' Object, so callers must know what the item's ItemType puts there. The seven-argument constructor
' and Init set all fields and mark the item changed. Clone copies an item and also marks the copy
' changed. MeasurementConfiguration only groups plain data and has no behaviour.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.ComponentModel

Public Class MeasurementItem
    Implements ICloneable

    Public Enum BaseUnits
        Gray
        Second
        Meter
        Candela
        Ampere
        Count
        Volt
        None
        Hertz
        ScopeVolt
    End Enum

    ''' <summary>
    ''' Kept as Object so any numeric or other reading can be stored; no conversion or range check
    ''' happens on set.
    ''' </summary>
    Private _Value As Object 'in measure units
    ''' <summary>
    ''' Set to True by the full constructor, Init and Clone. The two shorter constructors leave it
    ''' False.
    ''' </summary>
    Public IsChanged As Boolean = False
    Public BaseUnit As BaseUnits = BaseUnits.None
    Public SignificantDigitCount As Integer
    Public IsTimeBased As Boolean
    Public IsValid As Boolean = True
    Public IsActive As Boolean = False
    Public ItemType As Measurement.ItemTypes = Measurement.ItemTypes.None

    ' additional info
    <XmlIgnore()> Public Sensor As SensorDescription = Nothing

    Public Property Value() As Object
        Get
            Return _Value
        End Get

        Set(ByVal value As Object)
            _Value = value
        End Set

    End Property

    Public ReadOnly Property SensorIndex As Integer
        Get
            Return 0
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets only ItemType and Value. IsChanged, IsValid and IsActive keep their field defaults
    ''' (False, True, False).
    ''' </summary>
    Public Sub New(ByVal MyItemType As Measurement.ItemTypes, Optional ByVal Value As Object = Nothing)
        Me.ItemType = MyItemType
        Me.Value = Value
    End Sub

    ''' <summary>
    ''' A value in its base unit, for formatting; flags stay at their defaults.
    ''' </summary>
    Public Sub New(ByVal MyItemType As Measurement.ItemTypes, ByVal Value As Object, ByVal BaseUnit As BaseUnits, Optional ByVal SignificantDigitCount As Integer = 0)
        ' Chains to the two-argument constructor first, so BaseUnit and SignificantDigitCount are
        ' applied after ItemType and Value. IsChanged stays False.
        Me.New(MyItemType, Value)
        Me.BaseUnit = BaseUnit
        Me.SignificantDigitCount = SignificantDigitCount
    End Sub

    Public Sub New(ByVal MyItemType As Measurement.ItemTypes, _
                   ByVal Value As Object, _
                   ByVal BaseUnit As BaseUnits, _
                   ByVal SignificantDigitCount As Integer, _
                   ByVal IsTimeBased As Boolean, _
                   ByVal IsValid As Boolean, _
                   ByVal IsActive As Boolean)

        Me.ItemType = MyItemType

        With Me
            .Value = Value
            .BaseUnit = BaseUnit
            .SignificantDigitCount = SignificantDigitCount
            .IsTimeBased = IsTimeBased
            .IsValid = IsValid
            .IsActive = IsActive
            .IsChanged = True
        End With
    End Sub

    ''' <summary>
    ''' Re-initialises an existing item like the seven-argument constructor, but leaves ItemType and
    ''' Sensor untouched.
    ''' </summary>
    Public Sub Init(ByVal Value As Object, _
                   ByVal BaseUnit As BaseUnits, _
                   ByVal SignificantDigitCount As Integer, _
                   ByVal IsTimeBased As Boolean, _
                   ByVal IsValid As Boolean, _
                   ByVal IsActive As Boolean)

        With Me
            .Value = Value
            .BaseUnit = BaseUnit
            .SignificantDigitCount = SignificantDigitCount
            .IsTimeBased = IsTimeBased
            .IsValid = IsValid
            .IsActive = IsActive
            .IsChanged = True
        End With
    End Sub

    <OnSerialized()> _
    Friend Sub OnSerializedMethod(ByVal context As StreamingContext)
    End Sub

    <OnDeserialized()> _
    Friend Sub OnDeserializedMethod(ByVal context As StreamingContext)
    End Sub

    ''' <summary>
    ''' Shallow copy: Value and Sensor are assigned, so a reference-type Value or Sensor object is
    ''' shared between original and copy.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Dim copy As New MeasurementItem

        With copy
            .BaseUnit = Me.BaseUnit
            .IsActive = Me.IsActive
            ' Always True on the copy, whatever the source's flag was.
            .IsChanged = True
            .IsTimeBased = Me.IsTimeBased
            .IsValid = Me.IsValid
            .ItemType = Me.ItemType
            .Sensor = Me.Sensor
            .SignificantDigitCount = Me.SignificantDigitCount
            .Value = Me.Value

        End With

        Return copy
    End Function
End Class


''' <summary>
''' Data holder for identifying the detector and its two sensor slots. Fields are public and have no
''' defaults beyond Nothing or zero.
''' </summary>
Public Class MeasurementConfiguration

    Public Class DetectorInfo
        Public FirmwareVersion As String
        Public Name As String
        Public Serial As String
        Public ConfigID As String

        Public Enum DetectorTypes
            DoseMeter
            MultiMeter
            kVMeter
            OEMMeter
            MammoMeter
            RadMammoMeter
        End Enum

        Public Type As DetectorTypes
        Public CalibrationDate As Date
        Public CalibrationCRC As String
    End Class

    Public Class SensorInfo
        Public Name As String
        Public Serial As String
        Public BaseUnit As String
        Public Calibration As String
    End Class

    Public Detector As DetectorInfo
    Public MultiDoseSensor As SensorInfo
    Public OptionalSensor As SensorInfo

End Class
