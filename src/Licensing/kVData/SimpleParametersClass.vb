' Flat set of public scalar tuning values for a kV parameter set, kept as fields so XmlSerializer
' writes and reads each one as a child element; KVSync's wrapper properties read and write
' AnodeID, FilterID, Name and TubeID here.
Namespace kVData
Public Class SimpleParametersClass
    Public Comment As String
    Public itermax As Integer
    Public thV As Double
    Public thxf As Double
    Public xfs As Double
    Public xfr As Double
    Public xmax As Double
    Public xmin As Double
    Public Vstart As Double
    Public Vmin As Double
    Public Vmax As Double
    Public Vsw As Double
    Public V1sw As Double
    Public xsw As Double
    Public Gain As Double
    Public TimeLimit As Double
    Public Percent1 As Double
    Public SlowSamples As Double
    Public MinSampleCount As Double
    Public kVPolynomFactorA As Double
    Public kVPolynomFactorB As Double
    Public kVPolynomFactorC As Double
    Public AnodeID As Integer
    Public FilterID As Integer
    Public Name As String
    Public TubeID As Integer
    Public DoseCorrectionFactor As Double
    Public DoseCorrectionLevel As Integer
    Public TriggerLevel As Integer
    Public HvlCorrectionFactorA As Double
    Public HvlCorrectionFactorB As Double
    Public HvlCorrectionFactorC As Double

    ''' <summary>
    ''' The public parameterless constructor lets XmlSerializer create instances; every number
    ''' starts at zero and every string at Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
End Namespace
