' Keeps one display format per measurement item type and lets callers switch dose units and time
' bases for all of them at once. Every format is held twice: in a public field for direct access,
' and in the Items dictionary keyed by item type, which GetItemByType, the unit conversions and
' Clone use. The constructor builds all the field formats and then calls FieldsToItems, which
' copies the non-null fields into the dictionary by reflection. ItemsToFields copies the other way
' and runs whenever Items is assigned. Both sides refer to the same objects, so an edit to a
' format shows through either, but a format replaced on only one side needs the matching sync
' call.
Imports System.Collections.ObjectModel
Imports RapiDoseFoundation.Measurement

''' <summary>
''' Formatter for MeasurementData values
''' </summary>
Public Class MeasurementFormat
    Implements ICloneable

    ''' <summary>
    ''' Target units for DoseUnitConversion. Each value needs a case in both GetConversionFactor and
    ''' GetConversionUnitSymbol, or selecting it throws.
    ''' </summary>
    Public Enum ConversionUnits
        Gray = 0
        Röntgen = 1
        Rad = 2
    End Enum

    ''' <summary>
    ''' Returns the multiplier DoseUnitConversion writes into DisplayUnitFactor, with Gray as the
    ''' base at 1. For example, Rad gives 100. Any value outside the three cases, such as an integer
    ''' cast to this enum, throws ArgumentException.
    ''' </summary>
    Public Shared Function GetConversionFactor(ByVal TargetUnit As ConversionUnits) As Double
        Select Case TargetUnit
            Case ConversionUnits.Gray : Return 1
            Case ConversionUnits.Röntgen : Return 114.16
            Case ConversionUnits.Rad : Return 100
            Case Else : Throw New ArgumentException("TargetUnit not declared or no ConversionFactor defined.")
        End Select
    End Function
    ''' <summary>
    ''' Returns the unit text DoseUnitConversion writes into DisplayUnit. Gray maps to an empty
    ''' string, Röntgen to R and Rad to rd. Undeclared enum values throw, as in GetConversionFactor.
    ''' </summary>
    Public Shared Function GetConversionUnitSymbol(ByVal TargetUnit As ConversionUnits) As String
        Select Case TargetUnit
            Case ConversionUnits.Gray : Return ""
            Case ConversionUnits.Röntgen : Return "R"
            Case ConversionUnits.Rad : Return "rd"
            Case Else : Throw New ArgumentException("TargetUnit not declared or no ConversionUnitSymbol defined.")
        End Select
    End Function

    ''' <summary>
    ''' Each public field holds the format of one item type. FieldsToItems discovers the fields by
    ''' reflection, so a new public field that holds a MeasurementItemFormat joins Items
    ''' automatically. Its ItemType must not repeat one already used by another field.
    ''' </summary>
    Public Index As MeasurementItemFormat
    Public Completed As MeasurementItemFormat
    Public BackgroundCompensated As MeasurementItemFormat
    Public DurationFiltered As MeasurementItemFormat
    Public StartTime As MeasurementItemFormat
    Public Duration As MeasurementItemFormat
    Public InternalDoseChannelDose As MeasurementItemFormat
    Public InternalDoseChannelDoseRate As MeasurementItemFormat
    Public InternalDoseChannelOnlineRate As MeasurementItemFormat
    Public ExternalDoseChannelDose As MeasurementItemFormat
    Public ExternalDoseChannelDoseRate As MeasurementItemFormat
    Public ExternalDoseChannelOnlineRate As MeasurementItemFormat
    Public DoseRatio As MeasurementItemFormat
    ''' <summary>
    ''' Fields without an As clause are typed Object. FieldsToItems and ItemsToFields test the
    ''' runtime type of the value rather than the declared type, so these fields still take part in
    ''' syncing once the constructor fills them.
    ''' </summary>
    Public ChannelCountRateOverflow
    Public MeasurementMemoryOverflow
    Public TransmissionGap
    Public TransmissionGapLineCount As MeasurementItemFormat
    Public MeasurementFailure
    Public kVWaveOutOfRange As MeasurementItemFormat
    Public FiltrationOutOfRange As MeasurementItemFormat
    Public ValidkVValues As MeasurementItemFormat
    Public ValidkVWave As MeasurementItemFormat
    Public AvekV As MeasurementItemFormat
    Public HVL As MeasurementItemFormat
    Public Filtration As MeasurementItemFormat
    Public kVp As MeasurementItemFormat
    Public PPV As MeasurementItemFormat
    Public Pulsed As MeasurementItemFormat
    Public PulseAllCount As MeasurementItemFormat
    Public PulseAllAverageWidth As MeasurementItemFormat
    Public PulseAllMinWidthWidth As MeasurementItemFormat
    Public PulseAllMaxWidthWidth As MeasurementItemFormat
    Public PulseTypicalCount As MeasurementItemFormat
    Public PulseTypicalAverageWidth As MeasurementItemFormat
    Public PulseTypicalAveragePause As MeasurementItemFormat
    Public PulseTypicalAveragePulseRate As MeasurementItemFormat
    Public PulseTypicalMinWidthWidth As MeasurementItemFormat
    Public PulseTypicalMaxWidthWidth As MeasurementItemFormat
    Public InternalDoseChannelPulseAllAverageDose As MeasurementItemFormat
    Public InternalDoseChannelPulseAllAverageDoseRate As MeasurementItemFormat
    Public InternalDoseChannelPulseAllMinWidthDose As MeasurementItemFormat
    Public InternalDoseChannelPulseAllMinWidthDoseRate As MeasurementItemFormat
    Public InternalDoseChannelPulseAllMaxWidthDose As MeasurementItemFormat
    Public InternalDoseChannelPulseAllMaxWidthDoseRate As MeasurementItemFormat
    Public InternalDoseChannelPulseTypicalAverageDose As MeasurementItemFormat
    Public InternalDoseChannelPulseTypicalAverageDoseRate As MeasurementItemFormat
    Public InternalDoseChannelPulseTypicalMinWidthDose As MeasurementItemFormat
    Public InternalDoseChannelPulseTypicalMinWidthDoseRate As MeasurementItemFormat
    Public InternalDoseChannelPulseTypicalMaxWidthDose As MeasurementItemFormat
    Public InternalDoseChannelPulseTypicalMaxWidthDoseRate As MeasurementItemFormat
    Public ExternalDoseChannelPulseAllAverageDose As MeasurementItemFormat
    Public ExternalDoseChannelPulseAllAverageDoseRate As MeasurementItemFormat
    Public ExternalDoseChannelPulseAllMinWidthDose As MeasurementItemFormat
    Public ExternalDoseChannelPulseAllMinWidthDoseRate As MeasurementItemFormat
    Public ExternalDoseChannelPulseAllMaxWidthDose As MeasurementItemFormat
    Public ExternalDoseChannelPulseAllMaxWidthDoseRate As MeasurementItemFormat
    Public ExternalDoseChannelPulseTypicalAverageDose As MeasurementItemFormat
    Public ExternalDoseChannelPulseTypicalAverageDoseRate As MeasurementItemFormat
    Public ExternalDoseChannelPulseTypicalMinWidthDose As MeasurementItemFormat
    Public ExternalDoseChannelPulseTypicalMinWidthDoseRate As MeasurementItemFormat
    Public ExternalDoseChannelPulseTypicalMaxWidthDose As MeasurementItemFormat
    Public ExternalDoseChannelPulseTypicalMaxWidthDoseRate As MeasurementItemFormat
    Public UserSetkV As MeasurementItemFormat
    Public UserSetmA As MeasurementItemFormat
    Public UserSetTime As MeasurementItemFormat
    Public UserSetmAs As MeasurementItemFormat
    Public UserSetSSD As MeasurementItemFormat
    Public UserLocation As MeasurementItemFormat
    Public UserComment As MeasurementItemFormat
    Public InternalDoseRateWave As MeasurementItemFormat
    Public ExternalDoseRateWave As MeasurementItemFormat
    Public InternalkVWave As MeasurementItemFormat
    Public ExternalkVWave As MeasurementItemFormat
    Public ScopeWave As MeasurementItemFormat
    Public PulseSection As MeasurementItemFormat
    Public PulseIndex As MeasurementItemFormat
    Public MammoAnodeFilterCombination As MeasurementItemFormat
    Public MammoAnodeMaterial As MeasurementItemFormat
    Public MammoFilterMaterial As MeasurementItemFormat
    Public ModalityType As MeasurementItemFormat
    Public CombinedFiltrationFilterMaterial As MeasurementItemFormat
    Public TimeTriggerStartTime As MeasurementItemFormat
    Public TimeTriggerEndTime As MeasurementItemFormat
    Public PulseDuration As MeasurementItemFormat
    ''' <summary>
    ''' Also untyped; the constructor stores text formats here, and those are synced like the typed
    ''' fields.
    ''' </summary>
    Public TubeType
    Public ExternalSensorName
    Public ExternalSensorSerial
    Public SensorSerial
    Public DetectorSerial
    Public ExternalSensorCalibration
    Public SensorCalibration
    Public SensorName
    Public DetectorName

    ''' <summary>
    ''' The dictionary side of the two-way mirror. It is created in the constructor before
    ''' FieldsToItems runs, because FieldsToItems clears and fills it.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Private _items As Dictionary(Of ItemTypes, MeasurementItemFormat)

    ''' <summary>
    ''' The item types DoseUnitConversion rescales: dose and dose-rate values, online rates, the
    ''' dose-rate waves and PulseSection. DoseRatio is not in the list, so changing the dose unit
    ''' leaves it as it is.
    ''' </summary>
    Private Shared DoseValueTypes As ItemTypes() = {ItemTypes.InternalDoseChannelDose, _
                                                    ItemTypes.InternalDoseChannelDoseRate, _
                                                    ItemTypes.InternalDoseChannelOnlineRate, _
                                                    ItemTypes.ExternalDoseChannelDose, _
                                                    ItemTypes.ExternalDoseChannelDoseRate, _
                                                    ItemTypes.ExternalDoseChannelOnlineRate, _
                                                    ItemTypes.PulseSection, _
                                                    ItemTypes.InternalDoseRateWave, _
                                                    ItemTypes.ExternalDoseRateWave, _
                                                    ItemTypes.InternalDoseChannelPulseAllAverageDose, _
                                                    ItemTypes.InternalDoseChannelPulseAllAverageDoseRate, _
                                                    ItemTypes.InternalDoseChannelPulseAllMinWidthDose, _
                                                    ItemTypes.InternalDoseChannelPulseAllMinWidthDoseRate, _
                                                    ItemTypes.InternalDoseChannelPulseAllMaxWidthDose, _
                                                    ItemTypes.InternalDoseChannelPulseAllMaxWidthDoseRate, _
                                                    ItemTypes.InternalDoseChannelPulseTypicalAverageDose, _
                                                    ItemTypes.InternalDoseChannelPulseTypicalAverageDoseRate, _
                                                    ItemTypes.InternalDoseChannelPulseTypicalMinWidthDose, _
                                                    ItemTypes.InternalDoseChannelPulseTypicalMinWidthDoseRate, _
                                                    ItemTypes.InternalDoseChannelPulseTypicalMaxWidthDose, _
                                                    ItemTypes.InternalDoseChannelPulseTypicalMaxWidthDoseRate, _
                                                    ItemTypes.ExternalDoseChannelPulseAllAverageDose, _
                                                    ItemTypes.ExternalDoseChannelPulseAllAverageDoseRate, _
                                                    ItemTypes.ExternalDoseChannelPulseAllMinWidthDose, _
                                                    ItemTypes.ExternalDoseChannelPulseAllMinWidthDoseRate, _
                                                    ItemTypes.ExternalDoseChannelPulseAllMaxWidthDose, _
                                                    ItemTypes.ExternalDoseChannelPulseAllMaxWidthDoseRate, _
                                                    ItemTypes.ExternalDoseChannelPulseTypicalAverageDose, _
                                                    ItemTypes.ExternalDoseChannelPulseTypicalAverageDoseRate, _
                                                    ItemTypes.ExternalDoseChannelPulseTypicalMinWidthDose, _
                                                    ItemTypes.ExternalDoseChannelPulseTypicalMinWidthDoseRate, _
                                                    ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDose, _
                                                    ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDoseRate}

    ''' <summary>
    ''' Lazily created read-only view over DoseValueTypes, cached after the first access. Callers
    ''' can read the list but cannot change the private array through it.
    ''' </summary>
    Private Shared _doseValueTypesList As ReadOnlyCollection(Of ItemTypes)
    Public Shared ReadOnly Property DoseValueTypesList() As ReadOnlyCollection(Of ItemTypes)
        Get
            If _doseValueTypesList Is Nothing Then
                _doseValueTypesList = New ReadOnlyCollection(Of ItemTypes)(DoseValueTypes)
            End If
            Return _doseValueTypesList
        End Get
    End Property

    ''' <summary>
    ''' Applies one dose unit to every format listed in DoseValueTypes. The factor and symbol are
    ''' looked up before the loop, so an invalid TargetUnit throws before any item is touched.
    ''' Choosing Rad sets DisplayUnitFactor to 100 and DisplayUnit to rd on each listed format
    ''' present in Items.
    ''' </summary>
    Public Sub DoseUnitConversion(ByVal TargetUnit As ConversionUnits)

        Dim Factor As Double = GetConversionFactor(TargetUnit)
        Dim aItem As MeasurementItemFormat
        Dim UnitSymbol As String = GetConversionUnitSymbol(TargetUnit)
        Dim aType As Measurement.ItemTypes

        For Each aType In DoseValueTypes
            ' Types missing from Items come back as Nothing and are skipped, so a dictionary that
            ' was replaced with fewer entries still converts the rest.
            aItem = GetItemByType(aType)

            If Not aItem Is Nothing Then
                aItem.DisplayUnitFactor = Factor
                aItem.DisplayUnit = UnitSymbol
            End If
        Next aType

    End Sub

    ''' <summary>
    ''' Sets the same time base on every entry in Items, text and flag formats included, not only
    ''' the time-related ones. Only properties of the values change, so iterating the dictionary
    ''' here is unaffected.
    ''' </summary>
    Public Sub TimeUnitConversion(ByVal TargetTimeBase As MeasurementItemFormat.TimeBases)
        For Each Item As KeyValuePair(Of ItemTypes, MeasurementItemFormat) In Items
            Item.Value.TimeBase = TargetTimeBase
        Next Item
    End Sub

    ''' <summary>
    ''' Setting Items replaces the dictionary and immediately pushes its entries into the public
    ''' fields through ItemsToFields. A field whose item type is absent from the new dictionary
    ''' becomes Nothing.
    ''' </summary>
    Public Property Items() As Dictionary(Of ItemTypes, MeasurementItemFormat)
        Get
            Return _items
        End Get
        Set(ByVal Value As Dictionary(Of ItemTypes, MeasurementItemFormat))
            _items = Value
            ItemsToFields()
        End Set
    End Property

    Public Sub New()
        ' Index, TransmissionGapLineCount, PulseAllCount, PulseTypicalCount and PulseIndex all use
        ' these same CreateNumberFormat arguments: fixed scaling with no scaling factor and a
        ' seconds time base.
        Index = MeasurementItemFormat.CreateNumberFormat(Me, ItemTypes.index, 0, "", MeasurementItemFormat.ScalingTypes.Fix, MeasurementItemFormat.FixScalings.None, MeasurementItemFormat.TimeBases.Second)
        ' Flag items get a text pair format, with one text given for each state of the flag.
        Completed = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.Completed, "is completed", "not completed")
        BackgroundCompensated = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.BackgroundCompensated, "True", "False")
        DurationFiltered = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.DurationFiltered, "True", "False")
        ' Only StartTime is set to the DateTime value type. Duration is shown with three decimal
        ' digits.
        StartTime = New MeasurementItemFormat(Me, ItemTypes.StartTime) With {.ValueType = MeasurementItemFormat.ValueTypes.DateTime}
        Duration = New MeasurementItemFormat(Me, ItemTypes.Duration) With {.DecimalDigitCount = 3}
        ' The dose and dose-rate formats keep the constructor defaults here. DoseUnitConversion
        ' sets their display unit and factor later.
        InternalDoseChannelDose = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelDose)
        InternalDoseChannelDoseRate = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelDoseRate)
        InternalDoseChannelOnlineRate = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelOnlineRate)
        ExternalDoseChannelDose = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelDose)
        ExternalDoseChannelDoseRate = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelDoseRate)
        ExternalDoseChannelOnlineRate = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelOnlineRate)
        ' DoseRatio uses fixed scaling with no scaling factor, and it is not in DoseValueTypes.
        DoseRatio = New MeasurementItemFormat(Me, ItemTypes.DoseRatio) With {.ScalingType = MeasurementItemFormat.ScalingTypes.Fix, .FixScalingFactor = MeasurementItemFormat.FixScalings.None}
        ChannelCountRateOverflow = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.ChannelCountRateOverflow, "Overflow", "OK")
        MeasurementMemoryOverflow = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.MeasurementMemoryOverflow, "Overflow", "OK")
        TransmissionGap = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.TransmissionGap, "Gap existing", "OK")
        TransmissionGapLineCount = MeasurementItemFormat.CreateNumberFormat(Me, ItemTypes.TransmissionGapLineCount, 0, "", MeasurementItemFormat.ScalingTypes.Fix, MeasurementItemFormat.FixScalings.None, MeasurementItemFormat.TimeBases.Second)
        MeasurementFailure = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.MeasurementFailure, "Failure", "OK")
        kVWaveOutOfRange = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.kVWaveOutOfRange, "Out of Range", "OK")
        FiltrationOutOfRange = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.FiltrationOutOfRange, "Out of Range", "OK")
        ValidkVValues = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.ValidkVValues, "True", "False")
        ValidkVWave = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.ValidkVWave, "True", "False")
        ' The kV values (AvekV, kVp, PPV and both kV waves) share one decimal digit and fixed kilo
        ' scaling.
        AvekV = New MeasurementItemFormat(Me, ItemTypes.AvekV) With {.DecimalDigitCount = 1, .FixScalingFactor = MeasurementItemFormat.FixScalings.kilo, .ScalingType = MeasurementItemFormat.ScalingTypes.Fix}
        HVL = New MeasurementItemFormat(Me, ItemTypes.HVL) With {.DecimalDigitCount = 1}
        Filtration = New MeasurementItemFormat(Me, ItemTypes.Filtration) With {.DecimalDigitCount = 1}
        kVp = New MeasurementItemFormat(Me, ItemTypes.kVp) With {.DecimalDigitCount = 1, .FixScalingFactor = MeasurementItemFormat.FixScalings.kilo, .ScalingType = MeasurementItemFormat.ScalingTypes.Fix}
        PPV = New MeasurementItemFormat(Me, ItemTypes.PPV) With {.DecimalDigitCount = 1, .FixScalingFactor = MeasurementItemFormat.FixScalings.kilo, .ScalingType = MeasurementItemFormat.ScalingTypes.Fix}
        Pulsed = MeasurementItemFormat.CreateTextPairFormat(Me, ItemTypes.Pulsed, "pulsed", "not pulsed")
        PulseAllCount = MeasurementItemFormat.CreateNumberFormat(Me, ItemTypes.PulseAllCount, 0, "", MeasurementItemFormat.ScalingTypes.Fix, MeasurementItemFormat.FixScalings.None, MeasurementItemFormat.TimeBases.Second)
        PulseAllAverageWidth = New MeasurementItemFormat(Me, ItemTypes.PulseAllAverageWidth)
        PulseAllMinWidthWidth = New MeasurementItemFormat(Me, ItemTypes.PulseAllMinWidthWidth)
        PulseAllMaxWidthWidth = New MeasurementItemFormat(Me, ItemTypes.PulseAllMaxWidthWidth)
        PulseTypicalCount = MeasurementItemFormat.CreateNumberFormat(Me, ItemTypes.PulseTypicalCount, 0, "", MeasurementItemFormat.ScalingTypes.Fix, MeasurementItemFormat.FixScalings.None, MeasurementItemFormat.TimeBases.Second)
        PulseTypicalAverageWidth = New MeasurementItemFormat(Me, ItemTypes.PulseTypicalAverageWidth)
        PulseTypicalAveragePause = New MeasurementItemFormat(Me, ItemTypes.PulseTypicalAveragePause)
        PulseTypicalAveragePulseRate = New MeasurementItemFormat(Me, ItemTypes.PulseTypicalAveragePulseRate)
        PulseTypicalMinWidthWidth = New MeasurementItemFormat(Me, ItemTypes.PulseTypicalMinWidthWidth)
        PulseTypicalMaxWidthWidth = New MeasurementItemFormat(Me, ItemTypes.PulseTypicalMaxWidthWidth)
        InternalDoseChannelPulseAllAverageDose = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseAllAverageDose)
        InternalDoseChannelPulseAllAverageDoseRate = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseAllAverageDoseRate)
        InternalDoseChannelPulseAllMinWidthDose = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseAllMinWidthDose)
        InternalDoseChannelPulseAllMinWidthDoseRate = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseAllMinWidthDoseRate)
        InternalDoseChannelPulseAllMaxWidthDose = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseAllMaxWidthDose)
        InternalDoseChannelPulseAllMaxWidthDoseRate = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseAllMaxWidthDoseRate)
        InternalDoseChannelPulseTypicalAverageDose = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseTypicalAverageDose)
        InternalDoseChannelPulseTypicalAverageDoseRate = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseTypicalAverageDoseRate)
        InternalDoseChannelPulseTypicalMinWidthDose = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseTypicalMinWidthDose)
        InternalDoseChannelPulseTypicalMinWidthDoseRate = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseTypicalMinWidthDoseRate)
        InternalDoseChannelPulseTypicalMaxWidthDose = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseTypicalMaxWidthDose)
        InternalDoseChannelPulseTypicalMaxWidthDoseRate = New MeasurementItemFormat(Me, ItemTypes.InternalDoseChannelPulseTypicalMaxWidthDoseRate)
        ExternalDoseChannelPulseAllAverageDose = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseAllAverageDose)
        ExternalDoseChannelPulseAllAverageDoseRate = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseAllAverageDoseRate)
        ExternalDoseChannelPulseAllMinWidthDose = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseAllMinWidthDose)
        ExternalDoseChannelPulseAllMinWidthDoseRate = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseAllMinWidthDoseRate)
        ExternalDoseChannelPulseAllMaxWidthDose = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseAllMaxWidthDose)
        ExternalDoseChannelPulseAllMaxWidthDoseRate = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseAllMaxWidthDoseRate)
        ExternalDoseChannelPulseTypicalAverageDose = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseTypicalAverageDose)
        ExternalDoseChannelPulseTypicalAverageDoseRate = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseTypicalAverageDoseRate)
        ExternalDoseChannelPulseTypicalMinWidthDose = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseTypicalMinWidthDose)
        ExternalDoseChannelPulseTypicalMinWidthDoseRate = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseTypicalMinWidthDoseRate)
        ExternalDoseChannelPulseTypicalMaxWidthDose = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDose)
        ExternalDoseChannelPulseTypicalMaxWidthDoseRate = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDoseRate)
        UserSetkV = New MeasurementItemFormat(Me, ItemTypes.UserSetkV)
        UserSetmA = New MeasurementItemFormat(Me, ItemTypes.UserSetmA)
        UserSetTime = New MeasurementItemFormat(Me, ItemTypes.UserSetTime)
        UserSetmAs = New MeasurementItemFormat(Me, ItemTypes.UserSetmAs)
        UserSetSSD = New MeasurementItemFormat(Me, ItemTypes.UserSetSSD)
        ' The UserLocation and UserComment fields are keyed under UserSetLocation and
        ' UserSetComment. Dictionary keys come from each format's ItemType, not from field names.
        UserLocation = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.UserSetLocation)
        UserComment = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.UserSetComment)
        InternalDoseRateWave = New MeasurementItemFormat(Me, ItemTypes.InternalDoseRateWave)
        ExternalDoseRateWave = New MeasurementItemFormat(Me, ItemTypes.ExternalDoseRateWave)
        InternalkVWave = New MeasurementItemFormat(Me, ItemTypes.InternalkVWave) With {.DecimalDigitCount = 1, .FixScalingFactor = MeasurementItemFormat.FixScalings.kilo, .ScalingType = MeasurementItemFormat.ScalingTypes.Fix}
        ExternalkVWave = New MeasurementItemFormat(Me, ItemTypes.ExternalkVWave) With {.DecimalDigitCount = 1, .FixScalingFactor = MeasurementItemFormat.FixScalings.kilo, .ScalingType = MeasurementItemFormat.ScalingTypes.Fix}
        ScopeWave = New MeasurementItemFormat(Me, ItemTypes.ScopeWave)
        PulseSection = New MeasurementItemFormat(Me, ItemTypes.PulseSection)
        PulseIndex = MeasurementItemFormat.CreateNumberFormat(Me, ItemTypes.PulseIndex, 0, "", MeasurementItemFormat.ScalingTypes.Fix, MeasurementItemFormat.FixScalings.None, MeasurementItemFormat.TimeBases.Second)
        MammoAnodeFilterCombination = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.MammoAnodeFilterCombination)
        MammoAnodeMaterial = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.MammoAnodeMaterial)
        MammoFilterMaterial = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.MammoFilterMaterial)
        ModalityType = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.ModalityType)
        TimeTriggerStartTime = New MeasurementItemFormat(Me, ItemTypes.TimeTriggerStartTime)
        TimeTriggerEndTime = New MeasurementItemFormat(Me, ItemTypes.TimeTriggerEndTime)
        PulseDuration = New MeasurementItemFormat(Me, ItemTypes.PulseDuration)
        TubeType = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.TubeType)
        ExternalSensorName = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.ExternalSensorName)
        ExternalSensorSerial = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.ExternalSensorSerial)
        SensorSerial = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.SensorSerial)
        DetectorSerial = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.DetectorSerial)
        ExternalSensorCalibration = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.ExternalSensorCalibration)
        SensorCalibration = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.SensorCalibration)
        SensorName = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.SensorName)
        DetectorName = MeasurementItemFormat.CreateTextFormat(Me, ItemTypes.DetectorName)
        ' Created only after the fields exist, and before FieldsToItems, which clears and fills
        ' it.
        _items = New Dictionary(Of ItemTypes, MeasurementItemFormat)
        ' The combined format is built from the Filtration and MammoFilterMaterial objects already
        ' created above, so it has to come after them.
        Dim selection As New Dictionary(Of ItemTypes, MeasurementItemFormat)
        selection.Add(Measurement.ItemTypes.Filtration, Filtration)
        selection.Add(Measurement.ItemTypes.MammoFilterMaterial, MammoFilterMaterial)
        CombinedFiltrationFilterMaterial = MeasurementItemFormatCombined.CreateCombinedFormat(Me, Measurement.ItemTypes.CombinedFiltrationFilterMaterial, selection)
        FieldsToItems() 'ensure that both lists (fields and collection) is synchronized
    End Sub

    ''' <summary>
    ''' Reads the public fields and builds a list of items used in items collection.
    ''' </summary>
    Friend Sub FieldsToItems()
        ' Clearing first makes the dictionary mirror exactly the current non-null fields. Entries
        ' for types no field holds are dropped.
        Items.Clear()
        ' GetFields without binding flags returns only public fields, so the private dictionary
        ' and the shared type arrays are not visited.
        For Each aField In GetType(MeasurementFormat).GetFields()
            Dim Item = aField.GetValue(Me)
            If Not Item Is Nothing Then
                ' The test compares exact runtime types, so only these two classes are collected.
                ' A value of any other type, or Nothing, is ignored.
                If Item.GetType Is GetType(MeasurementItemFormat) Or Item.GetType Is GetType(MeasurementItemFormatCombined) Then
                    Try
                        ' Two fields with the same ItemType make Add throw ArgumentException. The
                        ' dictionary is then left holding only the entries added before the
                        ' duplicate.
                        Items.Add(CType(Item, MeasurementItemFormat).ItemType, CType(Item, MeasurementItemFormat))
                    Catch ex As ArgumentException
                        ' Rethrows with the item type in the message, so the duplicate can be
                        ' traced to its field.
                        Throw New Exception("An error occoured in MeasurementFormatter. Probably wrong Format. (" & CType(Item, MeasurementItemFormat).ItemType.ToString & ")", ex)
                    Catch ex As Exception
                        Throw New Exception("An error occoured in MeasurementFormatter. ", ex)
                    End Try
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads list items and set the public fields
    ''' </summary>
    Public Sub ItemsToFields()
        ' Copies dictionary entries back into the public fields. Each field is looked up by the
        ' ItemType of the object it holds now, so a field that is Nothing has no type to look up
        ' and is skipped.
        For Each aField In GetType(MeasurementFormat).GetFields()
            Dim Item = aField.GetValue(Me)
            If Not Item Is Nothing Then
                ' Only values exactly of type MeasurementItemFormat are reassigned. Fields holding
                ' any other type keep their current object.
                If Item.GetType Is GetType(MeasurementItemFormat) Then
                    Try
                        ' If the type is missing from Items, the field is set to Nothing. Because
                        ' null fields are skipped, later calls will not refill that field, even
                        ' after the type is added back.
                        If Items.ContainsKey(CType(Item, MeasurementItemFormat).ItemType) Then Item = Items(CType(Item, MeasurementItemFormat).ItemType) Else Item = Nothing
                    Catch ex As Exception
                        Throw New Exception("An error occoured in MeasurementFormatter. ", ex)
                    End Try
                    aField.SetValue(Me, Item)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds the specific format of given item type
    ''' </summary>
    ''' <param name="MyType">Specify the item type to find</param>
    ''' <returns>Returns the specific MeasurementItemFormat if found or NOTHING</returns>
    Public Function GetItemByType(ByVal MyType As ItemTypes) As MeasurementItemFormat
        ' A missing key raises KeyNotFoundException, which is turned into Nothing. Callers such as
        ' DoseUnitConversion rely on that null to skip absent types.
        Try
            Return Items(MyType)
        Catch ex As KeyNotFoundException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a fresh default instance and overwrites its dictionary with clones of this instance's
    ''' formats. Types present only in the fresh instance keep their default formats, so the result
    ''' holds the union of both sets of types.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim result As New MeasurementFormat
        For Each aItem In Items
            If result.Items.ContainsKey(aItem.Key) Then
                ' Replaces the default format created by the fresh constructor, so the clone
                ' carries this instance's settings for that type.
                result.Items(aItem.Key) = CType(aItem.Value.Clone, MeasurementItemFormat)
            Else
                ' Types the fresh instance lacks are added as a clone of this instance's format.
                result.Items.Add(aItem.Key, CType(aItem.Value.Clone, MeasurementItemFormat))
            End If
        Next
        ' Brings the clone's public fields in line with its dictionary. Otherwise the fields would
        ' still point at the default formats created in its constructor.
        result.ItemsToFields()
        Return result
    End Function
End Class
