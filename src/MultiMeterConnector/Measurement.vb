Public Class Measurement

#Region "Common Definitions"
    Public Enum TriggerModes
        Triggered
        FreeRun
    End Enum

    Public Enum Modality
        RadFlu
        Mammo
    End Enum

    ''' <summary>
    ''' One pulse or time-trigger section. Main and optional sensor dose and rate are kept apart.
    ''' </summary>
    Public Class DosePulse
        Public PulseIndex As Long
        Public WaveStartIndex, WaveStopIndex As Long
        Public StartTime, EndTime As Double
        Public Duration As Double
        Public IsTypical As Boolean
        ''' <summary>
        ''' Dose and rate start as NaN so an unmeasured value can be told from a real zero. Test
        ''' with Double.IsNaN, because NaN never equals itself.
        ''' </summary>
        Public MainSensorDose As Double = Double.NaN
        Public MainSensorRate As Double = Double.NaN
        Public OptionalSensorDose As Double = Double.NaN
        Public OptionalSensorRate As Double = Double.NaN
    End Class

    ''' <summary>
    ''' Active and IsValid are separate: an active item can carry a value that is not nominal, so
    ''' check both before using Value.
    ''' </summary>
    Public Class ResultItem
        Public Active As Boolean                ' Measurement flag: if true, this result item is valid.
        Public Changed As Boolean               ' UI flag: if true, this result has changed.
        Public IsValid As Boolean               ' Measurement flag: if true, this result is nominal.
        Public SignificantDigitCount As Integer
        ''' <summary>
        ''' Held as Object, so readers must cast to whatever type the filling code stored.
        ''' </summary>
        Public Value As Object
    End Class

    Public Class PulseChannelResult
        Public Dose As New ResultItem
        Public Rate As New ResultItem
        Public PulseIndex As Long
        ''' <summary>
        ''' Clears only IsValid. Active, Changed, Value and PulseIndex are left as they are.
        ''' </summary>
        Public Sub InvalidateAll()
            Dose.IsValid = False
            Rate.IsValid = False
        End Sub
    End Class

    Public Class PulseChannelResults
        Public Average As New PulseChannelResult
        Public MinWidth As New PulseChannelResult
        Public MaxWidth As New PulseChannelResult
        Public MinDose As New PulseChannelResult
        Public MaxDose As New PulseChannelResult
        Public Sub InvalidateAll()
            Average.InvalidateAll()
            MinWidth.InvalidateAll()
            MaxWidth.InvalidateAll()
            MinDose.InvalidateAll()
            MaxDose.InvalidateAll()
        End Sub
    End Class
    Public Class ChannelResults
        ' 1 Dose value and 2 levels of pulse statistics categories:
        Public Dose As New ResultItem

        Public Rate, OnlineRate As New ResultItem

        Public AllPulses As New PulseChannelResults
        Public TypicalPulses As New PulseChannelResults

        ''' <summary>
        ''' Marks every dose and rate result of this channel non-nominal, including both pulse
        ''' statistic sets.
        ''' </summary>
        Public Sub InvalidateAll()
            Dose.IsValid = False
            Rate.IsValid = False
            OnlineRate.IsValid = False
            AllPulses.InvalidateAll()
            TypicalPulses.InvalidateAll()
        End Sub
    End Class

#End Region

#Region "Variables and Properties"
    Public Detector As Detector
    Public MainDoseSensor As Sensor
    Public OptionalSensor As Sensor

    Public Completed As Boolean         ' The measurement error status flags are valid only when Completed is true.

    Public BackgroundCompensated, DurationFiltered As Boolean
    Public TriggerMode As TriggerModes = TriggerModes.Triggered
    Public ModalityType As Modality = Modality.RadFlu

    Public AnodeMaterial As kVCoefficientSet.AnodeFilterID = kVCoefficientSet.AnodeFilterID.Unknown
    Public FilterMaterial As kVCoefficientSet.AnodeFilterID = kVCoefficientSet.AnodeFilterID.Unknown
    Public TubeID As Integer
    Public kVCoefficientsSetName As String

    Public StartTime As New ResultItem
    Public Duration As New ResultItem

    ''' <summary>
    ''' Each of the three channels is invalidated separately. No single call here covers them all.
    ''' </summary>
    Public InternalDoseChannel As New ChannelResults
    Public MainDoseAutoCalibrated As Boolean

    Public ExternalDoseChannel1 As New ChannelResults
    Public ExternalDoseChannel2 As New ChannelResults

    Public DoseRatio As New ResultItem

    Public ChannelCountRateOverflow As Boolean
    Public MeasurementMemoryOverflow As Boolean
    Public TransmissionGap As Boolean
    Public TransmissionGapLineCount As Long
    Public MeasurementFailure As Boolean
    Public ValidkVValues As Boolean
    Public ValidkVWave As Boolean
    ' kV Error flags
    '		bit 0 = Waveform completeness | (if 1: kV wave is incomplete)
    '		bit 2 = kV Trigger acceptance | (if 1: kV trigger disable bit was on)
    '		bit 3 = Baseline settling     | (if 1: kV waveform is corrupt)
    '		bit 5 = HVT Out Of Range      | (if 1: HVT diviation was outside of +/-6.0%)
    '		bit 6 = HVT settling (Volts)  | (if 1: HVT diviation was outside of +/- 2 % HVT up to 18kV or 2kV greater than HVT)
    '		bit 7 = HVT settling (Charge) | (if 1: HVT charge was not enough to cover 2kV on rising edge and 6kV on falling Edge)
    ' kV Pulse Errors flags
    '		bit 0 = Waveform completeness | (if 1: One or more pulses is incomplete)
    '		bit 1 = Missed Pulse          | (if 1: One or more pulses was missed. The missed kV value is not in the statistics.)
    '		bit 2 = Peak identification   | (if 1: Pulse peak was missed. kPV was interpolated from the curve fit of surrounding pulses)
    '		bit 4 = kV Pulse stability    | (if 1: This bit is set if kVPulseWidth is greater than the adjustable preset value (default 150ms) which is approximately double of the known highest kV pulse width)
    '		bit 5 = kVp Stability         | (if 1: KVp bit was on for one or more pulses)
    Public kVWaveOutOfRange As Boolean      ' kV error flag bit5 ' if true, HVT deviation was out of range +- 6% | it is different for W target and Mo target, this flag only applies to W
    Public FiltrationOutOfRange As Boolean  ' kV error flag bit6 OR 7 ' if true, HVT settling is out of range deviation will be 2kV (below 30kV) or 2% (above 30kV) and Charge will be 2kV (rising edge) 6kV (falling edge)
    ' kV Pulse Error flags
    '		bit 6 = HVT Out Of Range      | (if 1: HVT deviation was greater than the adjustable preset value (default 12%)
    '		bit 7 = HVT Out Of Range      | (if 1: HVT recovery time was greater than the adjustable preset value (default 20ms)

    Public AvekV As New ResultItem
    Public HVL As New ResultItem
    Public Filtration As New ResultItem
    Public kVp As New ResultItem
    Public PPV As New ResultItem
    Public Pulsed As Boolean
    ''' <summary>
    ''' Pulse timing statistics (width, pause, rate) are held once per measurement, not per channel
    ''' like the dose statistics in ChannelResults.
    ''' </summary>
    Public Pulses As New PulseTimeResults
    Public TypicalPulses As New PulseTimeResults

    Public Waves As New List(Of Waveform)   ' From instrument
    Public PulseSections As New List(Of DosePulse)
    Public TimeTriggerStart As New ResultItem
    Public TimeTriggerEnd As New ResultItem
    ''' <summary>
    ''' DosePulse is reused for time-trigger sections, so their dose and rate fields stay NaN unless
    ''' filled.
    ''' </summary>
    Public TimeTriggerSections As New List(Of DosePulse)

#End Region

#Region "Pulse Time Parameters Definitions"
    Public Class PulseTimeResult
        Public Width As New ResultItem
        Public Pause As New ResultItem
        Public PulseRate As New ResultItem
        Public PulseIndex As Long
    End Class

    Public Class PulseTimeResults
        Public PulseCount As Long
        Public Average As New PulseTimeResult
        Public MinWidth As New PulseTimeResult
        Public MaxWidth As New PulseTimeResult
        Public MinDose As New PulseTimeResult
        Public MaxDose As New PulseTimeResult
    End Class

#End Region

End Class
