' Converts a finished CyriVan measurement result, together with its raw device measurement, into
' the connector's Measurement model by filling a caller-supplied object in place. Convert first
' copies configuration-derived fields and scalar results, and ConvertDetailResultSet and
' ConvertTimeDetail attach a validity flag and a significant-digit count to each value. Channel
' index 3 feeds the internal dose channel and index 4 the first external channel. Only for
' completed results with a valid wave link does it go on to build offline waves, pulse sections
' and time-trigger sections from the session data store, and errors in that stage are logged
' rather than thrown. The shared Threshold value controls whether WaveSmoothing changes the
' dose-rate waves.
Imports CyriVan

''' <summary>
''' Converts a finished CyriVan measurement result into the application's Measurement
''' model.
''' </summary>
Friend Class MeasurementConverter

    ''' <summary>
    ''' The private constructor means the class cannot be instantiated, so all of its work is done
    ''' through shared members.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Fills OutMeas in place and throws MultiMeterException when any argument is Nothing. It
    ''' always returns True otherwise, even when wave conversion fails and is only logged. The dose
    ''' channels are converted before the dose ratio and the kV limits because those later steps
    ''' read the finished channel values.
    ''' </summary>
    Public Shared Function Convert(ByVal MultiMeter As MultiMeter, _
                                   ByVal InMeas As CyriVan.MeasurementResult, _
                                   ByRef OutMeas As Measurement) As Boolean
        Dim lMeas As CyriVan.Measurement
        Dim i As Integer
        If MultiMeter Is Nothing Then
            Throw New MultiMeterConnector.MultiMeter.MultiMeterException("parameter error (MultiMeter)")
        End If
        If InMeas Is Nothing Then
            Throw New MultiMeterConnector.MultiMeter.MultiMeterException("parameter error (InMeas)")
        End If
        If OutMeas Is Nothing Then
            Throw New MultiMeterConnector.MultiMeter.MultiMeterException("parameter error (OutMeas)")
        End If
        ' lMeas supplies device-level facts such as overflow flags, trigger mode, tube, and anode
        ' and filter IDs, while InMeas supplies the computed results.
        lMeas = InMeas.RawMeasurement   'use the raw measurement data from the result

        OutMeas.Detector = MultiMeter.Configuration.Detector

        ' If there is no main dose sensor, OutMeas.MainDoseSensor keeps whatever value it already
        ' had.
        If Not MultiMeter.Measure.MainDoseSensor Is Nothing Then
            ' Stores the result of Clone rather than the sensor object held in MultiMeter.Measure.
            OutMeas.MainDoseSensor = DirectCast(MultiMeter.Measure.MainDoseSensor.Clone, MultiMeterConnector.Sensor)
        End If
        ' Only the first external channel is carried over as the optional sensor; with no external
        ' channels the field is cleared to Nothing.
        If MultiMeter.Measure.ExternalChannels.Count > 0 Then
            OutMeas.OptionalSensor = DirectCast(MultiMeter.Measure.ExternalChannels.Item(0).Clone, MultiMeterConnector.Sensor)
        Else
            OutMeas.OptionalSensor = Nothing
        End If
        OutMeas.Completed = InMeas.Completed
        OutMeas.BackgroundCompensated = InMeas.BackgroundCompensated
        OutMeas.DurationFiltered = lMeas.PostFiltered
        OutMeas.MainDoseAutoCalibrated = InMeas.IsCorrected
        OutMeas.TubeID = lMeas.TubeID
        OutMeas.kVCoefficientsSetName = MultiMeter.Measure.kVCoefficientSet.Name

        If InMeas.IsMammoMeasurement Then
            OutMeas.ModalityType = MultiMeterConnector.Measurement.Modality.Mammo
        Else
            'choose anode ID to (Rad | Flu)
            OutMeas.ModalityType = MultiMeterConnector.Measurement.Modality.RadFlu
        End If
        ' Rad/Flu results always report an Unknown anode and an Al filter. Mammo results cast the
        ' raw AnodeID and FilterID numerically into the AnodeFilterID enum.
        If OutMeas.ModalityType = MultiMeterConnector.Measurement.Modality.RadFlu Then
            OutMeas.AnodeMaterial = MultiMeterConnector.kVCoefficientSet.AnodeFilterID.Unknown
            OutMeas.FilterMaterial = MultiMeterConnector.kVCoefficientSet.AnodeFilterID.Al
        Else
            OutMeas.AnodeMaterial = CType(lMeas.AnodeID, MultiMeterConnector.kVCoefficientSet.AnodeFilterID)
            OutMeas.FilterMaterial = CType(lMeas.FilterID, MultiMeterConnector.kVCoefficientSet.AnodeFilterID)
        End If
        ' Any trigger mode other than TriggerActive or TriggerFreeRun leaves OutMeas.TriggerMode
        ' unchanged.
        If lMeas.TriggerMode = CyriVan.Measurement.TriggerModes.TriggerActive Then
            OutMeas.TriggerMode = MultiMeterConnector.Measurement.TriggerModes.Triggered
        End If
        If lMeas.TriggerMode = CyriVan.Measurement.TriggerModes.TriggerFreeRun Then
            OutMeas.TriggerMode = MultiMeterConnector.Measurement.TriggerModes.FreeRun
        End If

        ' The Date overload handles the start time and the Double overload handles the duration,
        ' so each gets its own digit rule.
        ConvertTimeDetail(InMeas.StartTime, OutMeas.StartTime)
        ConvertTimeDetail(InMeas.FilteredDuration.BaseUnitValue, OutMeas.Duration)
        ' Channel index 3 is the internal dose channel; index 4 below is converted only when an
        ' external channel exists.
        ConvertChannelResults(3, InMeas, OutMeas.InternalDoseChannel)
        If MultiMeter.Measure.ExternalChannels.Count > 0 Then
            ConvertChannelResults(4, InMeas, OutMeas.ExternalDoseChannel1)
        End If
        ' The dose ratio is written only with an external channel present, a valid positive
        ' internal dose and a positive ratio; otherwise OutMeas.DoseRatio keeps its old content.
        ' Both operands of the inner And are evaluated.
        If (MultiMeter.Measure.ExternalChannels.Count > 0) _
           AndAlso ((OutMeas.InternalDoseChannel.Dose.IsValid) _
           And (OutMeas.InternalDoseChannel.Dose.Value > 0)) _
           AndAlso (InMeas.DoseRatio.BaseUnitValue > 0) Then
            ' The ratio takes the coarser precision of the two doses, so internal 3 digits and
            ' external 2 digits give 2.
            i = Math.Min(OutMeas.InternalDoseChannel.Dose.SignificantDigitCount, _
                         OutMeas.ExternalDoseChannel1.Dose.SignificantDigitCount)
            ConvertDetailResultSet(InMeas.DoseRatio, OutMeas.DoseRatio, True, False, i)
        End If

        OutMeas.ChannelCountRateOverflow = lMeas.ChannelOverflow
        OutMeas.MeasurementMemoryOverflow = lMeas.DataStoreOverflow
        OutMeas.TransmissionGap = lMeas.GapError
        OutMeas.TransmissionGapLineCount = lMeas.GapLines
        OutMeas.MeasurementFailure = lMeas.MeasurementFailure
        OutMeas.kVWaveOutOfRange = lMeas.kVOutOfRangeWarning
        OutMeas.FiltrationOutOfRange = lMeas.FiltrationOutOfRange
        OutMeas.ValidkVValues = InMeas.ValidkVValues
        OutMeas.ValidkVWave = lMeas.ValidkVWave

        ' Values below 100 get 3 significant digits and larger ones get 4; for example, 85.2 kV
        ' gives 3 and 120 kV gives 4. HVL and filtration below 10 get 2 digits, otherwise 3. These
        ' results are valid only with valid kV values.
        ConvertDetailResultSet(InMeas.AvekV, OutMeas.AvekV, InMeas.ValidkVValues, False, CType(IIf(InMeas.AvekV.BaseUnitValue < 100, 3, 4), Integer))
        ConvertDetailResultSet(InMeas.HVL, OutMeas.HVL, InMeas.ValidkVValues, False, CType(IIf(InMeas.HVL.BaseUnitValue < 10, 2, 3), Integer))
        ConvertDetailResultSet(InMeas.Filtration, OutMeas.Filtration, InMeas.ValidkVValues, False, CType(IIf(InMeas.Filtration.BaseUnitValue < 10, 2, 3), Integer))
        ' kVp and PPV additionally require a completed measurement to count as valid.
        ConvertDetailResultSet(InMeas.kVp, OutMeas.kVp, InMeas.ValidkVValues And InMeas.Completed, False, CType(IIf(InMeas.kVp.BaseUnitValue < 100, 3, 4), Integer))
        ConvertDetailResultSet(InMeas.kVpp, OutMeas.PPV, InMeas.ValidkVValues And InMeas.Completed, False, CType(IIf(InMeas.kVpp.BaseUnitValue < 100, 3, 4), Integer))

        ' A zero kVp or PPV is marked invalid even when its range validity said it was in range.
        If OutMeas.kVp.Value = 0 Then
            OutMeas.kVp.IsValid = False
        End If

        If OutMeas.PPV.Value = 0 Then
            OutMeas.PPV.IsValid = False
        End If

        ' For a mammo detector without valid kV values, the whole internal dose channel is
        ' invalidated unless the coefficient set's DoseCorrectionLevel is OnAndDisablekV.
        If Not AreMultiSensorDoseAndWaveValid(OutMeas.Detector.MammoAbility, InMeas.ValidkVValues, MultiMeter.Measure.kVCoefficientSet.DoseCorrectionLevel) Then
            OutMeas.InternalDoseChannel.InvalidateAll()
        End If

        'Convert data that is only available when measurement was completed and when data is available.
        Try
            ' Offline data is read from the session data store and needs a complete measurement
            ' span. Any exception in this block, including a non-empty trigger-section list, is
            ' logged as a warning and leaves the waves, pulses and sections partly filled.
            If InMeas.Completed AndAlso lMeas.ValidWaveLink Then
                'offline waves:
                ConvertOfflineWaves(MultiMeter, InMeas, OutMeas)

                ' Pulse summaries and per-pulse sections are produced only for pulsed results.
                If IsPulsed(InMeas) Then
                    ConvertPulseResults(MultiMeter, InMeas, OutMeas)
                End If

                'Time and Pseudo trigger
                If lMeas.PostFiltered Then
                    'convert to multisensor time trigger results
                    ConvertTimeFilter(MultiMeter, InMeas, OutMeas)
                Else
                    'pseudo time trigger from start to end of
                    ConvertPseudoTimeFilter(MultiMeter, InMeas, OutMeas)
                End If

            End If
        Catch ex As Exception
            ' The log entry carries both the message and the stack trace, and Convert still goes
            ' on to return True.
            CyriVan.FileLogger.Write2Log(CyriVan.FileLogger.EntryTypes.Warning, _
                                                0, _
                                                "Convert", _
                                                "WaveConversion Error: " + ex.Message + vbCrLf + ex.StackTrace)
        End Try


        Return True
    End Function

    ''' <summary>
    ''' A result counts as pulsed when the device flags it as pulsed, or when it is a mammo
    ''' measurement with more than one pulse. Or and And evaluate both sides, so PulseCount.Value is
    ''' read even for non-mammo results.
    ''' </summary>
    Private Shared Function IsPulsed(ByVal inMeas As CyriVan.MeasurementResult) As Boolean
        Return inMeas.IsPulsed Or (inMeas.IsMammoMeasurement And inMeas.PulseCount.Value > 1)
    End Function

    ''' <summary>
    ''' Marks the output as pulsed, converts the timing summaries first, and then builds one
    ''' DosePulse per raw pulse section.
    ''' </summary>
    Private Shared Sub ConvertPulseResults(ByVal multimeter As MultiMeter, _
                                     ByVal inMeas As CyriVan.MeasurementResult, _
                                     ByVal outMeas As Measurement)
        outMeas.Pulsed = True
        ConvertPulseTimeResults(inMeas, outMeas) 'general pulse result
        ConvertPulseSections(multimeter, inMeas, outMeas)
    End Sub

    ''' <summary>
    ''' Copies a value with its Active and Changed flags and derives validity from the range
    ''' validity: Within or Ranging means valid, and a False IsValid argument can only downgrade
    ''' that. Returns False without copying when InResult is Nothing or the digit count is negative;
    ''' in the second case OutRes may already have been created.
    ''' </summary>
    Private Shared Function ConvertDetailResultSet(ByVal InResult As CyriVan.MeasurementResult.ResultValueSet, _
                                                   ByRef OutRes As Measurement.ResultItem, _
                                                   ByVal IsValid As Boolean, _
                                                   ByVal IsCountBased As Boolean, _
                                                   ByVal SignificantDigits As Integer) As Boolean


        If InResult Is Nothing Then
            Return False
        End If
        ' Because OutRes is ByRef, a newly created item is handed back to the caller's field.
        If OutRes Is Nothing Then
            OutRes = New MultiMeterConnector.Measurement.ResultItem
        End If
        If SignificantDigits < 0 Then
            Return False
        End If
        With OutRes
            .Value = InResult.BaseUnitValue
            .Active = InResult.Active
            .Changed = InResult.Changed
            Select Case InResult.RangeValidity
                Case CyriVan.MeasurementResult.ResultValueSet.RangeValidities.RangeWithin, _
                     CyriVan.MeasurementResult.ResultValueSet.RangeValidities.RangeRanging
                    .IsValid = True
                Case Else
                    .IsValid = False
            End Select
            If Not IsValid Then .IsValid = False
            ' For count-based values the SignificantDigits argument is ignored and the digits
            ' follow the count's magnitude, capped at 4. A count of 0 gives 1, 7 gives 1, 250
            ' gives floor(2.39)+1 = 3, and 123456 gives min(6,4) = 4. A negative count marks the
            ' item invalid and returns False.
            If IsCountBased Then 'count based value
                If InResult.CountValue < 0 Then
                    .IsValid = False
                    Return False
                ElseIf InResult.CountValue = 0 Then
                    .SignificantDigitCount = 1
                Else
                    .SignificantDigitCount = Math.Min(CInt(Math.Floor(Math.Log10(InResult.CountValue))) + 1, 4)
                End If
            Else
                .SignificantDigitCount = SignificantDigits
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Time values are always marked active, valid and unchanged. Digits are
    ''' floor(log10(seconds*1000)+2): 0.25 s gives floor(4.40) = 4, 1.5 s gives floor(5.18) = 5, and
    ''' zero or negative gives 1.
    ''' </summary>
    Private Shared Sub ConvertTimeDetail(ByVal Value As Double, ByRef OutResult As MultiMeterConnector.Measurement.ResultItem)
        With OutResult
            .Active = True
            .Changed = False
            .IsValid = True
            .SignificantDigitCount = CType(IIf(Value <= 0, 1, Math.Floor(Math.Log10(Value * 1000.0R) + 1 + 1)), Integer)
            .Value = Value
        End With
    End Sub

    ''' <summary>
    ''' A date carries no numeric precision, so its digit count is set to 0.
    ''' </summary>
    Private Shared Sub ConvertTimeDetail(ByVal Value As Date, ByRef OutResult As MultiMeterConnector.Measurement.ResultItem)
        DateTime.SpecifyKind(Value, DateTimeKind.Local)
        With OutResult
            .Active = True
            .Changed = False
            .IsValid = True
            .SignificantDigitCount = 0
            .Value = Value

        End With
    End Sub

    ''' <summary>
    ''' ChIndex selects the channel in every per-channel array of InMeas. The method returns
    ''' silently for a Nothing InMeas and creates Result when it is Nothing.
    ''' </summary>
    Private Shared Sub ConvertChannelResults(ByVal ChIndex As Integer, ByVal InMeas As CyriVan.MeasurementResult, ByRef Result As MultiMeterConnector.Measurement.ChannelResults)
        If InMeas Is Nothing Then
            Return
        End If
        If Result Is Nothing Then Result = New MultiMeterConnector.Measurement.ChannelResults

        'Channel result
        If InMeas.Completed Then
            ' The dose is count-based, and the rate and online rate then reuse the dose's digit
            ' count, so the dose must be converted first in every group.
            ConvertDetailResultSet(InMeas.FinalDose(ChIndex), Result.Dose, True, True, 0)
            ConvertDetailResultSet(InMeas.FinalDoseRate(ChIndex), Result.Rate, True, False, Result.Dose.SignificantDigitCount)
            ConvertDetailResultSet(InMeas.GetDisplayRate(ChIndex), Result.OnlineRate, True, False, Result.Dose.SignificantDigitCount)
        Else
            'old format finals, short measurements 
            ConvertDetailResultSet(InMeas.FinalDose(ChIndex), Result.Dose, True, True, 0)
            ConvertDetailResultSet(InMeas.FinalDoseRate(ChIndex), Result.Rate, True, False, Result.Dose.SignificantDigitCount)
            ConvertDetailResultSet(InMeas.GetDisplayRate(ChIndex), Result.OnlineRate, True, False, Result.Dose.SignificantDigitCount)
        End If
        'Average
        With Result.AllPulses
            With .Average
                ConvertDetailResultSet(InMeas.AveragePulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.AveragePulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.AveragePulse.PulseIndex
            End With
            'MinWidth
            With .MinWidth
                ConvertDetailResultSet(InMeas.MinWidthPulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.MinWidthPulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.MinWidthPulse.PulseIndex
            End With
            'MaxWidth
            With .MaxWidth
                ConvertDetailResultSet(InMeas.MaxWidthPulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.MaxWidthPulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.MaxWidthPulse.PulseIndex
            End With
            'MinDose
            With .MinDose
                ConvertDetailResultSet(InMeas.MinDosePulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.MinDosePulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.MinDosePulse.PulseIndex
            End With
            'MaxDose
            With .MaxDose
                ConvertDetailResultSet(InMeas.MaxDosePulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.MaxDosePulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.MaxDosePulse.PulseIndex
            End With
        End With

        'typical pulse
        With Result.TypicalPulses
            'Average
            With .Average
                ConvertDetailResultSet(InMeas.TypicalPulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.TypicalPulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.TypicalPulse.PulseIndex
            End With
            'MinWidth
            With .MinWidth
                ConvertDetailResultSet(InMeas.MinWidthTypicalPulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.MinWidthTypicalPulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.MinWidthTypicalPulse.PulseIndex
            End With
            'MaxWidth
            With .MaxWidth
                ConvertDetailResultSet(InMeas.MaxWidthTypicalPulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.MaxWidthTypicalPulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.MaxWidthTypicalPulse.PulseIndex
            End With
            'MinDose
            With .MinDose
                ConvertDetailResultSet(InMeas.MinDoseTypicalPulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.MinDoseTypicalPulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.MinDoseTypicalPulse.PulseIndex
            End With
            'MaxDose
            With .MaxDose
                ConvertDetailResultSet(InMeas.MaxDoseTypicalPulse.Dose(ChIndex), .Dose, True, True, 0)
                ConvertDetailResultSet(InMeas.MaxDoseTypicalPulse.DoseRate(ChIndex), .Rate, True, False, .Dose.SignificantDigitCount)
                .PulseIndex = InMeas.MaxDoseTypicalPulse.PulseIndex
            End With
        End With
    End Sub


    ''' <summary>
    ''' Digits for pause and width use milliseconds: floor(log10(seconds*1000))+2. A width of 0.004
    ''' s gives 0+2 = 2, and a pause of 0.036 s gives 1+2 = 3. Pulse rate uses floor(log10(rate))+2,
    ''' so 30 gives 3. Non-positive values, and a NaN pause, give 1.
    ''' </summary>
    Private Shared Sub ConvertPulseTimeResult(ByVal InValue As CyriVan.MeasurementResult.PulseResult, _
                                              ByRef Result As MultiMeterConnector.Measurement.PulseTimeResult)
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        If Result Is Nothing Then Result = New MultiMeterConnector.Measurement.PulseTimeResult

        With Result
            .PulseIndex = InValue.PulseIndex

            i1 = CType(IIf(InValue.Pause.BaseUnitValue <= 0 Or Double.IsNaN(InValue.Pause.BaseUnitValue), 1, Math.Floor(Math.Log10(InValue.Pause.BaseUnitValue * 1000)) + 2), Integer)
            ConvertDetailResultSet(InValue.Pause, .Pause, True, False, i1)
            i2 = CType(IIf(InValue.PulseRate.BaseUnitValue <= 0, 1, Math.Floor(Math.Log10(InValue.PulseRate.BaseUnitValue)) + 2), Integer)

            ConvertDetailResultSet(InValue.PulseRate, .PulseRate, True, False, i2)
            i3 = CType(IIf(InValue.Width.BaseUnitValue <= 0, 1, Math.Floor(Math.Log10(InValue.Width.BaseUnitValue * 1000)) + 2), Integer)

            ConvertDetailResultSet(InValue.Width, .Width, True, False, i3)
        End With
    End Sub

    ''' <summary>
    ''' Creates the two summary containers if they are missing and copies the pulse counts. It then
    ''' converts the same five summaries (average, max and min dose, max and min width) for all
    ''' pulses and for typical pulses.
    ''' </summary>
    Private Shared Sub ConvertPulseTimeResults(ByVal InMeas As CyriVan.MeasurementResult, _
                                               ByVal OutMeas As MultiMeterConnector.Measurement)
        If OutMeas.Pulses Is Nothing Then OutMeas.Pulses = New MultiMeterConnector.Measurement.PulseTimeResults
        If OutMeas.TypicalPulses Is Nothing Then OutMeas.TypicalPulses = New MultiMeterConnector.Measurement.PulseTimeResults

        With OutMeas
            .Pulses.PulseCount = InMeas.PulseCount.Value
            .TypicalPulses.PulseCount = InMeas.TypicalPulseCount.Value
        End With

        'Average
        ConvertPulseTimeResult(InMeas.AveragePulse, OutMeas.Pulses.Average)
        'MaxDose
        ConvertPulseTimeResult(InMeas.MaxDosePulse, OutMeas.Pulses.MaxDose)
        'MinDose
        ConvertPulseTimeResult(InMeas.MinDosePulse, OutMeas.Pulses.MinDose)
        'MaxWidth
        ConvertPulseTimeResult(InMeas.MaxWidthPulse, OutMeas.Pulses.MaxWidth)
        'MinWidth
        ConvertPulseTimeResult(InMeas.MinWidthPulse, OutMeas.Pulses.MinWidth)

        'typicals
        'Average
        ConvertPulseTimeResult(InMeas.TypicalPulse, OutMeas.TypicalPulses.Average)
        'MaxDose
        ConvertPulseTimeResult(InMeas.MaxDoseTypicalPulse, OutMeas.TypicalPulses.MaxDose)
        'MinDose
        ConvertPulseTimeResult(InMeas.MinDoseTypicalPulse, OutMeas.TypicalPulses.MinDose)
        'MaxWidth
        ConvertPulseTimeResult(InMeas.MaxWidthTypicalPulse, OutMeas.TypicalPulses.MaxWidth)
        'MinWidth
        ConvertPulseTimeResult(InMeas.MinWidthTypicalPulse, OutMeas.TypicalPulses.MinWidth)
    End Sub

    ''' <summary>
    ''' Replaces OutMeas.Waves with a new list, which drops any earlier waves. The dose-rate waves
    ''' are added first and the kV wave last.
    ''' </summary>
    Private Shared Sub ConvertOfflineWaves(ByVal MultiMeter As MultiMeter,
                                           ByVal InMeas As CyriVan.MeasurementResult,
                                           ByRef OutMeas As Measurement)
        Dim tW As Waveform, lSampleIndex As Long, lCount As Long
        Dim kVSample As Single
        Dim lMeas As CyriVan.Measurement = InMeas.RawMeasurement
        Dim lSampleTime As Double
        OutMeas.Waves = New List(Of Waveform)
        If lMeas.ValidWaveLink Then 'offline wave available
            OutMeas.Waves.AddRange(ConvertOfflineDoseRateWaves(MultiMeter, InMeas))
        End If
        If lMeas.ValidkVWave Then
            lSampleIndex = 0
            ' lCount is the last sample index, so the array below holds kVWaveLength elements,
            ' while Duration spans lCount intervals.
            lCount = lMeas.kVWaveLength - 1
            ' Intervall is divided by 1e6 to give seconds; for example, 250 gives 0.00025 s.
            lSampleTime = MultiMeter.CurrentProfile.Intervall / 1000000.0R
            tW = New MultiMeterConnector.Waveform
            With tW
                .Duration = (lCount - lSampleIndex) * lSampleTime
                .StartTime = 0
                .EndTime = .Duration - lSampleTime
                .SampleInterval = lSampleTime 'now in sec
                .SourceChannel = MultiMeterConnector.Waveform.SourceChannels.Multi
                .WaveformType = MultiMeterConnector.Waveform.WaveformTypes.kV
                .WaveArray = New Single(lCount) {}
                .ValueMax = 0
                .ValueMin = 0
            End With
            'data
            For j As Long = lSampleIndex To lCount
                ' Raw kV samples are multiplied by 1000. Zero samples are stored as NaN, but they
                ' still take part in the max and min checks, and ValueMin starts at 0, so it
                ' changes only for negative samples.
                kVSample = CType(lMeas.kVWave(CType(j, Integer)) * 1000, Single)
                If kVSample = 0 Then
                    'used to fill trailing and leading 0 data and gaps
                    tW.WaveArray(CType(j, Integer)) = Single.NaN
                Else
                    tW.WaveArray(CType(j, Integer)) = kVSample
                End If
                If kVSample > tW.ValueMax Then tW.ValueMax = kVSample
                If kVSample < tW.ValueMin Then tW.ValueMin = kVSample
            Next
            OutMeas.Waves.Add(tW)
        End If
    End Sub

    ''' <summary>
    ''' Builds one DosePulse per raw pulse section and appends it to outMeas.PulseSections without
    ''' clearing the list first. The first dose-map entry is treated as the main sensor and the
    ''' second as the optional sensor; data-store columns are channel + 1.
    ''' </summary>
    Private Shared Sub ConvertPulseSections(MultiMeter As MultiMeter, inMeas As CyriVan.MeasurementResult, ByRef outMeas As Measurement)
        Dim prl As CyriVan.PulseRawResultList
        Dim lCount As Long
        Dim section As CyriVan.DataStore.DataSection
        Dim dp As Measurement.DosePulse
        Dim sampleIntervalSec As Double
        Dim i As Integer
        Dim lMeas = inMeas.RawMeasurement
        Dim ds As CyriVan.DataStore

        lCount = lMeas.PulseRawList.SectionCount
        ' Without pulse sections there is nothing to add, and the data store is not read.
        If lCount <= 0 Then
            Return
        End If
        sampleIntervalSec = MultiMeter.CurrentProfile.Intervall / 1000000.0R
        prl = lMeas.PulseRawList
        ds = MultiMeter.CurrentSession.SessionDataStore
        Dim dosemap As Integer() = MultiMeter.CurrentProfile.GetDoseChannelMap
        Dim convFact1 As Double
        Dim convFact2 As Double
        Dim dosechan1 As Integer = -1
        Dim haveSensor2 As Boolean = False
        Dim sensor2Channel As Integer = -1

        convFact1 = 1.0
        convFact2 = 1.0

        ' When the dose map is empty, both channels stay at -1, and the channel > 0 checks below
        ' skip the dose reads.
        If dosemap.Count > 0 Then
            dosechan1 = dosemap(0)
            convFact1 = GetChannelConversionFactor(dosechan1, MultiMeter, inMeas)
        End If
        If dosemap.Count > 1 Then
            haveSensor2 = True
            sensor2Channel = dosemap(1)
            convFact2 = GetChannelConversionFactor(sensor2Channel, MultiMeter, inMeas)
        End If

        Dim dose1, dose2 As Long
        Dim optionalDose1, optionalDose2 As Long
        For i = 0 To CType(lCount - 1, Integer)
            dp = New Measurement.DosePulse
            section = prl.GetSection(i)
            With dp
                ' Indices and times are relative to the measurement start; a section starting at
                ' 5100 with the measurement at 5000 and a 0.00025 s interval gives WaveStartIndex
                ' 100 and StartTime 0.025 s.
                .WaveStartIndex = section.StartIndex - lMeas.StartIndex
                .WaveStopIndex = section.StopIndex - lMeas.StartIndex
                .IsTypical = prl.GetIsPulseTypical(i)
                .StartTime = .WaveStartIndex * sampleIntervalSec
                .EndTime = .WaveStopIndex * sampleIntervalSec
                .Duration = (.WaveStopIndex - .WaveStartIndex) * sampleIntervalSec
                .PulseIndex = i
                If dosechan1 > 0 Then
                    ' The data store holds cumulative counts, so the pulse dose is the stop count
                    ' minus the start count, scaled by the factor. For example, (1700-1200)*2e-9 =
                    ' 1e-6, and over 0.01 s that gives a rate of 1e-4.
                    dose1 = ds.ReadValue(section.StartIndex, dosechan1 + 1)
                    dose2 = ds.ReadValue(section.StopIndex, dosechan1 + 1)
                    .MainSensorDose = (dose2 - dose1) * convFact1
                    ' A zero-length section leaves the rate at its default rather than dividing by
                    ' zero.
                    If .Duration > 0 Then
                        .MainSensorRate = .MainSensorDose / .Duration
                    End If
                End If
                If sensor2Channel > 0 And haveSensor2 Then
                    optionalDose1 = ds.ReadValue(section.StartIndex, sensor2Channel + 1)
                    optionalDose2 = ds.ReadValue(section.StopIndex, sensor2Channel + 1)
                    .OptionalSensorDose = (optionalDose2 - optionalDose1) * convFact2
                    If .Duration > 0 Then
                        .OptionalSensorRate = .OptionalSensorDose / .Duration
                    End If
                End If

            End With
            outMeas.PulseSections.Add(dp)
        Next
    End Sub

    ''' <summary>
    ''' Builds one dose-rate waveform per mapped dose channel over the measurement's
    ''' StartIndex..StopIndex span of the data store. A channel is skipped when its span is under 4
    ''' samples or when it is an invalid multi-sensor mammo wave. An empty list is returned for
    ''' Nothing arguments or an incomplete result.
    ''' </summary>
    Private Shared Function ConvertOfflineDoseRateWaves(MultiMeter As MultiMeter, InMeas As CyriVan.MeasurementResult) As List(Of Waveform)

        Dim tW As Waveform
        Dim i As Integer
        Dim channelsCount As Integer
        Dim ds As CyriVan.DataStore
        Dim dosemap As Integer()
        Dim lMeas As CyriVan.Measurement
        Dim waveLength As Long
        Dim waveList As New List(Of Waveform)
        Dim sensorChannel As Integer
        Dim conversionFactor As Double
        Dim lastValue As Long
        Dim currentValue As Single
        Dim currentSampleValue As Long
        Dim lastSampleValue As Long
        Dim currentCountValue As ULong
        Dim lastCountValue As ULong
        Dim lastDoseRateValue As Single
        Dim lastSectionSampleIndex As Long
        Dim currentSectionSampleIndex As Long
        Dim sampleIndex As Long
        Dim smoothingFactor As Single
        Dim inverseSmoothingFactor As Single
        Dim averageValueCounts As Double
        Dim samplingInterval As Double

        If (MultiMeter Is Nothing) Or (InMeas Is Nothing) Then
            Return waveList
        End If

        If Not InMeas.Completed Then
            Return waveList
        End If

        lMeas = InMeas.RawMeasurement
        dosemap = MultiMeter.CurrentProfile.GetDoseChannelMap
        ds = MultiMeter.CurrentSession.SessionDataStore
        lastSectionSampleIndex = lMeas.StartIndex
        currentSectionSampleIndex = lMeas.StopIndex
        channelsCount = dosemap.Count

        '
        '           1) processing of wave data (Fill Multimeter Data Array in Sample Interval) values: DoseRate Waves
        '

        'values
        'measured value counts/sample intervall are converted to rate values (doserate)
        'offset for all channels is 1
        '

        'smoothing values for each channel
        'smoothing separate for all channels (i.e. doserate)
        '

        'now we read the average counts

        For i = 0 To channelsCount - 1
            ' The stored values are cumulative counts per sample, kept in column channel + 1.
            sensorChannel = dosemap(i) 'the measured channel 3..
            'these channels have the field offset of one add the offset
            Dim o As Integer = sensorChannel + 1
            currentCountValue = ds.ReadValue(CType(currentSectionSampleIndex, UInteger), o)
            lastCountValue = ds.ReadValue(CType(lastSectionSampleIndex, UInteger), o)
            averageValueCounts = CType(currentCountValue - lastCountValue, Double) / CType(currentSectionSampleIndex - lastSectionSampleIndex + 1, Double)
            ' The length includes both ends, so StartIndex 5000 and StopIndex 5999 give 1000
            ' samples.
            waveLength = currentSectionSampleIndex - lastSectionSampleIndex + 1

            If (waveLength >= 4) Then
                'Build wave

                samplingInterval = MultiMeter.CurrentProfile.Intervall / 1000000.0R

                tW = New MultiMeterConnector.Waveform
                With tW
                    .Duration = waveLength * samplingInterval
                    .StartTime = 0
                    .EndTime = .Duration - samplingInterval
                    .SampleInterval = samplingInterval
                    ' Channels 3, 4 and 5 map to Multi, External1 and External2; any other channel
                    ' leaves SourceChannel at its default.
                    Select Case dosemap(i)
                        Case 3
                            .SourceChannel = MultiMeterConnector.Waveform.SourceChannels.Multi
                        Case 4
                            .SourceChannel = MultiMeterConnector.Waveform.SourceChannels.External1
                        Case 5
                            .SourceChannel = MultiMeterConnector.Waveform.SourceChannels.External2
                    End Select
                    .WaveformType = MultiMeterConnector.Waveform.WaveformTypes.DoseRate
                    .WaveArray = New Single(waveLength - 1) {}
                    .ValueMax = 0
                    .ValueMin = 1
                End With

                ' This check runs after the waveform is built, so a rejected channel's waveform is
                ' simply never added.
                If IsInvalidMammoWave(tW.SourceChannel, MultiMeter.Configuration.Detector.MammoAbility, InMeas.ValidkVValues, MultiMeter.Measure.kVCoefficientSet.DoseCorrectionLevel) Then
                    ''bad mammo wave
                    Continue For
                End If
                '
                '           2) processing of wave data (Fill Multimeter Data Array in Sample Interval) values: now raw conversion for mammo multi coll
                '
                'values
                'measured value counts/sample intervall are converted to rate values (doserate)
                'smoothing for each channel
                'smoothing separate for all channels (i.e. doserate)

                conversionFactor = GetChannelConversionFactor(sensorChannel, MultiMeter, InMeas)

                lastValue = ds.ReadValue(CType(lastSectionSampleIndex, UInteger), o)
                currentSampleValue = lastValue
                lastDoseRateValue = 0.0F
                currentValue = 0.0F

                ' A smoothing factor of 1 or more switches off the per-sample exponential
                ' smoothing below.
                smoothingFactor = MultiMeter.Measure.OfflineWaveSmoothing
                inverseSmoothingFactor = 1.0F - smoothingFactor
                Dim currentSampleIndex As Long = 0
                lastSampleValue = 0

                ' Starting one past the start index makes every step a difference between two
                ' neighbouring cumulative counts.
                For sampleIndex = lastSectionSampleIndex + 1 To currentSectionSampleIndex
                    currentSampleValue = ds.ReadValue(CType(sampleIndex, UInteger), o)

                    'the given factor converts once to doserate
                    currentValue = CType(conversionFactor * (CType(currentSampleValue - lastValue, Single) / samplingInterval), Single)
                    'Exponentially weighted moving average smoothing of the raw data
                    If smoothingFactor < 1.0F Then
                        ' With a factor of 0.3, a new rate of 10 and a previous rate of 20, this
                        ' gives 3 + 14 = 17.
                        currentValue = smoothingFactor * currentValue + inverseSmoothingFactor * lastDoseRateValue
                    End If

                    lastValue = currentSampleValue
                    lastDoseRateValue = currentValue
                    ' The index is advanced before the write, so the loop fills array positions 1
                    ' to waveLength-1, and position 0 keeps its default 0.
                    currentSampleIndex += 1
                    tW.WaveArray(CType(currentSampleIndex, Integer)) = currentValue

                    If (currentValue > tW.ValueMax) Then tW.ValueMax = currentValue
                    If (currentValue < tW.ValueMin) Then tW.ValueMin = currentValue

                Next

                ' WaveSmoothing gets the plain base-unit factor, without the kV or manual
                ' corrections, so that it can turn rates back into approximate counts.
                WaveSmoothing(tW, MultiMeter.CurrentSession.BaseUnitConversionFactor(sensorChannel), samplingInterval)
                waveList.Add(tW)

            End If
        Next

        Return waveList

    End Function

    ''' <summary>
    ''' Only waves from the Multi source can be rejected here; external channels always pass.
    ''' </summary>
    Friend Shared Function IsInvalidMammoWave(sourceChannel As Waveform.SourceChannels, isMammoDetector As Boolean, hasValidkVValues As Boolean, doseCorrectionLevel As CyriVan.KVParameters.DoseCorrectionLevels) As Boolean
        Dim isMulti As Boolean = sourceChannel = MultiMeterConnector.Waveform.SourceChannels.Multi
        Return isMulti AndAlso Not AreMultiSensorDoseAndWaveValid(isMammoDetector, hasValidkVValues, doseCorrectionLevel)
    End Function

    ''' <summary>
    ''' Non-mammo detectors are always valid. Mammo is also valid when DoseCorrectionLevel is
    ''' OnAndDisablekV; otherwise validity follows the kV validity.
    ''' </summary>
    Friend Shared Function AreMultiSensorDoseAndWaveValid(isMammo As Boolean, validkV As Boolean, doseCorrectionLevel As CyriVan.KVParameters.DoseCorrectionLevels) As Boolean
        If Not isMammo Then
            Return True
        End If

        'in the no detection case we only want to check for technique and filter,
        '  thus having a mammox with no valid wave should set the channels to valid
        If doseCorrectionLevel = CyriVan.KVParameters.DoseCorrectionLevels.OnAndDisablekV Then
            Return True
        End If

        Return validkV
    End Function

    ''' <summary>
    ''' Returns the base-unit factor times a kV correction times a manual correction, and both
    ''' corrections apply only to channel 3. For example, base 2e-9, kV correction 1.05 and manual 0
    ''' (which becomes 1) give 2.1e-9.
    ''' </summary>
    Public Shared Function GetChannelConversionFactor(channelIndex As Integer, MultiMeter As MultiMeter, InMeas As CyriVan.MeasurementResult) As Double
        Dim conversionFact, kvcorf, factor As Double

        'Get the base conversion factor
        conversionFact = MultiMeter.CurrentSession.BaseUnitConversionFactor(channelIndex)

        'Correction factor is included for main sensor only. 
        kvcorf = 1
        factor = 1
        If channelIndex = 3 Then
            ' The kV correction is used only when the kV values are valid and the correction is
            ' positive; otherwise it stays 1.
            If (InMeas.ValidkVValues = True) And (InMeas.CorrectionFactor > 0) Then
                kvcorf = InMeas.CorrectionFactor
            End If


            factor = InMeas.ManualDoseCorrectionFactor

            ' A manual factor of zero or less would wipe out or flip the dose, so it falls back to
            ' 1.
            If factor <= 0 Then
                factor = 1
            End If
        End If

        Return conversionFact * kvcorf * factor

    End Function

    ''' <summary>
    ''' Backs Threshold. The value is shared by every conversion in the process, and it defaults to
    ''' 60 counts.
    ''' </summary>
    Private Shared _threshold As Double = 60.0

    ''' <summary>
    ''' The threshold for fit-pulses to be considered in the averaging pre-filter
    ''' as well as below average for the average pulse attenuation.
    ''' </summary>
    Public Shared Property Threshold As Double
        Get
            Return _threshold
        End Get
        Set(value As Double)
            ' Negative values are rejected, while zero is accepted and turns WaveSmoothing off.
            If value < 0 Then
                Throw New ArgumentException("Mustnot be less than zero!", "value")
            End If
            _threshold = value
        End Set
    End Property

    ''' <summary>
    ''' Applies a moving average to low-count waves only. Each rate is turned back into counts per
    ''' sample, and a running average is kept. When a sample exceeds Threshold counts while that
    ''' average exceeds half of Threshold, the method returns and the wave stays unchanged.
    ''' Otherwise WaveArray is replaced with the smoothed copy.
    ''' </summary>
    Private Shared Sub WaveSmoothing(ByRef wave As Waveform, conversionFactorValueCounts As Double, timeFactor As Double)
        If Threshold <= 0 Then
            'We do not smooth waves
            Return
        End If

        Dim averageCount As Double = 0
        Dim countValue As Long
        Dim averagingSample As List(Of Single)
        Dim WaveArray(wave.WaveArray.Count() - 1) As Single
        Dim dataValue As Single
        ' kernelSize is the number of samples in 2 ms. An interval of 0.00025 s gives 2/0.25 = 8,
        ' so windows hold up to 17 samples.
        Dim kernelSize As Integer = CInt(2.0 / (timeFactor * 1000.0))
        For index As Long = 0 To wave.WaveArray.Count() - 1
            dataValue = wave.WaveArray(index)
            ' This reverses the rate conversion: rate*interval/factor. For example,
            ' 1.6e-5*0.00025/1e-9 = 4 counts.
            countValue = CType(dataValue / (conversionFactorValueCounts / timeFactor), Long)
            ' Each step halves the running average toward the new count, so a previous 10 and a
            ' new 4 give 7.
            averageCount = (averageCount + countValue) / 2

            If (countValue > Threshold) And (averageCount > Threshold / 2.0) Then
                Return
            End If

            'calculate smoothing
            averagingSample = New List(Of Single)(kernelSize * 2 + 1)
            ' The window trails the current sample: it covers index-2k through index, clipped to
            ' the array.
            For i As Integer = index - 2 * kernelSize To index
                If (i >= 0) And (i <= wave.WaveArray.Count() - 1) Then
                    averagingSample.Add(wave.WaveArray(i))
                End If
            Next

            ' Near the start, the window is padded with its first value. At k = 8 and index 3,
            ' this adds 13 copies to the 4 real samples, making 17.
            If index - 2 * kernelSize < 0 Then
                'left boundary
                Dim first As Single = averagingSample.First
                For i As Long = -1 To index - 2 * kernelSize Step -1
                    averagingSample.Add(first)
                Next
            End If

            ' Appends copies of the last value until the list reaches 2*kernelSize+1 entries; a
            ' list that already has that many gets none.
            If index + 2 * kernelSize > wave.WaveArray.Count() - 1 Then
                'right boundary
                Dim last As Single = averagingSample.Last
                For i As Integer = 1 To 2 * kernelSize - (averagingSample.Count - 1)
                    averagingSample.Add(last)
                Next
            End If

            ' Results go into a separate array, so later windows still read the unsmoothed values.
            WaveArray(index) = averagingSample.Average
        Next

        ' Reached only when no sample tripped the threshold, so a partly smoothed wave is never
        ' stored.
        wave.WaveArray = WaveArray

    End Sub

    ''' <summary>
    ''' Turns the first filter section into trigger start and stop times, measured from the
    ''' measurement start; these can be negative or go past the end. It also creates two sections
    ''' with NaN doses: one before the filter and one after it. For example, start 5000, filter
    ''' 5200..6800, stop 7000 and 0.00025 s give 0.05 s, 0.45 s, and a second section from 0.45 to
    ''' 0.5 s.
    ''' </summary>
    Private Shared Sub ConvertTimeFilter(MultiMeter As MultiMeter, InMeas As CyriVan.MeasurementResult, ByRef OutMeas As Measurement)
        Dim tts As Measurement.DosePulse
        Dim section As CyriVan.DataStore.DataSection
        Dim trigTime As Double
        Dim sampleIntervalSec As Double
        Dim msrStart, msrEnd As Long

        If (MultiMeter Is Nothing) Or (InMeas Is Nothing) Then
            Return
        End If
        If Not InMeas.Completed Then
            Return
        End If

        ' With no filter section there is nothing to convert, and the trigger fields and sections
        ' are left untouched.
        If InMeas.RawMeasurement.FilterSectionCount <= 0 Then
            Return
        End If
        section = InMeas.RawMeasurement.GetFilterSection(0)
        sampleIntervalSec = MultiMeter.CurrentProfile.Intervall / 1000000.0R
        msrStart = InMeas.RawMeasurement.StartIndex
        msrEnd = InMeas.RawMeasurement.StopIndex
        'the trigger start does not need to be equal to measure start
        'actually the time filter can extend into the prefeed
        trigTime = (section.StartIndex - msrStart) * sampleIntervalSec

        'the trigger end does not need to be equal to measure start
        'actually the time filter can extend past the end bu into the tail


        'When filter sections are used a filter of start, posStop of 
        'fit-result to start-of-filter section in indexes 
        'and from end-of-filter-section to end of fit result,
        Dim trigStop As Double
        trigStop = (section.StopIndex - msrStart) * sampleIntervalSec

        'convert trig start/stop
        ConvertTimeDetail(trigTime, OutMeas.TimeTriggerStart)
        ConvertTimeDetail(trigStop, OutMeas.TimeTriggerEnd)
        ' The exception is caught by the Try in Convert and logged, so nothing is added and the
        ' existing sections stay.
        If OutMeas.TimeTriggerSections.Count > 0 Then
            'should not occur
            Throw New Exception("List of time trigger sections is not empty!")
        End If
        '1st section: measurement is muted
        tts = New Measurement.DosePulse
        With tts
            .WaveStartIndex = 0 'start of measure
            .WaveStopIndex = (section.StartIndex - msrStart) 'start of filtered section
            .IsTypical = False 'dummy to satisfy calculation code (PresentationDataExtractor)
            .StartTime = 0
            .EndTime = trigTime
            .Duration = trigTime
            .MainSensorDose = Double.NaN
            .MainSensorRate = Double.NaN
            .OptionalSensorDose = Double.NaN
            .OptionalSensorRate = Double.NaN
            .PulseIndex = 0
        End With
        OutMeas.TimeTriggerSections.Add(tts)
        '2nd section: measurement ie active
        tts = New Measurement.DosePulse
        With tts
            .WaveStartIndex = (section.StopIndex - msrStart)
            .WaveStopIndex = (InMeas.RawMeasurement.StopIndex - msrStart) 'stop of measure
            .IsTypical = False 'dummy to satisfy calculation code (PresentationDataExtractor)
            .StartTime = trigStop
            .EndTime = (msrEnd - msrStart) * sampleIntervalSec
            .Duration = .EndTime - .StartTime
            .MainSensorDose = Double.NaN
            .MainSensorRate = Double.NaN
            .OptionalSensorDose = Double.NaN
            .OptionalSensorRate = Double.NaN
            .PulseIndex = 1
        End With
        OutMeas.TimeTriggerSections.Add(tts)
    End Sub

    ''' <summary>
    ''' Used when the measurement was not post-filtered: the pseudo trigger covers the whole
    ''' measurement. For example, 2000 samples at 0.00025 s give a start of 0 and an end of 0.5 s,
    ''' and both muted sections have zero length at the two boundaries.
    ''' </summary>
    Private Shared Sub ConvertPseudoTimeFilter(MultiMeter As MultiMeter, InMeas As CyriVan.MeasurementResult, ByRef OutMeas As Measurement)
        Dim tts As Measurement.DosePulse
        Dim trigTime As Double
        Dim sampleIntervalSec As Double
        Dim msrStart, msrEnd As Long

        If (MultiMeter Is Nothing) Or (InMeas Is Nothing) Then
            Return
        End If
        If Not InMeas.Completed Then
            Return
        End If

        sampleIntervalSec = MultiMeter.CurrentProfile.Intervall / 1000000.0R
        msrStart = InMeas.RawMeasurement.StartIndex
        msrEnd = InMeas.RawMeasurement.StopIndex
        'the trigger start does not need to be equal to measure start

        'the trigger end does not need to be equal to measure start
        'actually the time filter can extend past the end bu into the tail

        'no trigger or filter section used, 
        'filter of start, position stop of measurement and end of trace 
        'When filter sections are used a filter of start, posStop of 
        'fit-result to start-of-filter section in indexes 
        'and from end-of-filter-section to end of fit result,
        'convert trig start/stop
        trigTime = 0
        Dim trigStop As Double

        trigStop = (msrEnd - msrStart) * sampleIntervalSec
        'ok for a pseudo filter set to fit start/top
        ConvertTimeDetail(trigTime, OutMeas.TimeTriggerStart)
        ConvertTimeDetail(trigStop, OutMeas.TimeTriggerEnd)
        ' As in ConvertTimeFilter, a non-empty list ends up as a logged warning in Convert, and no
        ' sections are added.
        If OutMeas.TimeTriggerSections.Count > 0 Then
            'should not occur
            Throw New Exception("List of time trigger sections is not empty!")
        End If
        '1st section: measurement is muted
        tts = New Measurement.DosePulse
        With tts
            .WaveStartIndex = 0 'start of measure
            .WaveStopIndex = 0 'start of filtered section
            .IsTypical = False 'dummy to satisfy calculation code (PresentationDataExtractor)
            .StartTime = 0
            .EndTime = trigTime
            .Duration = trigTime
            .MainSensorDose = Double.NaN
            .MainSensorRate = Double.NaN
            .OptionalSensorDose = Double.NaN
            .OptionalSensorRate = Double.NaN
            .PulseIndex = 0
        End With
        OutMeas.TimeTriggerSections.Add(tts)

        '2nd section: measurement ie active
        tts = New Measurement.DosePulse
        With tts
            .WaveStartIndex = (msrEnd - msrStart)
            .WaveStopIndex = (msrEnd - msrStart) 'stop of measure
            .IsTypical = False 'dummy to satisfy calculation code (PresentationDataExtractor)
            .StartTime = trigStop
            .EndTime = (msrEnd - msrStart) * sampleIntervalSec
            .Duration = .EndTime - .StartTime
            .MainSensorDose = Double.NaN
            .MainSensorRate = Double.NaN
            .OptionalSensorDose = Double.NaN
            .OptionalSensorRate = Double.NaN
            .PulseIndex = 1
        End With
        OutMeas.TimeTriggerSections.Add(tts)
    End Sub

End Class
