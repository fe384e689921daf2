Imports System.Xml.Serialization

''' <summary>
''' One measurement as the program keeps, shows, saves and exports it: one MeasurementItem per item
''' type, the detector and sensor configuration, the waves and the pulse and time-trigger sections.
''' XmlSerializer writes it through Items; the typed item properties are views on that list.
''' </summary>
Public Class Measurement

    ''' <summary>
    ''' Every item a measurement, a format or a display profile can name. Underlying values follow
    ''' declaration order, so index is 0 and None, which marks an empty field, comes last.
    ''' </summary>
    Public Enum ItemTypes
        ''' <summary>
        ''' XmlSerializer writes values of this enum by their names, so a reorder leaves saved names
        ''' readable. Anything that stores or compares the underlying numbers sees every later name
        ''' move up by one after an insertion. For example, index is 0 and Completed is 1 only as
        ''' long as nothing is inserted above them.
        ''' </summary>
        index
        Completed
        BackgroundCompensated
        DurationFiltered
        StartTime
        Duration
        InternalDoseChannelDose
        InternalDoseChannelDoseRate
        InternalDoseChannelOnlineRate
        ExternalDoseChannelDose
        ExternalDoseChannelDoseRate
        ExternalDoseChannelOnlineRate
        DoseRatio
        ChannelCountRateOverflow
        MeasurementMemoryOverflow
        TransmissionGap
        TransmissionGapLineCount
        MeasurementFailure
        kVWaveOutOfRange
        FiltrationOutOfRange
        ValidkVValues
        ValidkVWave
        AvekV
        HVL
        Filtration
        kVp
        PPV
        Pulsed
        PulseAllCount
        PulseAllAverageWidth
        PulseAllMinWidthWidth
        PulseAllMaxWidthWidth
        PulseTypicalCount
        PulseTypicalAverageWidth
        PulseTypicalAveragePause
        PulseTypicalAveragePulseRate
        PulseTypicalMinWidthWidth
        PulseTypicalMaxWidthWidth
        InternalDoseChannelPulseAllAverageDose
        InternalDoseChannelPulseAllAverageDoseRate
        InternalDoseChannelPulseAllMinWidthDose
        InternalDoseChannelPulseAllMinWidthDoseRate
        InternalDoseChannelPulseAllMaxWidthDose
        InternalDoseChannelPulseAllMaxWidthDoseRate
        InternalDoseChannelPulseTypicalAverageDose
        InternalDoseChannelPulseTypicalAverageDoseRate
        InternalDoseChannelPulseTypicalMinWidthDose
        InternalDoseChannelPulseTypicalMinWidthDoseRate
        InternalDoseChannelPulseTypicalMaxWidthDose
        InternalDoseChannelPulseTypicalMaxWidthDoseRate
        ExternalDoseChannelPulseAllAverageDose
        ExternalDoseChannelPulseAllAverageDoseRate
        ExternalDoseChannelPulseAllMinWidthDose
        ExternalDoseChannelPulseAllMinWidthDoseRate
        ExternalDoseChannelPulseAllMaxWidthDose
        ExternalDoseChannelPulseAllMaxWidthDoseRate
        ExternalDoseChannelPulseTypicalAverageDose
        ExternalDoseChannelPulseTypicalAverageDoseRate
        ExternalDoseChannelPulseTypicalMinWidthDose
        ExternalDoseChannelPulseTypicalMinWidthDoseRate
        ExternalDoseChannelPulseTypicalMaxWidthDose
        ExternalDoseChannelPulseTypicalMaxWidthDoseRate
        UserSetkV
        UserSetmA
        UserSetTime
        UserSetmAs
        UserSetSSD
        UserSetLocation
        UserSetComment
        ''' <summary>
        ''' The five wave types, PulseSection and PulseIndex are not in DefaultItemTypes, so
        ''' InitItems never gives a measurement an item of these types. The Item getter returns
        ''' Nothing for them until someone sets one.
        ''' </summary>
        InternalDoseRateWave
        ExternalDoseRateWave
        InternalkVWave
        ExternalkVWave
        ScopeWave
        PulseSection
        PulseIndex
        MammoAnodeFilterCombination
        MammoAnodeMaterial
        MammoFilterMaterial
        ModalityType
        TimeTriggerStartTime
        TimeTriggerEndTime
        ''' <summary>
        ''' PulseDuration is left out of DefaultItemTypes even though its neighbours
        ''' TimeTriggerEndTime and TubeType are in it. A new measurement therefore has no
        ''' PulseDuration item, and reading it gives Nothing.
        ''' </summary>
        PulseDuration
        TubeType
        ''' <summary>
        ''' No name from here down to UserEditButton is in DefaultItemTypes, and DefaultValue has no
        ''' case for any of them. InitItem(ExternalSensorName), for instance, adds an item whose
        ''' value is Nothing.
        ''' </summary>
        ExternalSensorName
        ExternalSensorSerial
        SensorSerial
        DetectorSerial
        ExternalSensorCalibration
        SensorCalibration
        SensorName
        DetectorName
        CombinedFiltrationFilterMaterial
        PulseIsTypical
        InternalDoseChannelPulseDose
        InternalDoseChannelPulseDoseRate
        ExternalDoseChannelPulseDose
        ExternalDoseChannelPulseDoseRate
        ''' <summary>
        ''' TimeTrigger has no item in DefaultItemTypes, unlike TimeTriggerStartTime and
        ''' TimeTriggerEndTime. Reading it from a new measurement gives Nothing.
        ''' </summary>
        TimeTrigger
        Filtered
        LineBreak
        UserEditButton
        ' Names the GUI uses that stand for no item of this model: they carry no data.
        AlarmThreshold
        ''' <summary>
        ''' These names come after every model name, so each has a larger underlying value than any
        ''' name above the comment. None of them appears in DefaultItemTypes, FlagItemTypes or
        ''' UserTextItemTypes.
        ''' </summary>
        AudioChoice
        AudioRange
        AudioThreshold
        AudioValue
        Averaging
        AvgCountRate
        BackgroundCorrectionRate
        BatteryControl
        C2
        ''' <summary>
        ''' The brackets let the Visual Basic keyword CType serve as a name. Code and XmlSerializer
        ''' see the name itself as CType.
        ''' </summary>
        [CType]
        ChargeTime
        Comment
        DAP_nGyM2
        DataCount
        DataEnd
        DataStart
        DedicatedNeutronChannelSpectrum_CPS
        DfpPoint
        DoseArea
        DoseArea_IN_mGycm2
        DoseArea_OUT_mGycm2
        DoseArea_Product
        DoseArea_ProductFluoro
        DoseIN_uGy
        DoseOUT_uGy
        Elements
        ExposureModeFluoro
        FluoroDfpDAP
        FluoroDfpDose
        FluoroDfpDosePerPulse
        FluoroDfpDoseRate
        HV
        HeadModel
        HeadSerial
        IsocenterAirKermaRateFluoro
        KERMA_RATE_IN_mGy
        KERMA_RATE_OUT_mGy
        KermaRateMax_IN_ugy_s
        KermaRateMax_OUT_ugy_s
        LAST_Custom
        Label
        LabelID
        LastAmbientReportRateLength
        LastSpectrometerWriteAcquisitionTime
        LastSpectrometerWriteMode
        LifeTimeKermaItem
        MC_Dur_Effective
        MC_IntegrationTime
        MC_TotalDose
        MC_kVSet
        MC_kV_Min
        MC_kV_Ripple
        MCalBy
        MCalDat
        MEAS_TIME_SEK
        ME_BeamFilter_Calc
        ME_CT_Length_Calc
        ME_DAP_Calc
        ME_DAP_Calc_Rate
        ME_DistancePri
        ME_DistanceSec
        ME_DoseArea
        ME_DoseLengthProduct
        ME_EXT_RawData
        ME_ElectronMode
        ME_Field
        ME_GridCombination
        ME_GridFrom
        ME_Grid_Calc_Factor
        ME_Gridcode
        ME_MeasuredDoseRate
        ME_RS2
        ME_Technique
        MSerial
        MeasurementType
        NetNeutronChRate
        NeutronChannelBackgroundCPS
        PROTOCOL_VSN
        PSDSerial
        PULSE_Period_Avg
        PULSE_Period_SD
        PULSE_WIDTH_0001
        PULSE_WIDTH_SD
        ParameterReport
        ProbeDetector
        PulsePeriodMax
        PulsePeriodMin
        PulseSyncPulse
        Range
        ReferencePointAirKermaRateFluoro
        SPECTRW_ACQ_TIME
        SPECTRW_AMBIENT_REP_RATE
        SYNCMODE
        S_ESD
        SensorTemp
        StartStopDoseMeasurement
        Time
        Tosca
        ToscaSerial
        XRAYMAC
        XRAYMAS
        XRAY_UI
        XRayTubuCurrent
        coordinatesystem
        key
        ''' <summary>
        ''' None is declared last, so its underlying value equals the number of names above it. That
        ''' value grows whenever a name is inserted anywhere before it. A comparison with
        ''' ItemTypes.None follows such a change, but a fixed number does not.
        ''' </summary>
        None
    End Enum

    ''' <summary>
    ''' Triggered comes first, so its underlying value is 0, and it is also the value TriggerMode
    ''' starts with.
    ''' </summary>
    Public Enum TriggerModes
        Triggered
        FreeRun
    End Enum

    ''' <summary>
    ''' The error values an item can carry; NoError (0) is what a plain item has.
    ''' </summary>
    Public Class ErrorValueSet
        ''' <summary>
        ''' NoError is the only value, so 0 is the only error value this enum can name.
        ''' </summary>
        Public Enum ErrorValueSets
            NoError
        End Enum
    End Class

    ''' <summary>
    ''' The item types a new measurement holds from the start. The configuration items (detector,
    ''' sensors) are added by InitItem when a meter reports them.
    ''' </summary>
    Private Shared ReadOnly DefaultItemTypes As ItemTypes() = { _
        ItemTypes.index, ItemTypes.Completed, ItemTypes.BackgroundCompensated, ItemTypes.DurationFiltered, _
        ItemTypes.StartTime, ItemTypes.Duration, ItemTypes.InternalDoseChannelDose, _
        ItemTypes.InternalDoseChannelDoseRate, ItemTypes.InternalDoseChannelOnlineRate, _
        ItemTypes.ExternalDoseChannelDose, ItemTypes.ExternalDoseChannelDoseRate, _
        ItemTypes.ExternalDoseChannelOnlineRate, ItemTypes.DoseRatio, ItemTypes.ChannelCountRateOverflow, _
        ItemTypes.MeasurementMemoryOverflow, ItemTypes.TransmissionGap, ItemTypes.TransmissionGapLineCount, _
        ItemTypes.MeasurementFailure, ItemTypes.kVWaveOutOfRange, ItemTypes.FiltrationOutOfRange, _
        ItemTypes.ValidkVValues, ItemTypes.ValidkVWave, ItemTypes.AvekV, ItemTypes.HVL, _
        ItemTypes.Filtration, ItemTypes.kVp, ItemTypes.PPV, ItemTypes.Pulsed, ItemTypes.PulseAllCount, _
        ItemTypes.PulseAllAverageWidth, ItemTypes.PulseAllMinWidthWidth, ItemTypes.PulseAllMaxWidthWidth, _
        ItemTypes.PulseTypicalCount, ItemTypes.PulseTypicalAverageWidth, _
        ItemTypes.PulseTypicalAveragePause, ItemTypes.PulseTypicalAveragePulseRate, _
        ItemTypes.PulseTypicalMinWidthWidth, ItemTypes.PulseTypicalMaxWidthWidth, _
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
        ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDoseRate, ItemTypes.UserSetkV, _
        ItemTypes.UserSetmA, ItemTypes.UserSetTime, ItemTypes.UserSetmAs, ItemTypes.UserSetSSD, _
        ItemTypes.UserSetLocation, ItemTypes.UserSetComment, ItemTypes.MammoAnodeFilterCombination, _
        ItemTypes.MammoAnodeMaterial, ItemTypes.MammoFilterMaterial, ItemTypes.ModalityType, _
        ItemTypes.TimeTriggerStartTime, ItemTypes.TimeTriggerEndTime, ItemTypes.TubeType}
    ''' <summary>
    ''' DefaultValue checks this array first, and each type listed here starts as False.
    ''' TransmissionGapLineCount is not listed, so it starts as Nothing while TransmissionGap starts
    ''' as False.
    ''' </summary>
    Private Shared ReadOnly FlagItemTypes As ItemTypes() = { _
        ItemTypes.Completed, ItemTypes.BackgroundCompensated, ItemTypes.DurationFiltered, _
        ItemTypes.ChannelCountRateOverflow, ItemTypes.MeasurementMemoryOverflow, ItemTypes.TransmissionGap, _
        ItemTypes.MeasurementFailure, ItemTypes.kVWaveOutOfRange, ItemTypes.FiltrationOutOfRange, _
        ItemTypes.ValidkVValues, ItemTypes.ValidkVWave, ItemTypes.Pulsed}
    ''' <summary>
    ''' DefaultValue checks this array after FlagItemTypes; the two arrays share no type, so the
    ''' order of the checks changes no result. Each type here starts as an empty String, so a new
    ''' measurement holds "" for these seven while most other non-flag items hold Nothing.
    ''' </summary>
    Private Shared ReadOnly UserTextItemTypes As ItemTypes() = { _
        ItemTypes.UserSetkV, ItemTypes.UserSetmA, ItemTypes.UserSetTime, ItemTypes.UserSetmAs, _
        ItemTypes.UserSetSSD, ItemTypes.UserSetLocation, ItemTypes.UserSetComment}

    ''' <summary>
    ''' This list is the one store behind Items, the default Item property and every typed property.
    ''' It is created with the object, before any constructor body runs, so InitItems and
    ''' XmlSerializer find a list to add to.
    ''' </summary>
    Private _items As New MeasurementItemList
    ''' <summary>
    ''' The versions of the software that made the measurement; not written to the file.
    ''' </summary>
    Private _versionInfos As Dictionary(Of String, VersionInfo)

    ''' <summary>
    ''' Raised only from OnChanged in this class. Setting an item, InitItem and OnDeserialized all
    ''' change the list without raising it.
    ''' </summary>
    Public Event MeasurementChanged As EventHandler

    ''' <summary>
    ''' For XmlSerializer: the items come from the file, and OnDeserialized adds those it lacks.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' A new measurement holding all default items.
    ''' </summary>
    Public Sub New(ByVal versionInfos As Dictionary(Of String, VersionInfo))
        ' The parameterless constructor leaves this field Nothing, so a measurement read from a
        ' file carries no version data.
        _versionInfos = versionInfos
        ' The field initializers have already run, so _items exists and is empty here. InitItem
        ' then adds the DefaultItemTypes in array order, which gives a new measurement its items
        ' in that same order.
        InitItems()
    End Sub

#Region " Items "

    ''' <summary>
    ''' Returns the list itself, so anything added through it is stored directly and bypasses
    ''' InitItem's check for an existing item. If a second item of a type already present is added,
    ''' GetItemByType and the typed properties keep returning the first one. Because the property
    ''' has no setter, XmlSerializer fills this list on load by adding to it.
    ''' </summary>
    Public ReadOnly Property Items() As MeasurementItemList
        Get
            Return _items
        End Get
    End Property

    ''' <summary>
    ''' The item of that type, or Nothing when the measurement has none. Setting replaces it.
    ''' </summary>
    Default Public Property Item(ByVal MyType As ItemTypes) As MeasurementItem
        Get
            ' Goes through GetItemByType, so reading a type the list lacks gives Nothing rather
            ' than an exception. A caller that uses a member of the result needs to check for
            ' Nothing first.
            Return GetItemByType(MyType)
        End Get
        Set(ByVal value As MeasurementItem)
            ' When the type is absent, GetItemByType returns Nothing and IndexOf finds no
            ' position, so i is -1. Otherwise i is the position of the first item of that type,
            ' and the new value takes that index. The list order, and with it the order
            ' XmlSerializer writes the items, stays the same.
            Dim i As Integer = _items.IndexOf(GetItemByType(MyType))
            ' Neither branch raises MeasurementChanged, so a caller that wants listeners told
            ' calls OnChanged afterwards. For example, setting UserSetSSD on a new measurement
            ' replaces the item InitItems placed among the defaults. Setting PulseDuration appends
            ' a new item after the last one.
            If i < 0 Then _items.Add(value) Else _items(i) = value
        End Set
    End Property

    Public Function GetItemByType(ByVal MyType As ItemTypes) As MeasurementItem
        ' A linear scan that stops at the first item whose ItemType matches, so its cost grows
        ' with the list length and only the first of any duplicates is found. With an empty list,
        ' as right after the parameterless constructor, it returns Nothing for every type.
        Return _items.FirstOrDefault(Function(p) p.ItemType = MyType)
    End Function

    ''' <summary>
    ''' Adds an item of that type with its default value, unless the measurement has one already.
    ''' </summary>
    Public Sub InitItem(ByVal MyType As ItemTypes)
        ' The check makes repeated calls harmless: calling InitItem twice for the same type, or
        ' for a type a loaded file already has, keeps the existing item and its value. A new item
        ' always goes to the end of the list.
        If GetItemByType(MyType) Is Nothing Then _items.Add(New MeasurementItem(MyType, DefaultValue(MyType)))
    End Sub

    Private Sub InitItems()
        ' DefaultItemTypes follows the enum's order from index to TubeType but leaves out the five
        ' wave types, PulseSection, PulseIndex and PulseDuration, and it has nothing after
        ' TubeType. Because InitItem skips types already present, this one loop serves both new
        ' and loaded measurements.
        For Each t As ItemTypes In DefaultItemTypes
            InitItem(t)
        Next
    End Sub

    ''' <summary>
    ''' Flags start False, the start time is the creation time, user entries are empty text and
    ''' everything else is Nothing until the meter sets it.
    ''' </summary>
    Private Shared Function DefaultValue(ByVal MyType As ItemTypes) As Object
        ' The checks run in this order: flags, then user text, then StartTime, then the fallback.
        ' For example, Pulsed is in FlagItemTypes and gives False, UserSetSSD gives "", and
        ' TransmissionGapLineCount and ExternalSensorName match nothing and give Nothing.
        If FlagItemTypes.Contains(MyType) Then Return False
        If UserTextItemTypes.Contains(MyType) Then Return ""
        ' Date.Now is read, in local time, at the moment the item is added. For a new measurement
        ' that is construction time. For a loaded file with no StartTime item, OnDeserialized
        ' stamps the time of loading instead.
        If MyType = ItemTypes.StartTime Then Return Date.Now
        ' Every type not matched above ends here, including the configuration types, so their
        ' items exist but hold Nothing until they are set.
        Return Nothing
    End Function

    ''' <summary>
    ''' Completes a measurement read from a file: the default items the file lacks are added.
    ''' </summary>
    Public Sub OnDeserialized()
        ' XmlSerializer does not call this method on its own, so the loading code calls it after
        ' Deserialize returns. Until then, a file lacking some default types leaves the matching
        ' typed properties returning Nothing. Items present in the file keep their values and
        ' positions, and the missing defaults are appended after them.
        InitItems()
    End Sub

    Public Sub OnChanged()
        ' Passes Me as sender and EventArgs.Empty, so handlers learn which measurement changed but
        ' not which item did. With no handler attached, RaiseEvent does nothing.
        RaiseEvent MeasurementChanged(Me, EventArgs.Empty)
    End Sub

#End Region

#Region " Configuration, waves and sections "

    ''' <summary>
    ''' Created with the object, so if a file has no element for it, the configuration is still not
    ''' Nothing after loading.
    ''' </summary>
    Public Property Configuration As New MeasurementConfiguration
    ''' <summary>
    ''' XmlSerializer writes the mode by its name, Triggered or FreeRun. A file without this element
    ''' keeps Triggered.
    ''' </summary>
    Public Property TriggerMode As TriggerModes = TriggerModes.Triggered
    ''' <summary>
    ''' This list and the two section lists start empty rather than Nothing. Code can therefore add
    ''' to them on a new or loaded measurement without creating the list first.
    ''' </summary>
    Public Property Waves As New List(Of Wave)
    Public Property PulseSections As New List(Of PulseSection)
    Public Property TimeTriggerSections As New List(Of Section)

    ''' <summary>
    ''' The list the measurement was added to (set by MeasurementList.Add).
    ''' </summary>
    <XmlIgnore()> Public Property ParentList As MeasurementList

#End Region

#Region " Item properties "

    ''' <summary>
    ''' XmlIgnore on this and every typed property below keeps an item from being written a second
    ''' time beside the same item in Items. Each getter returns Nothing when the list lacks that
    ''' type. Each setter goes through the default Item property, so it replaces the item in place
    ''' or appends it and raises no event.
    ''' </summary>
    <XmlIgnore()> Public Property Index() As MeasurementItem
        Get
            Return Item(ItemTypes.index)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.index) = value
        End Set
    End Property

    ''' <summary>
    ''' Completed is in FlagItemTypes, so on a new measurement this item holds False until it is
    ''' set.
    ''' </summary>
    <XmlIgnore()> Public Property Completed() As MeasurementItem
        Get
            Return Item(ItemTypes.Completed)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.Completed) = value
        End Set
    End Property

    <XmlIgnore()> Public Property BackgroundCompensated() As MeasurementItem
        Get
            Return Item(ItemTypes.BackgroundCompensated)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.BackgroundCompensated) = value
        End Set
    End Property

    ''' <summary>
    ''' BackgroundCompensated above and DurationFiltered here are flags too, so both start as False.
    ''' </summary>
    <XmlIgnore()> Public Property DurationFiltered() As MeasurementItem
        Get
            Return Item(ItemTypes.DurationFiltered)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.DurationFiltered) = value
        End Set
    End Property

    ''' <summary>
    ''' DefaultValue fills this item with Date.Now, so until it is set it holds the time the item
    ''' was added. For a loaded file that lacked it, that is the loading time.
    ''' </summary>
    <XmlIgnore()> Public Property StartTime() As MeasurementItem
        Get
            Return Item(ItemTypes.StartTime)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.StartTime) = value
        End Set
    End Property

    ''' <summary>
    ''' Duration is not a flag, a user-text type or StartTime, so it starts as Nothing. The same
    ''' holds for the dose, dose-rate and DoseRatio items that follow.
    ''' </summary>
    <XmlIgnore()> Public Property Duration() As MeasurementItem
        Get
            Return Item(ItemTypes.Duration)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.Duration) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelDose() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelOnlineRate() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelOnlineRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelOnlineRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelDose() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelOnlineRate() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelOnlineRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelOnlineRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property DoseRatio() As MeasurementItem
        Get
            Return Item(ItemTypes.DoseRatio)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.DoseRatio) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ChannelCountRateOverflow() As MeasurementItem
        Get
            Return Item(ItemTypes.ChannelCountRateOverflow)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ChannelCountRateOverflow) = value
        End Set
    End Property

    <XmlIgnore()> Public Property MeasurementMemoryOverflow() As MeasurementItem
        Get
            Return Item(ItemTypes.MeasurementMemoryOverflow)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.MeasurementMemoryOverflow) = value
        End Set
    End Property

    <XmlIgnore()> Public Property TransmissionGap() As MeasurementItem
        Get
            Return Item(ItemTypes.TransmissionGap)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.TransmissionGap) = value
        End Set
    End Property

    ''' <summary>
    ''' TransmissionGap above is a flag and starts as False, but this count is not in FlagItemTypes
    ''' and starts as Nothing.
    ''' </summary>
    <XmlIgnore()> Public Property TransmissionGapLineCount() As MeasurementItem
        Get
            Return Item(ItemTypes.TransmissionGapLineCount)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.TransmissionGapLineCount) = value
        End Set
    End Property

    <XmlIgnore()> Public Property MeasurementFailure() As MeasurementItem
        Get
            Return Item(ItemTypes.MeasurementFailure)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.MeasurementFailure) = value
        End Set
    End Property

    <XmlIgnore()> Public Property kVWaveOutOfRange() As MeasurementItem
        Get
            Return Item(ItemTypes.kVWaveOutOfRange)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.kVWaveOutOfRange) = value
        End Set
    End Property

    <XmlIgnore()> Public Property FiltrationOutOfRange() As MeasurementItem
        Get
            Return Item(ItemTypes.FiltrationOutOfRange)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.FiltrationOutOfRange) = value
        End Set
    End Property

    ''' <summary>
    ''' ValidkVValues and ValidkVWave are flags and start as False, unlike AvekV, HVL, Filtration,
    ''' kVp and PPV, which start as Nothing.
    ''' </summary>
    <XmlIgnore()> Public Property ValidkVValues() As MeasurementItem
        Get
            Return Item(ItemTypes.ValidkVValues)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ValidkVValues) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ValidkVWave() As MeasurementItem
        Get
            Return Item(ItemTypes.ValidkVWave)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ValidkVWave) = value
        End Set
    End Property

    <XmlIgnore()> Public Property AvekV() As MeasurementItem
        Get
            Return Item(ItemTypes.AvekV)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.AvekV) = value
        End Set
    End Property

    <XmlIgnore()> Public Property HVL() As MeasurementItem
        Get
            Return Item(ItemTypes.HVL)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.HVL) = value
        End Set
    End Property

    <XmlIgnore()> Public Property Filtration() As MeasurementItem
        Get
            Return Item(ItemTypes.Filtration)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.Filtration) = value
        End Set
    End Property

    <XmlIgnore()> Public Property kVp() As MeasurementItem
        Get
            Return Item(ItemTypes.kVp)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.kVp) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PPV() As MeasurementItem
        Get
            Return Item(ItemTypes.PPV)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PPV) = value
        End Set
    End Property

    ''' <summary>
    ''' Pulsed is the last entry of FlagItemTypes and starts as False. Every pulse count, width,
    ''' pause, rate and dose property after it starts as Nothing.
    ''' </summary>
    <XmlIgnore()> Public Property Pulsed() As MeasurementItem
        Get
            Return Item(ItemTypes.Pulsed)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.Pulsed) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseAllCount() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseAllCount)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseAllCount) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseAllAverageWidth() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseAllAverageWidth)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseAllAverageWidth) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseAllMinWidthWidth() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseAllMinWidthWidth)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseAllMinWidthWidth) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseAllMaxWidthWidth() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseAllMaxWidthWidth)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseAllMaxWidthWidth) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseTypicalCount() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseTypicalCount)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseTypicalCount) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseTypicalAverageWidth() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseTypicalAverageWidth)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseTypicalAverageWidth) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseTypicalAveragePause() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseTypicalAveragePause)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseTypicalAveragePause) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseTypicalAveragePulseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseTypicalAveragePulseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseTypicalAveragePulseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseTypicalMinWidthWidth() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseTypicalMinWidthWidth)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseTypicalMinWidthWidth) = value
        End Set
    End Property

    <XmlIgnore()> Public Property PulseTypicalMaxWidthWidth() As MeasurementItem
        Get
            Return Item(ItemTypes.PulseTypicalMaxWidthWidth)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.PulseTypicalMaxWidthWidth) = value
        End Set
    End Property

    ''' <summary>
    ''' This property opens twelve internal-channel pulse properties, which are followed by twelve
    ''' external-channel ones. They differ only in the item type they pass on. All twenty-four types
    ''' are in DefaultItemTypes, so a new measurement has every one of them, each holding Nothing.
    ''' </summary>
    <XmlIgnore()> Public Property InternalDoseChannelPulseAllAverageDose() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseAllAverageDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseAllAverageDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseAllAverageDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseAllAverageDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseAllAverageDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseAllMinWidthDose() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseAllMinWidthDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseAllMinWidthDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseAllMinWidthDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseAllMinWidthDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseAllMinWidthDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseAllMaxWidthDose() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseAllMaxWidthDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseAllMaxWidthDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseAllMaxWidthDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseAllMaxWidthDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseAllMaxWidthDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseTypicalAverageDose() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseTypicalAverageDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseTypicalAverageDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseTypicalAverageDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseTypicalAverageDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseTypicalAverageDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseTypicalMinWidthDose() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseTypicalMinWidthDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseTypicalMinWidthDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseTypicalMinWidthDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseTypicalMinWidthDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseTypicalMinWidthDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseTypicalMaxWidthDose() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseTypicalMaxWidthDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseTypicalMaxWidthDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property InternalDoseChannelPulseTypicalMaxWidthDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.InternalDoseChannelPulseTypicalMaxWidthDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.InternalDoseChannelPulseTypicalMaxWidthDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseAllAverageDose() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseAllAverageDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseAllAverageDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseAllAverageDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseAllAverageDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseAllAverageDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseAllMinWidthDose() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseAllMinWidthDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseAllMinWidthDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseAllMinWidthDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseAllMinWidthDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseAllMinWidthDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseAllMaxWidthDose() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseAllMaxWidthDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseAllMaxWidthDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseAllMaxWidthDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseAllMaxWidthDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseAllMaxWidthDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseTypicalAverageDose() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseTypicalAverageDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseTypicalAverageDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseTypicalAverageDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseTypicalAverageDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseTypicalAverageDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseTypicalMinWidthDose() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseTypicalMinWidthDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseTypicalMinWidthDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseTypicalMinWidthDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseTypicalMinWidthDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseTypicalMinWidthDoseRate) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseTypicalMaxWidthDose() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDose)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDose) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ExternalDoseChannelPulseTypicalMaxWidthDoseRate() As MeasurementItem
        Get
            Return Item(ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDoseRate)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ExternalDoseChannelPulseTypicalMaxWidthDoseRate) = value
        End Set
    End Property

    ''' <summary>
    ''' UserSetkV is the first of the UserTextItemTypes. On a new measurement it and the next six
    ''' properties hold an empty String, not Nothing.
    ''' </summary>
    <XmlIgnore()> Public Property UserSetkV() As MeasurementItem
        Get
            Return Item(ItemTypes.UserSetkV)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.UserSetkV) = value
        End Set
    End Property

    <XmlIgnore()> Public Property UserSetmA() As MeasurementItem
        Get
            Return Item(ItemTypes.UserSetmA)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.UserSetmA) = value
        End Set
    End Property

    <XmlIgnore()> Public Property UserSetTime() As MeasurementItem
        Get
            Return Item(ItemTypes.UserSetTime)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.UserSetTime) = value
        End Set
    End Property

    <XmlIgnore()> Public Property UserSetmAs() As MeasurementItem
        Get
            Return Item(ItemTypes.UserSetmAs)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.UserSetmAs) = value
        End Set
    End Property

    <XmlIgnore()> Public Property UserSetSSD() As MeasurementItem
        Get
            Return Item(ItemTypes.UserSetSSD)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.UserSetSSD) = value
        End Set
    End Property

    ''' <summary>
    ''' The property name lacks "Set", but it reads and writes the UserSetLocation item, so a search
    ''' by the item type's name does not find this property.
    ''' </summary>
    <XmlIgnore()> Public Property UserLocation() As MeasurementItem
        Get
            Return Item(ItemTypes.UserSetLocation)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.UserSetLocation) = value
        End Set
    End Property

    ''' <summary>
    ''' Likewise, this property reads and writes the UserSetComment item; both it and UserLocation
    ''' start as "".
    ''' </summary>
    <XmlIgnore()> Public Property UserComment() As MeasurementItem
        Get
            Return Item(ItemTypes.UserSetComment)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.UserSetComment) = value
        End Set
    End Property

    ''' <summary>
    ''' The three Mammo items and ModalityType are in DefaultItemTypes but have no case in
    ''' DefaultValue, so they start as Nothing.
    ''' </summary>
    <XmlIgnore()> Public Property MammoAnodeFilterCombination() As MeasurementItem
        Get
            Return Item(ItemTypes.MammoAnodeFilterCombination)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.MammoAnodeFilterCombination) = value
        End Set
    End Property

    <XmlIgnore()> Public Property MammoAnodeMaterial() As MeasurementItem
        Get
            Return Item(ItemTypes.MammoAnodeMaterial)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.MammoAnodeMaterial) = value
        End Set
    End Property

    <XmlIgnore()> Public Property MammoFilterMaterial() As MeasurementItem
        Get
            Return Item(ItemTypes.MammoFilterMaterial)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.MammoFilterMaterial) = value
        End Set
    End Property

    <XmlIgnore()> Public Property ModalityType() As MeasurementItem
        Get
            Return Item(ItemTypes.ModalityType)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.ModalityType) = value
        End Set
    End Property

    ''' <summary>
    ''' Both time-trigger items start as Nothing. They live in the item list and are separate from
    ''' the TimeTriggerSections list, which XmlSerializer writes as an element of its own.
    ''' </summary>
    <XmlIgnore()> Public Property TimeTriggerStartTime() As MeasurementItem
        Get
            Return Item(ItemTypes.TimeTriggerStartTime)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.TimeTriggerStartTime) = value
        End Set
    End Property

    <XmlIgnore()> Public Property TimeTriggerEndTime() As MeasurementItem
        Get
            Return Item(ItemTypes.TimeTriggerEndTime)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.TimeTriggerEndTime) = value
        End Set
    End Property

    ''' <summary>
    ''' TubeType is the last entry of DefaultItemTypes. On a new measurement its item is last in
    ''' Items until InitItem or the Item setter appends another type.
    ''' </summary>
    <XmlIgnore()> Public Property TubeType() As MeasurementItem
        Get
            Return Item(ItemTypes.TubeType)
        End Get
        Set(ByVal value As MeasurementItem)
            Item(ItemTypes.TubeType) = value
        End Set
    End Property

#End Region

End Class
