' Converts a MultiMeterConnector.Measurement into the program's own Measurement and also declares
' SensorDescription, a holder of plain public fields. Convert creates or reuses Dest and fills it
' in place: configuration first, then one ConvertDetail call per result item with unit scaling,
' then waves, pulse sections and time-trigger sections, and last the modality, tube and
' anode/filter items. Calling it again with the same Dest refreshes the same items, and change
' flags are worked out against the values left by the earlier call. Once Dest is marked completed,
' later calls return it untouched. Runtime errors inside Convert are skipped statement by
' statement, so a missing item only leaves that item unset.
#Region " Sensor Description "
Public Class SensorDescription
    Public Name As String
    Public Serial As String
    Public Calibration As String
    ''' <summary>
    ''' CalibrationType records whether the calibration was chosen automatically or taken from a
    ''' list; none of these fields is checked when it is set.
    ''' </summary>
    Public CalibrationType As CalibrationTypes
    Public Enum CalibrationTypes
        Auto
        FromList
    End Enum
End Class
#End Region

#Region " Measurement Connector "
''' <summary>
''' All members are Shared, and the private constructor below keeps the class from being
''' instantiated.
''' </summary>
Public Class MeasurementConverter
    Private Sub New()

    End Sub
#Region " Convert Measurement "
    ''' <summary>
    ''' Returns Nothing only when Source is Nothing. Dest is ByRef, so when the caller passes
    ''' Nothing the newly built Measurement is handed back through the argument as well as the
    ''' return value.
    ''' </summary>
    Public Shared Function Convert(ByVal Source As MultiMeterConnector.Measurement, _
     ByRef Dest As Measurement) As Measurement
        If Source Is Nothing Then
            Return Nothing
        End If
        If Dest Is Nothing Then
            Dest = New Measurement(Version.GetMultiMeterVersionInfos)
        End If
        ' From here on, any runtime error, such as a Nothing sub-object in Source or Dest, skips
        ' only the failing statement and conversion carries on with the next line.
        On Error Resume Next
        If Dest.Completed.Value = True Then Return Dest
#Region " Convert Summary "
#Region " Measurement Configuration "
        ' Runs first, so the detector and sensor items it initialises exist before anything reads
        ' them.
        ConvertConfiguration(Source, Dest)
#End Region
        ' Any source mode other than FreeRun, including new or unknown modes, ends up as
        ' Triggered.
        Dest.TriggerMode = Measurement.TriggerModes.Triggered
        If Source.TriggerMode = MultiMeterConnector.Measurement.TriggerModes.FreeRun Then
            Dest.TriggerMode = Measurement.TriggerModes.FreeRun
        End If
        ' ConvertDetail picks its branch from the runtime type of each source value. Only Boolean,
        ' ResultItem, Long and String are copied; any other type deactivates the item.
        ConvertDetail(Source.Completed, Dest.Completed, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.BackgroundCompensated, Dest.BackgroundCompensated, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.DurationFiltered, Dest.DurationFiltered, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.TimeTriggerStart, Dest.TimeTriggerStartTime, MeasurementItem.BaseUnits.Second)
        ConvertDetail(Source.TimeTriggerEnd, Dest.TimeTriggerEndTime, MeasurementItem.BaseUnits.Second)

        ConvertDetail(Source.StartTime, Dest.StartTime, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.Duration, Dest.Duration, MeasurementItem.BaseUnits.Second)

        ConvertDetail(Source.InternalDoseChannel.Dose, Dest.InternalDoseChannelDose, MeasurementItem.BaseUnits.Gray)
        ConvertDetail(Source.InternalDoseChannel.Rate, Dest.InternalDoseChannelDoseRate, MeasurementItem.BaseUnits.Gray)
        ConvertDetail(Source.InternalDoseChannel.OnlineRate, Dest.InternalDoseChannelOnlineRate, MeasurementItem.BaseUnits.Gray)
        ConvertDetail(Source.ExternalDoseChannel1.Dose, Dest.ExternalDoseChannelDose, MeasurementItem.BaseUnits.Gray)
        ConvertDetail(Source.ExternalDoseChannel1.Rate, Dest.ExternalDoseChannelDoseRate, MeasurementItem.BaseUnits.Gray)
        ConvertDetail(Source.ExternalDoseChannel1.OnlineRate, Dest.ExternalDoseChannelOnlineRate, MeasurementItem.BaseUnits.Gray)
        ConvertDetail(Source.DoseRatio, Dest.DoseRatio, MeasurementItem.BaseUnits.None)

        ConvertDetail(Source.ChannelCountRateOverflow, Dest.ChannelCountRateOverflow, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.MeasurementMemoryOverflow, Dest.MeasurementMemoryOverflow, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.TransmissionGap, Dest.TransmissionGap, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.TransmissionGapLineCount, Dest.TransmissionGapLineCount, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.MeasurementFailure, Dest.MeasurementFailure, MeasurementItem.BaseUnits.None)

        ConvertDetail(Source.ValidkVValues, Dest.ValidkVValues, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.ValidkVWave, Dest.ValidkVWave, MeasurementItem.BaseUnits.None)


        ' ConvertDetail has just overwritten Value from the source, so this scaling is applied to
        ' fresh data. A source of 80 becomes 80000 in the Volt base unit, and the same factor is
        ' used for kVp and PPV below.
        ConvertDetail(Source.AvekV, Dest.AvekV, MeasurementItem.BaseUnits.Volt)
        If Not Dest.AvekV Is Nothing Then
            Dest.AvekV.Value *= 1000
        End If

        ' Divides by 1000 for the Meter base unit, so a source of 2.5 becomes 0.0025. Filtration
        ' is scaled the same way below.
        ConvertDetail(Source.HVL, Dest.HVL, MeasurementItem.BaseUnits.Meter)
        If Not Dest.HVL Is Nothing Then
            Dest.HVL.Value /= 1000
        End If

        ConvertDetail(Source.Filtration, Dest.Filtration, MeasurementItem.BaseUnits.Meter)
        If Not Dest.Filtration Is Nothing Then
            Dest.Filtration.Value /= 1000
        End If

        ConvertDetail(Source.kVp, Dest.kVp, MeasurementItem.BaseUnits.Volt)
        If Not Dest.kVp Is Nothing Then
            Dest.kVp.Value *= 1000
        End If

        ConvertDetail(Source.PPV, Dest.PPV, MeasurementItem.BaseUnits.Volt)
        If Not Dest.PPV Is Nothing Then
            Dest.PPV.Value *= 1000
        End If

        ConvertDetail(Source.Pulsed, Dest.Pulsed, MeasurementItem.BaseUnits.None)

        ConvertDetail(Source.Pulses.PulseCount, Dest.PulseAllCount, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.Pulses.Average.Width, Dest.PulseAllAverageWidth, MeasurementItem.BaseUnits.Second)
        ConvertDetail(Source.Pulses.MaxWidth.Width, Dest.PulseAllMaxWidthWidth, MeasurementItem.BaseUnits.Second)
        ConvertDetail(Source.Pulses.MinWidth.Width, Dest.PulseAllMinWidthWidth, MeasurementItem.BaseUnits.Second)

        ConvertDetail(Source.TypicalPulses.PulseCount, Dest.PulseTypicalCount, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.TypicalPulses.Average.Width, Dest.PulseTypicalAverageWidth, MeasurementItem.BaseUnits.Second)
        ConvertDetail(Source.TypicalPulses.Average.Pause, Dest.PulseTypicalAveragePause, MeasurementItem.BaseUnits.Second)
        ConvertDetail(Source.TypicalPulses.Average.PulseRate, Dest.PulseTypicalAveragePulseRate, MeasurementItem.BaseUnits.Hertz)
        ConvertDetail(Source.TypicalPulses.MaxWidth.Width, Dest.PulseTypicalMaxWidthWidth, MeasurementItem.BaseUnits.Second)
        ConvertDetail(Source.TypicalPulses.MinWidth.Width, Dest.PulseTypicalMinWidthWidth, MeasurementItem.BaseUnits.Second)

        With Source.InternalDoseChannel.AllPulses
            ConvertDetail(.Average.Dose, Dest.InternalDoseChannelPulseAllAverageDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.Average.Rate, Dest.InternalDoseChannelPulseAllAverageDoseRate, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MinWidth.Dose, Dest.InternalDoseChannelPulseAllMinWidthDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MinWidth.Rate, Dest.InternalDoseChannelPulseAllMinWidthDoseRate, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MaxWidth.Dose, Dest.InternalDoseChannelPulseAllMaxWidthDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MaxWidth.Rate, Dest.InternalDoseChannelPulseAllMaxWidthDoseRate, MeasurementItem.BaseUnits.Gray)
        End With

        With Source.InternalDoseChannel.TypicalPulses
            ConvertDetail(.Average.Dose, Dest.InternalDoseChannelPulseTypicalAverageDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.Average.Rate, Dest.InternalDoseChannelPulseTypicalAverageDoseRate, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MinWidth.Dose, Dest.InternalDoseChannelPulseTypicalMinWidthDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MinWidth.Rate, Dest.InternalDoseChannelPulseTypicalMinWidthDoseRate, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MaxWidth.Dose, Dest.InternalDoseChannelPulseTypicalMaxWidthDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MaxWidth.Rate, Dest.InternalDoseChannelPulseTypicalMaxWidthDoseRate, MeasurementItem.BaseUnits.Gray)
        End With

        With Source.ExternalDoseChannel1.AllPulses
            ConvertDetail(.Average.Dose, Dest.ExternalDoseChannelPulseAllAverageDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.Average.Rate, Dest.ExternalDoseChannelPulseAllAverageDoseRate, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MinWidth.Dose, Dest.ExternalDoseChannelPulseAllMinWidthDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MinWidth.Rate, Dest.ExternalDoseChannelPulseAllMinWidthDoseRate, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MaxWidth.Dose, Dest.ExternalDoseChannelPulseAllMaxWidthDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MaxWidth.Rate, Dest.ExternalDoseChannelPulseAllMaxWidthDoseRate, MeasurementItem.BaseUnits.Gray)
        End With
        With Source.ExternalDoseChannel1.TypicalPulses
            ConvertDetail(.Average.Dose, Dest.ExternalDoseChannelPulseTypicalAverageDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.Average.Rate, Dest.ExternalDoseChannelPulseTypicalAverageDoseRate, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MinWidth.Dose, Dest.ExternalDoseChannelPulseTypicalMinWidthDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MinWidth.Rate, Dest.ExternalDoseChannelPulseTypicalMinWidthDoseRate, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MaxWidth.Dose, Dest.ExternalDoseChannelPulseTypicalMaxWidthDose, MeasurementItem.BaseUnits.Gray)
            ConvertDetail(.MaxWidth.Rate, Dest.ExternalDoseChannelPulseTypicalMaxWidthDoseRate, MeasurementItem.BaseUnits.Gray)
        End With

        ' Must follow the ConvertDetail calls, because every typed branch of ConvertDetail resets
        ' IsTimeBased to False. If this block moved above them, the rate items would lose the
        ' flag.
        With Dest
            .InternalDoseChannelDoseRate.IsTimeBased = True
            .InternalDoseChannelOnlineRate.IsTimeBased = True
            .ExternalDoseChannelDoseRate.IsTimeBased = True
            .ExternalDoseChannelOnlineRate.IsTimeBased = True

            .InternalDoseChannelPulseAllAverageDoseRate.IsTimeBased = True
            .InternalDoseChannelPulseAllMinWidthDoseRate.IsTimeBased = True
            .InternalDoseChannelPulseAllMaxWidthDoseRate.IsTimeBased = True

            .InternalDoseChannelPulseTypicalAverageDoseRate.IsTimeBased = True
            .InternalDoseChannelPulseTypicalMinWidthDoseRate.IsTimeBased = True
            .InternalDoseChannelPulseTypicalMaxWidthDoseRate.IsTimeBased = True

            .ExternalDoseChannelPulseAllAverageDoseRate.IsTimeBased = True
            .ExternalDoseChannelPulseAllMinWidthDoseRate.IsTimeBased = True
            .ExternalDoseChannelPulseAllMaxWidthDoseRate.IsTimeBased = True

            .ExternalDoseChannelPulseTypicalAverageDoseRate.IsTimeBased = True
            .ExternalDoseChannelPulseTypicalMinWidthDoseRate.IsTimeBased = True
            .ExternalDoseChannelPulseTypicalMaxWidthDoseRate.IsTimeBased = True
        End With

        ConvertDetail(Source.kVWaveOutOfRange, Dest.kVWaveOutOfRange, MeasurementItem.BaseUnits.None)
        ConvertDetail(Source.FiltrationOutOfRange, Dest.FiltrationOutOfRange, MeasurementItem.BaseUnits.None)

#End Region

#Region "Waves"
        ' Waves and sections are appended to Dest's lists only once the source has finished. The
        ' early return at the top keeps a completed Dest from getting a second set of appends on
        ' later calls.
        If Source.Completed = True Then
            ConvertOfflineWaves(Source, Dest)
            ConvertPulseSections(Source, Dest)
            ConvertTimeTriggerSections(Source, Dest)
        End If
#End Region

        ' Stores the modality as the enum member's name, so the text changes if the enum member is
        ' renamed.
        With Dest.ModalityType
            .IsActive = True
            .IsValid = True
            .Value = Source.ModalityType.ToString
        End With

        With Dest.TubeType
            ' A negative TubeID marks the item inactive, but the item is still flagged valid and
            ' its Value is still filled from GetTubeName.
            If Source.TubeID < 0 Then
                .IsActive = False
            Else
                .IsActive = True
            End If
            .IsValid = True
            .Value = MultiMeterConnector.kVCoefficientSet.GetTubeName(Source.TubeID, Source.kVCoefficientsSetName)
        End With

        ' With valid kV values, filter material is reported for every modality, and anode and
        ' combination are reported only for Mammo. Without valid kV values, all three are reported
        ' only for Mammo, so a non-Mammo measurement with invalid kV values gets none.
        If Source.ValidkVValues = True Then
            ' Turn on Anode Target and Filter Material reporting if KV values are OK
            ConvertAnodeFilterMaterial(Source.FilterMaterial, Dest.MammoFilterMaterial)
            If Source.ModalityType = MultiMeterConnector.Measurement.Modality.Mammo Then
                ConvertAnodeFilterMaterial(Source.AnodeMaterial, Dest.MammoAnodeMaterial)
                ConvertCombinedAnodeFilterMaterial(Source.AnodeMaterial, Source.FilterMaterial, Dest.MammoAnodeFilterCombination)
            End If
        Else
            If Source.ModalityType = MultiMeterConnector.Measurement.Modality.Mammo Then
                ConvertAnodeFilterMaterial(Source.FilterMaterial, Dest.MammoFilterMaterial)
                ConvertAnodeFilterMaterial(Source.AnodeMaterial, Dest.MammoAnodeMaterial)
                ConvertCombinedAnodeFilterMaterial(Source.AnodeMaterial, Source.FilterMaterial, Dest.MammoAnodeFilterCombination)
            End If
        End If

        ' Restores normal error raising before returning, so errors in the caller are not
        ' swallowed.
        On Error GoTo 0
        Return Dest
    End Function

    ''' <summary>
    ''' A material of 0 still makes the item active but not valid. Value is the enum's ToString,
    ''' which gives the numeric text for a value with no named member.
    ''' </summary>
    Private Shared Sub ConvertAnodeFilterMaterial(ByVal material As MultiMeterConnector.kVCoefficientSet.AnodeFilterID, ByVal item As MeasurementItem)
        With item
            .IsActive = True
            .IsValid = CBool(material <> 0)
            .Value = material.ToString
        End With
    End Sub


    ''' <summary>
    ''' Value joins both names, for example "A / B". The item is valid only when both materials are
    ''' non-zero, and either being 0 makes it invalid while it stays active.
    ''' </summary>
    Private Shared Sub ConvertCombinedAnodeFilterMaterial(ByVal anodeMaterial As MultiMeterConnector.kVCoefficientSet.AnodeFilterID, _
                                                          ByVal filterMaterial As MultiMeterConnector.kVCoefficientSet.AnodeFilterID, _
                                                          ByVal item As MeasurementItem)

        With item
            .IsActive = True
            .IsValid = CBool(anodeMaterial <> 0) And CBool(filterMaterial <> 0)
            .Value = anodeMaterial.ToString & " / " & filterMaterial.ToString
        End With

    End Sub

    ''' <summary>
    ''' Dest is ByRef but never reassigned, so only its properties change. A Nothing Dest is
    ''' ignored. A Nothing Source deactivates Dest but leaves its previous Value and BaseUnit in
    ''' place.
    ''' </summary>
    Private Shared Sub ConvertDetail(ByVal Source As Object, _
      ByRef Dest As MeasurementItem, _
      ByVal Unit As MeasurementItem.BaseUnits)


        If Dest Is Nothing Then Exit Sub
        If Source Is Nothing Then
            Dest.IsActive = False
            Exit Sub
        End If

        ' For plain Booleans, IsChanged compares the old Value with the new one before
        ' overwriting. A Value still at Nothing converts to False, so a first True reads as
        ' changed and a first False does not.
        If TypeOf Source Is Boolean Then
            With Dest
                .IsActive = True
                .IsTimeBased = False
                .IsValid = True
                .IsChanged = (CBool(.Value) <> CBool(Source))
                .Value = Source
                .BaseUnit = Unit
            End With
        ElseIf TypeOf Source Is MultiMeterConnector.Measurement.ResultItem Then
            Dim mi As MultiMeterConnector.Measurement.ResultItem = Source
            With Dest
                .IsActive = mi.Active
                .IsTimeBased = False
                .IsValid = mi.IsValid
                .SignificantDigitCount = mi.SignificantDigitCount
                .Value = mi.Value
                .IsChanged = mi.Changed
                .BaseUnit = Unit
            End With
        ElseIf TypeOf Source Is Long Then
            With Dest
                .IsActive = True
                .IsTimeBased = False
                .IsValid = True
                .IsChanged = (CInt(.Value) <> CInt(Source))
                .Value = Source
                .BaseUnit = Unit
            End With
        ElseIf TypeOf Source Is String Then
            With Dest
                .IsActive = True
                .IsTimeBased = False
                .IsValid = True
                .IsChanged = (.Value <> Source)
                .Value = Source
                .BaseUnit = Unit
            End With
        Else
            Dest.IsActive = False
            Dest.BaseUnit = Unit
        End If

    End Sub

