''' <summary>
''' Holds one sampled waveform: its kind (dose rate by default, kV or scope), its source channel,
''' its start, end and duration and sample interval in seconds, and its sample array with its
''' minimum and maximum values.
''' </summary>
Public Class Waveform

    Public WaveformType As WaveformTypes = WaveformTypes.DoseRate
    Public SourceChannel As SourceChannels
    Public StartTime, EndTime, Duration As Double       ' seconds
    Public SampleInterval As Double                     ' seconds
    Public WaveArray() As Single
    Public ValueMin, ValueMax As Single

    Public Enum SourceChannels
        Multi = 0
        External0
        External1
        External2
        External3
        External4
        External5
        Other
    End Enum

    Public Enum WaveformTypes
        DoseRate = 0
        kV
        Scope
    End Enum

End Class
