''' <summary>
''' Read-only view of one measurement's results. Values come as IResultItem, so each one carries its
''' own validity, change and formatting state.
''' </summary>
Public Interface IConnectorMeasurement

#Region "general"

    ReadOnly Property Completed() As Boolean

#End Region

#Region "session param section"

    ''' <summary>
    ''' Gets the status of background compesation
    ''' </summary>
    ''' <value><c>true</c> the measured values are corrected by background.</value>
    ''' <returns>current status</returns>
    ''' <remarks>On creation of a new form it automatically gets the value from the underlying configuration. Can be changed by the user with each measurement</remarks>
    ReadOnly Property BackgroundCompensated() As Boolean

    ''' <summary>
    ''' Gets the activity status of software filter
    ''' </summary>
    ''' <value><c>true</c> the duration filter (software filter) has been active during the measurement</value>
    ''' <returns>filter activity</returns>
    ''' <remarks>On creation of a new form it automatically gets the value from the underlying configuration.
    ''' This parameter can be forced by the user only if software filtering is active in the backend configuration.
    ''' Otherwise it is always set to «false» regardless of the setting in the backend. Start of measurement may be disabled 
    ''' until proper sensitivity is set for the measurement.</remarks>
    ReadOnly Property DurationFiltered() As Boolean

#End Region

#Region "time section"

    ''' <summary>
    ''' Gets the absolute start time of measurement
    ''' </summary>
    ''' <value></value>
    ''' <returns>instance to hold the formatted value</returns>
    ''' <remarks></remarks>
    ReadOnly Property StartTime() As IResultItem

    ''' <summary>
    ''' Gets the duration of measurement
    ''' </summary>
    ''' <value></value>
    ''' <returns>instance to hold the formatted value</returns>
    ''' <remarks></remarks>
    ReadOnly Property Duration() As IResultItem

#End Region

#Region "dose section"

    ''' <summary>
    ''' Gets the dose values of internal channel result
    ''' </summary>
    ''' <value></value>
    ''' <returns>internal dose channel result</returns>
    ''' <remarks></remarks>
    ReadOnly Property InternalDoseChannel() As IChannelResults

    ''' <summary>
    ''' Gets the dose values of external channel 1 result
    ''' </summary>
    ''' <value></value>
    ''' <returns>external channel 1 result</returns>
    ''' <remarks></remarks>
    ReadOnly Property ExternalDoseChannel1() As IChannelResults

    ''' <summary>
    ''' Gets the dose values of external channel 2 result
    ''' </summary>
    ''' <value></value>
    ''' <returns>external channel 2 result</returns>
    ''' <remarks></remarks>
    ReadOnly Property ExternalDoseChannel2() As IChannelResults

    ''' <summary>
    ''' Gets the ratio of total dose of channel 1 and total dose of channel 2 
    ''' </summary>
    ''' <value></value>
    ''' <returns>Ratio of external total doses</returns>
    ''' <remarks></remarks>
    ReadOnly Property DoseRatio() As IResultItem

#End Region

#Region "measurement errors"

    ''' <summary>
    ''' These flags describe the measurement as a whole and are separate from the IsValid of each
    ''' item.
    ''' </summary>
    ReadOnly Property ChannelCountRateOverflow() As Boolean

    ReadOnly Property MeasurementMemoryOverflow() As Boolean

    ReadOnly Property TransmissionGap() As Boolean

    ReadOnly Property TransmissionGapLineCount() As Long

    ReadOnly Property MeasurementFailure() As Boolean

#End Region

#Region "kV section"

    ''' <summary>
    ''' kV values and kV wave have separate validity flags. Check the flag that matches the data
    ''' being used.
    ''' </summary>
    ReadOnly Property ValidkVValues() As Boolean

    ReadOnly Property ValidkVWave() As Boolean

    ReadOnly Property AvekV() As IResultItem

    ReadOnly Property HVL() As IResultItem

    ReadOnly Property Filtration() As IResultItem

    ReadOnly Property kVp() As IResultItem

    ReadOnly Property PPV() As IResultItem

    ReadOnly Property Pulsed() As Boolean

    ReadOnly Property Pulses() As IPulseTimeResults

    ReadOnly Property TypicalPulses() As IPulseTimeResults

#End Region

    ''' <summary>
    ''' In general all channels of a specific results are modeled with this interface.
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IChannelResults

        ''' <summary>
        ''' The same shape serves the internal channel and both external channels.
        ''' </summary>
        ReadOnly Property Dose() As IResultItem
        ReadOnly Property Rate() As IResultItem
        ReadOnly Property OnlineRate() As IResultItem
        ''' <summary>
        ''' AllPulses and TypicalPulses share one type, so the same selections are available over
        ''' either set: average, minimum and maximum width, and minimum and maximum dose.
        ''' </summary>
        ReadOnly Property AllPulses() As IPulseChannelResults
        ReadOnly Property TypicalPulses() As IPulseChannelResults

    End Interface

    ''' <summary>
    ''' Holds the value of dose and rate of a specific pulse
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IPulseChannelResult

        ReadOnly Property Dose() As IResultItem

        ReadOnly Property Rate() As IResultItem

        ''' <summary>
        ''' Ties the dose and rate to one pulse in the series.
        ''' </summary>
        ReadOnly Property PulseIndex() As Long

    End Interface

    ''' <summary>
    ''' In general all channels' pulse results are modeled with this interface.
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IPulseChannelResults

        ReadOnly Property Average() As IPulseChannelResult
        ReadOnly Property MinWidth() As IPulseChannelResult
        ReadOnly Property MaxWidth() As IPulseChannelResult
        ReadOnly Property MinDose() As IPulseChannelResult
        ReadOnly Property MaxDose() As IPulseChannelResult

    End Interface

    ''' <summary>
    ''' Holds the value of Width, Pause, PulseRate and Dose per pulse of a specific pulse
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IPulseTimeResult

        ReadOnly Property Width() As IResultItem

        ReadOnly Property Pause() As IResultItem

        ReadOnly Property PulseRate() As IResultItem

        ReadOnly Property PulseIndex() As Long

    End Interface

    ''' <summary>
    ''' In general all pulse time results are modeled with this interface.
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IPulseTimeResults
        ReadOnly Property PulseCount() As Long
        ReadOnly Property Average() As IPulseTimeResult
        ReadOnly Property MinWidth() As IPulseTimeResult
        ReadOnly Property MaxWidth() As IPulseTimeResult
        ''' <summary>
        ''' IPulseTimeResult has no dose member. For MinDose and MaxDose this gives only the timing
        ''' of that pulse, and its dose is found in the channel's IPulseChannelResults.
        ''' </summary>
        ReadOnly Property MinDose() As IPulseTimeResult
        ReadOnly Property MaxDose() As IPulseTimeResult

    End Interface

    ''' <summary>
    ''' Declared without an access modifier. Nested in an interface, it is Public like its siblings.
    ''' </summary>
    Interface IResultItem

        ''' <summary>
        ''' Gets the formatted measurement result value as string
        ''' </summary>
        ''' <value></value>
        ''' <returns>if the measurement result is valid the formated value is returned. If not the String "---"</returns>
        ''' <remarks>This method takes into account SignificantDigitCount and other format relevant parameters</remarks>
        ReadOnly Property Value As Object

        ReadOnly Property SignificantDigitCount As Integer

        ''' <summary>
        ''' Gets the status of value changes
        ''' </summary>
        ''' <value><c>true</c> the value has changed in the last reading interval.</value>
        ''' <returns>change status</returns>
        ''' <remarks></remarks>
        ReadOnly Property Changed() As Boolean

        ''' <summary>
        ''' Active and IsValid are independent flags, so read IsValid before using Value.
        ''' </summary>
        ReadOnly Property Active() As Boolean

        ReadOnly Property IsValid() As Boolean

    End Interface

End Interface