#End Region

#Region " Waveforms "
    ''' <summary>
    ''' Waves whose channel is not Multi or External1 are dropped.
    ''' </summary>
    Private Shared Sub ConvertOfflineWaves(ByVal Source As MultiMeterConnector.Measurement, _
      ByRef Dest As Measurement)
        Dim srcW As MultiMeterConnector.Waveform
        Dim w As Wave
        ' Every wave goes through ConvertWave, and entries that come back as Nothing (unsupported
        ' channels) are skipped, so Dest.Waves can end up shorter than Source.Waves.
        For Each srcW In Source.Waves
            w = ConvertWave(srcW)
            If Not w Is Nothing Then
                Dest.Waves.Add(w)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A source channel other than Multi or External1 yields Nothing, and callers skip it. A
    ''' waveform type not listed leaves SourceBaseUnit and SourceItemType at their defaults.
    ''' </summary>
    Public Shared Function ConvertWave(ByVal SrcWave As MultiMeterConnector.Waveform) As Wave
        ' The base unit depends only on the waveform type. Scope waves get ScopeVolt whichever
        ' channel they come from.
        Dim w As New Wave
        ' Scope waveforms map to ScopeVolt and ScopeWave on either channel.
        Select Case SrcWave.WaveformType
            Case MultiMeterConnector.Waveform.WaveformTypes.DoseRate
                w.SourceBaseUnit = MeasurementItem.BaseUnits.Gray
            Case MultiMeterConnector.Waveform.WaveformTypes.kV
                w.SourceBaseUnit = MeasurementItem.BaseUnits.Volt
            Case MultiMeterConnector.Waveform.WaveformTypes.Scope
                w.SourceBaseUnit = MeasurementItem.BaseUnits.ScopeVolt
        End Select

        ' Channel and type together choose the item type. Leaving this Select through Case Else
        ' returns before any timing or sample data is copied.
        Select Case SrcWave.SourceChannel
            Case MultiMeterConnector.Waveform.SourceChannels.Multi
                Select Case SrcWave.WaveformType
                    Case MultiMeterConnector.Waveform.WaveformTypes.DoseRate
                        w.SourceItemType = Measurement.ItemTypes.InternalDoseRateWave
                    Case MultiMeterConnector.Waveform.WaveformTypes.kV
                        w.SourceItemType = Measurement.ItemTypes.InternalkVWave
                    Case MultiMeterConnector.Waveform.WaveformTypes.Scope
                        w.SourceItemType = Measurement.ItemTypes.ScopeWave
                End Select
            Case MultiMeterConnector.Waveform.SourceChannels.External1
                Select Case SrcWave.WaveformType
                    Case MultiMeterConnector.Waveform.WaveformTypes.DoseRate
                        w.SourceItemType = Measurement.ItemTypes.ExternalDoseRateWave
                    Case MultiMeterConnector.Waveform.WaveformTypes.kV
                        w.SourceItemType = Measurement.ItemTypes.ExternalkVWave
                    Case MultiMeterConnector.Waveform.WaveformTypes.Scope
                        w.SourceItemType = Measurement.ItemTypes.ScopeWave
                End Select
            Case Else
                Return Nothing
        End Select

        ' Timing, range, sample interval and samples are copied field by field, with EndTime
        ' mapped to StopTime and ValueMin/ValueMax to MinValue/MaxValue.
        w.StartTime = SrcWave.StartTime
        w.StopTime = SrcWave.EndTime
        w.Duration = SrcWave.Duration
        w.MinValue = SrcWave.ValueMin
        w.MaxValue = SrcWave.ValueMax
        w.SampleInterval = SrcWave.SampleInterval
        w.Samples = SrcWave.WaveArray

        Return w
    End Function
    ''' <summary>
    ''' Never returns Nothing: a Nothing input gives an empty list, and waves on unsupported
    ''' channels are left out as in ConvertOfflineWaves.
    ''' </summary>
    Public Shared Function ConvertWaves(ByVal WaveList As List(Of MultiMeterConnector.Waveform)) As List(Of Wave)
        Dim l As New List(Of Wave)
        If WaveList Is Nothing Then Return l

        Dim w As Wave
        Dim SrcWave As MultiMeterConnector.Waveform
        For Each SrcWave In WaveList
            w = ConvertWave(SrcWave)
            If Not (w Is Nothing) Then
                l.Add(w)
            End If
        Next

        Return l
    End Function
#End Region

#Region " Pulses and TimeTriggers "

    Private Shared Sub ConvertPulseSections(ByVal Source As MultiMeterConnector.Measurement, _
         ByRef Dest As Measurement)
        ' Requires at least two pulse sections. A measurement with a single pulse section adds
        ' none to Dest.
        If Source.PulseSections.Count <= 1 Then Exit Sub
        Dim srcP As MultiMeterConnector.Measurement.DosePulse
        Dim p As PulseSection

        ' Each source pulse becomes a new PulseSection. The main sensor maps to the MainSensor
        ' fields and the optional sensor to the OptionalSensor fields.
        For Each srcP In Source.PulseSections
            p = New PulseSection
            With p
                .StartWaveIndex = srcP.WaveStartIndex
                .StopWaveIndex = srcP.WaveStopIndex

                .StartTime = srcP.StartTime
                .EndTime = srcP.EndTime
                .Duration = srcP.Duration
                .IsTypical = srcP.IsTypical

                .MainSensorDose = srcP.MainSensorDose
                .MainSensorDoseRate = srcP.MainSensorRate
                .OptionalSensorDose = srcP.OptionalSensorDose
                .OptionalSensorRate = srcP.OptionalSensorRate

                .PulseIndex = srcP.PulseIndex
            End With
            Dest.PulseSections.Add(p)
        Next
    End Sub

    Private Shared Sub ConvertTimeTriggerSections(ByVal Source As MultiMeterConnector.Measurement, _
         ByRef Dest As Measurement)
        ' Unlike pulse sections, a single time-trigger section is enough to be copied.
        If Source.TimeTriggerSections.Count <= 0 Then Exit Sub
        Dim srcP As MultiMeterConnector.Measurement.DosePulse
        Dim p As Section

        For Each srcP In Source.TimeTriggerSections
            p = New Section
            With p
                .StartWaveIndex = srcP.WaveStartIndex
                .StopWaveIndex = srcP.WaveStopIndex

                .StartTime = srcP.StartTime
                .EndTime = srcP.EndTime
                .Duration = srcP.Duration

                ' Time-trigger sections carry no dose values, only wave indices and timing. They
                ' are tagged with base unit Gray and item type TimeTrigger so they can be told
                ' apart from pulse sections.
                .BaseUnit = MeasurementItem.BaseUnits.Gray
                .ItemType = Measurement.ItemTypes.TimeTrigger
            End With
            Dest.TimeTriggerSections.Add(p)
        Next
    End Sub
#End Region

#Region " Configuration "
    ''' <summary>
    ''' Each configuration block is built only when Dest has none yet, so the first call fixes
    ''' detector and optional-sensor details and later calls leave them alone. When the source lacks
    ''' a detector or sensor, the matching Dest entry is cleared. The main dose sensor's calibration
    ''' and items are refreshed on every call.
    ''' </summary>
    Public Shared Sub ConvertConfiguration(ByVal Source As MultiMeterConnector.Measurement, _
       ByRef Dest As Measurement)
        Dim DestDetector As MeasurementConfiguration.DetectorInfo
        Dim MItem As MeasurementItem
        If Not Source.Detector Is Nothing Then
            If Dest.Configuration.Detector Is Nothing Then
                Dest.Configuration.Detector = New MeasurementConfiguration.DetectorInfo
                DestDetector = Dest.Configuration.Detector
                DestDetector.ConfigID = Source.Detector.ConfigID
                ' Pads major and minor to two digits each, so major 3 and minor 7 become "03.07".
                DestDetector.FirmwareVersion = String.Format("{0:00}.{1:00}", Source.Detector.FirmwareMajorVersion, Source.Detector.FirmwareMinorVersion)
                DestDetector.Name = Source.Detector.Name
                DestDetector.Serial = Source.Detector.Serial
                DestDetector.CalibrationCRC = CType(Source.Detector.CalibrationCRC, UInteger)
                DestDetector.CalibrationDate = Source.Detector.CalibrationDate
                With DestDetector
                    ' A detector type not listed here leaves Type at its default. The source type
                    ' Other maps to OEMMeter.
                    Select Case Source.Detector.Type
                        Case MultiMeterConnector.Detector.DetectorTypes.DoseMeter : .Type = MeasurementConfiguration.DetectorInfo.DetectorTypes.DoseMeter
                        Case MultiMeterConnector.Detector.DetectorTypes.kVMeter : .Type = MeasurementConfiguration.DetectorInfo.DetectorTypes.kVMeter
                        Case MultiMeterConnector.Detector.DetectorTypes.MammoMeter : .Type = MeasurementConfiguration.DetectorInfo.DetectorTypes.MammoMeter
                        Case MultiMeterConnector.Detector.DetectorTypes.MultiMeter : .Type = MeasurementConfiguration.DetectorInfo.DetectorTypes.MultiMeter
                        Case MultiMeterConnector.Detector.DetectorTypes.Other : .Type = MeasurementConfiguration.DetectorInfo.DetectorTypes.OEMMeter
                        Case MultiMeterConnector.Detector.DetectorTypes.RadMammometer : .Type = MeasurementConfiguration.DetectorInfo.DetectorTypes.RadMammoMeter
                    End Select
                End With
                ' Each item is initialised before it is passed ByRef to ConvertDetail. Without
                ' this, ConvertDetail would see Nothing and return without doing anything.
                Dest.InitItem(Measurement.ItemTypes.DetectorSerial)
                ConvertDetail(Source.Detector.Serial, Dest.Item(Measurement.ItemTypes.DetectorSerial), MeasurementItem.BaseUnits.None)

                Dest.InitItem(Measurement.ItemTypes.DetectorName)
                ConvertDetail(Source.Detector.Name, Dest.Item(Measurement.ItemTypes.DetectorName), MeasurementItem.BaseUnits.None)

            End If
        Else
            Dest.Configuration.Detector = Nothing
        End If


        If Not Source.MainDoseSensor Is Nothing Then
            If Dest.Configuration.MultiDoseSensor Is Nothing Then
                Dest.Configuration.MultiDoseSensor = New MeasurementConfiguration.SensorInfo
                With Dest.Configuration.MultiDoseSensor
                    .BaseUnit = Source.MainDoseSensor.BaseUnitString
                    .Calibration = Source.MainDoseSensor.CurrentCalibration.Name
                    .Name = Source.MainDoseSensor.Name
                    .Serial = Source.MainDoseSensor.Serial
                End With
            End If
            ' Overrides the calibration name set when the sensor info was created, on every call.
            ' An auto-calibrated sensor reports the literal text "Auto" instead of its current
            ' calibration's name.
            If Source.MainDoseAutoCalibrated Then
                Dest.Configuration.MultiDoseSensor.Calibration = "Auto"
            Else
                Dest.Configuration.MultiDoseSensor.Calibration = Source.MainDoseSensor.CurrentCalibration.Name
            End If
            Dest.InitItem(Measurement.ItemTypes.SensorName)
            ' The SensorName item always gets the fixed text "Multi Sensor"; the sensor's own name
            ' goes only into Configuration.MultiDoseSensor.Name.
            ConvertDetail("Multi Sensor", Dest.Item(Measurement.ItemTypes.SensorName), MeasurementItem.BaseUnits.None)
            Dest.InitItem(Measurement.ItemTypes.SensorCalibration)
            ' Reads the calibration back from Configuration so the item shows the same "Auto" or
            ' calibration name that was just set.
            ConvertDetail(Dest.Configuration.MultiDoseSensor.Calibration, Dest.Item(Measurement.ItemTypes.SensorCalibration), MeasurementItem.BaseUnits.None)
            Dest.InitItem(Measurement.ItemTypes.SensorSerial)
            ConvertDetail(Source.MainDoseSensor.Serial, Dest.Item(Measurement.ItemTypes.SensorSerial), MeasurementItem.BaseUnits.None)
        Else
            Dest.Configuration.MultiDoseSensor = Nothing
        End If

        If Not Source.OptionalSensor Is Nothing Then
            If Dest.Configuration.OptionalSensor Is Nothing Then
                Dest.Configuration.OptionalSensor = New MeasurementConfiguration.SensorInfo
                With Dest.Configuration.OptionalSensor
                    .BaseUnit = Source.OptionalSensor.BaseUnitString
                    .Calibration = Source.OptionalSensor.CurrentCalibration.Name
                    .Name = Source.OptionalSensor.Name
                    .Serial = Source.OptionalSensor.Serial
                End With
                ' Unlike the main sensor, the optional sensor's items are initialised and filled
                ' only when its info is first created, so later calls do not refresh them.
                Dest.InitItem(Measurement.ItemTypes.ExternalSensorName)
                ConvertDetail(Source.OptionalSensor.Name, Dest.Item(Measurement.ItemTypes.ExternalSensorName), MeasurementItem.BaseUnits.None)
                Dest.InitItem(Measurement.ItemTypes.ExternalSensorCalibration)
                ConvertDetail(Source.OptionalSensor.CurrentCalibration.Name, Dest.Item(Measurement.ItemTypes.ExternalSensorCalibration), MeasurementItem.BaseUnits.None)
                Dest.InitItem(Measurement.ItemTypes.ExternalSensorSerial)
                ConvertDetail(Source.OptionalSensor.Serial, Dest.Item(Measurement.ItemTypes.ExternalSensorSerial), MeasurementItem.BaseUnits.None)
            End If

        Else
            Dest.Configuration.OptionalSensor = Nothing
        End If

    End Sub

#End Region
End Class
#End Region
