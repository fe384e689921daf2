Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")>  _
    Friend Class ItemShortLabels
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RapiDoseFoundation.ItemShortLabels", GetType(ItemShortLabels).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property AvekV() As String
            Get
                Return ResourceManager.GetString("AvekV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BackgroundCompensated() As String
            Get
                Return ResourceManager.GetString("BackgroundCompensated", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChannelCountRateOverflow() As String
            Get
                Return ResourceManager.GetString("ChannelCountRateOverflow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CombinedFiltrationFilterMaterial() As String
            Get
                Return ResourceManager.GetString("CombinedFiltrationFilterMaterial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Completed() As String
            Get
                Return ResourceManager.GetString("Completed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DetectorName() As String
            Get
                Return ResourceManager.GetString("DetectorName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DetectorSerial() As String
            Get
                Return ResourceManager.GetString("DetectorSerial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DoseRatio() As String
            Get
                Return ResourceManager.GetString("DoseRatio", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Duration() As String
            Get
                Return ResourceManager.GetString("Duration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DurationFiltered() As String
            Get
                Return ResourceManager.GetString("DurationFiltered", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelOnlineRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelOnlineRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseAllAverageDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseAllAverageDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseAllAverageDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseAllAverageDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseAllMaxWidthDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseAllMaxWidthDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseAllMaxWidthDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseAllMaxWidthDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseAllMinWidthDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseAllMinWidthDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseAllMinWidthDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseAllMinWidthDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseTypicalAverageDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseTypicalAverageDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseTypicalAverageDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseTypicalAverageDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseTypicalMaxWidthDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseTypicalMaxWidthDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseTypicalMaxWidthDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseTypicalMaxWidthDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseTypicalMinWidthDose() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseTypicalMinWidthDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseChannelPulseTypicalMinWidthDoseRate() As String
            Get
                Return ResourceManager.GetString("ExternalDoseChannelPulseTypicalMinWidthDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalDoseRateWave() As String
            Get
                Return ResourceManager.GetString("ExternalDoseRateWave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalkVWave() As String
            Get
                Return ResourceManager.GetString("ExternalkVWave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalSensorCalibration() As String
            Get
                Return ResourceManager.GetString("ExternalSensorCalibration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalSensorName() As String
            Get
                Return ResourceManager.GetString("ExternalSensorName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExternalSensorSerial() As String
            Get
                Return ResourceManager.GetString("ExternalSensorSerial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Filtered() As String
            Get
                Return ResourceManager.GetString("Filtered", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Filtration() As String
            Get
                Return ResourceManager.GetString("Filtration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FiltrationOutOfRange() As String
            Get
                Return ResourceManager.GetString("FiltrationOutOfRange", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HVL() As String
            Get
                Return ResourceManager.GetString("HVL", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property index() As String
            Get
                Return ResourceManager.GetString("index", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelOnlineRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelOnlineRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseAllAverageDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseAllAverageDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseAllAverageDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseAllAverageDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseAllMaxWidthDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseAllMaxWidthDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseAllMaxWidthDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseAllMaxWidthDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseAllMinWidthDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseAllMinWidthDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseAllMinWidthDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseAllMinWidthDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseTypicalAverageDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseTypicalAverageDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseTypicalAverageDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseTypicalAverageDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseTypicalMaxWidthDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseTypicalMaxWidthDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseTypicalMaxWidthDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseTypicalMaxWidthDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseTypicalMinWidthDose() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseTypicalMinWidthDose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseChannelPulseTypicalMinWidthDoseRate() As String
            Get
                Return ResourceManager.GetString("InternalDoseChannelPulseTypicalMinWidthDoseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalDoseRateWave() As String
            Get
                Return ResourceManager.GetString("InternalDoseRateWave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalkVWave() As String
            Get
                Return ResourceManager.GetString("InternalkVWave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property kVp() As String
            Get
                Return ResourceManager.GetString("kVp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property kVWaveOutOfRange() As String
            Get
                Return ResourceManager.GetString("kVWaveOutOfRange", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MammoAnodeFilterCombination() As String
            Get
                Return ResourceManager.GetString("MammoAnodeFilterCombination", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MammoAnodeMaterial() As String
            Get
                Return ResourceManager.GetString("MammoAnodeMaterial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MammoFilterMaterial() As String
            Get
                Return ResourceManager.GetString("MammoFilterMaterial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementFailure() As String
            Get
                Return ResourceManager.GetString("MeasurementFailure", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementMemoryOverflow() As String
            Get
                Return ResourceManager.GetString("MeasurementMemoryOverflow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ModalityType() As String
            Get
                Return ResourceManager.GetString("ModalityType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PPV() As String
            Get
                Return ResourceManager.GetString("PPV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseAllAverageWidth() As String
            Get
                Return ResourceManager.GetString("PulseAllAverageWidth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseAllCount() As String
            Get
                Return ResourceManager.GetString("PulseAllCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseAllMaxWidthWidth() As String
            Get
                Return ResourceManager.GetString("PulseAllMaxWidthWidth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseAllMinWidthWidth() As String
            Get
                Return ResourceManager.GetString("PulseAllMinWidthWidth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Pulsed() As String
            Get
                Return ResourceManager.GetString("Pulsed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseDuration() As String
            Get
                Return ResourceManager.GetString("PulseDuration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseIndex() As String
            Get
                Return ResourceManager.GetString("PulseIndex", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseIsTypical() As String
            Get
                Return ResourceManager.GetString("PulseIsTypical", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseSection() As String
            Get
                Return ResourceManager.GetString("PulseSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseTypicalAveragePause() As String
            Get
                Return ResourceManager.GetString("PulseTypicalAveragePause", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseTypicalAveragePulseRate() As String
            Get
                Return ResourceManager.GetString("PulseTypicalAveragePulseRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseTypicalAverageWidth() As String
            Get
                Return ResourceManager.GetString("PulseTypicalAverageWidth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseTypicalCount() As String
            Get
                Return ResourceManager.GetString("PulseTypicalCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseTypicalMaxWidthWidth() As String
            Get
                Return ResourceManager.GetString("PulseTypicalMaxWidthWidth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseTypicalMinWidthWidth() As String
            Get
                Return ResourceManager.GetString("PulseTypicalMinWidthWidth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ScopeWave() As String
            Get
                Return ResourceManager.GetString("ScopeWave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SensorCalibration() As String
            Get
                Return ResourceManager.GetString("SensorCalibration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SensorName() As String
            Get
                Return ResourceManager.GetString("SensorName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SensorSerial() As String
            Get
                Return ResourceManager.GetString("SensorSerial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StartTime() As String
            Get
                Return ResourceManager.GetString("StartTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TimeTrigger() As String
            Get
                Return ResourceManager.GetString("TimeTrigger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TransmissionGap() As String
            Get
                Return ResourceManager.GetString("TransmissionGap", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TransmissionGapLineCount() As String
            Get
                Return ResourceManager.GetString("TransmissionGapLineCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TubeType() As String
            Get
                Return ResourceManager.GetString("TubeType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserSetComment() As String
            Get
                Return ResourceManager.GetString("UserSetComment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserSetkV() As String
            Get
                Return ResourceManager.GetString("UserSetkV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserSetLocation() As String
            Get
                Return ResourceManager.GetString("UserSetLocation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserSetmA() As String
            Get
                Return ResourceManager.GetString("UserSetmA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserSetmAs() As String
            Get
                Return ResourceManager.GetString("UserSetmAs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserSetSSD() As String
            Get
                Return ResourceManager.GetString("UserSetSSD", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserSetTime() As String
            Get
                Return ResourceManager.GetString("UserSetTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidkVValues() As String
            Get
                Return ResourceManager.GetString("ValidkVValues", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidkVWave() As String
            Get
                Return ResourceManager.GetString("ValidkVWave", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
