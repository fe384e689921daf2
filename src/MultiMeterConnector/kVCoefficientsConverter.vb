' Copies kV coefficient data between the KVParameters type and kVCoefficientSet, field by field.
' One overload builds a new kVCoefficientSet from a KVParameters and marks it as defined in flash.
' The other writes a kVCoefficientSet's values into an existing KVParameters. That reverse
' direction skips Gain, ID, MinSampleCount, Percent1, SlowSamples, TimeLimit and the definition
' source, so the destination keeps its own values for those.
Imports CyriVan.KVParameters

''' <summary>
'''   A converter between KVParameters and kVCoefficientSet
''' </summary>
Public Class kVCoefficientsConverter
  ''' <summary>
  ''' The private constructor prevents instances; the class is used only through its shared methods.
  ''' </summary>
  Private Sub New()

  End Sub
  ''' <summary>
  ''' A null source gives Nothing instead of throwing. Every set produced here is marked FromFlash,
  ''' whatever its origin, which is how CorrectionsToCalibrationsMerger and Detector tell it apart
  ''' from user-defined sets.
  ''' </summary>
  Public Shared Function Convert(ByVal sourcekVSet As CyriVan.KVParameters) As kVCoefficientSet
    If sourcekVSet Is Nothing Then Return Nothing

    Dim target = New kVCoefficientSet()
    With target
      ' The integer anode and filter IDs are cast without checking, so their numbering must line
      ' up with the AnodeFilterID members.
      .Anode = CType(sourcekVSet.AnodeID, kVCoefficientSet.AnodeFilterID)
      .DefinitionSource = kVCoefficientSet.DefinitionSources.FromFlash
      .Description = sourcekVSet.Description
      .Filter = CType(sourcekVSet.FilterID, kVCoefficientSet.AnodeFilterID)
      .Gain = sourcekVSet.Gain
      .IconID = sourcekVSet.IconID
      .InternalID = sourcekVSet.ID
      .IterMax = sourcekVSet.itermax
      .LegalMeasurement = sourcekVSet.EichFlag
      .MinSampleCount = sourcekVSet.MinSampleCount
      .ModalityType = sourcekVSet.ModalityType
      .Name = sourcekVSet.Name
      .Percent1 = sourcekVSet.Percent1
      .SlowSamples = sourcekVSet.SlowSamples
      .StandardSet = sourcekVSet.StandardSet
      .thV = sourcekVSet.thV
      .thxf = sourcekVSet.thxf
      .TimeLimit = sourcekVSet.TimeLimit
      .V1sw = sourcekVSet.V1sw
      .Vmax = sourcekVSet.Vmax
      .Vmin = sourcekVSet.Vmin
      .Vstart = sourcekVSet.Vstart
      .Vsw = sourcekVSet.Vsw
      .xfr = sourcekVSet.xfr
      .xfs = sourcekVSet.xfs
      .xmax = sourcekVSet.xmax
      .xmin = sourcekVSet.xmin
      .xsw = sourcekVSet.xsw
      .TubeID = sourcekVSet.TubeID
      .kVPolynomFactorA = sourcekVSet.kVPolynomFactorA
      .kVPolynomFactorB = sourcekVSet.kVPolynomFactorB
      .kVPolynomFactorC = sourcekVSet.kVPolynomFactorC
      .DoseCorrectionFactor = sourcekVSet.DoseCorrectionFactor
      .DoseCorrectionLevel = CType(sourcekVSet.DoseCorrectionLevel, Integer)
      .TriggerLevel = CType(sourcekVSet.TriggerLevel, Integer)
      .HvlCorrectionFactorA = sourcekVSet.HvlCorrectionCoefficientA
      .HvlCorrectionFactorB = sourcekVSet.HvlCorrectionCoefficientB
      .HvlCorrectionFactorC = sourcekVSet.HvlCorrectionCoefficientC
      .a1 = sourcekVSet.Coefficient(CoeffTypes.a1)
      .a2 = sourcekVSet.Coefficient(CoeffTypes.a2)
      .a3 = sourcekVSet.Coefficient(CoeffTypes.a3)
      .ad = sourcekVSet.Coefficient(CoeffTypes.ad)
      .b1 = sourcekVSet.Coefficient(CoeffTypes.b1)
      .b2 = sourcekVSet.Coefficient(CoeffTypes.b2)
      .dd = sourcekVSet.Coefficient(CoeffTypes.dd)
      .e = sourcekVSet.Coefficient(CoeffTypes.e)
    End With

    Return target
  End Function

  ''' <summary>
  ''' Writes into the object destkVSet refers to and never assigns the reference itself. A null
  ''' source or null destination makes the call return silently with nothing written.
  ''' </summary>
  Public Shared Sub Convert(sourcekVSet As kVCoefficientSet, ByRef destkVSet As CyriVan.KVParameters)

    If sourcekVSet Is Nothing Then
      Return
    End If

    Dim toSet As CyriVan.KVParameters = destkVSet
    If toSet Is Nothing Then
      Return
    End If

    With toSet
      .AnodeID = CType(sourcekVSet.Anode, Integer)
      .Description = sourcekVSet.Description
      .FilterID = CType(sourcekVSet.Filter, Integer)
      .IconID = sourcekVSet.IconID
      .itermax = CInt(sourcekVSet.IterMax)
      .EichFlag = sourcekVSet.LegalMeasurement
      .ModalityType = sourcekVSet.ModalityType
      .Name = sourcekVSet.Name
      .StandardSet = sourcekVSet.StandardSet
      .thV = sourcekVSet.thV
      .thxf = sourcekVSet.thxf
      .V1sw = sourcekVSet.V1sw
      .Vmax = sourcekVSet.Vmax
      .Vmin = sourcekVSet.Vmin
      .Vstart = sourcekVSet.Vstart
      .Vsw = sourcekVSet.Vsw
      .xfr = sourcekVSet.xfr
      .xfs = sourcekVSet.xfs
      .xmax = sourcekVSet.xmax
      .xmin = sourcekVSet.xmin
      .xsw = sourcekVSet.xsw
      .TubeID = sourcekVSet.TubeID
      .kVPolynomFactorA = sourcekVSet.kVPolynomFactorA
      .kVPolynomFactorB = sourcekVSet.kVPolynomFactorB
      .kVPolynomFactorC = sourcekVSet.kVPolynomFactorC
      .DoseCorrectionFactor = sourcekVSet.DoseCorrectionFactor
      ' Integers are cast back to the KVParameters enums without a range check, so a value outside
      ' those enums is kept as is.
      .DoseCorrectionLevel = CType(sourcekVSet.DoseCorrectionLevel, CyriVan.KVParameters.DoseCorrectionLevels)
      .TriggerLevel = CType(sourcekVSet.TriggerLevel, CyriVan.KVParameters.TriggerLevels)

      .HvlCorrectionCoefficientA = sourcekVSet.HvlCorrectionFactorA
      .HvlCorrectionCoefficientB = sourcekVSet.HvlCorrectionFactorB
      .HvlCorrectionCoefficientC = sourcekVSet.HvlCorrectionFactorC

      .Coefficient(CoeffTypes.a1) = sourcekVSet.a1
      .Coefficient(CoeffTypes.a2) = sourcekVSet.a2
      .Coefficient(CoeffTypes.a3) = sourcekVSet.a3
      .Coefficient(CoeffTypes.ad) = sourcekVSet.ad

      .Coefficient(CoeffTypes.b1) = sourcekVSet.b1
      .Coefficient(CoeffTypes.b2) = sourcekVSet.b2

      .Coefficient(CoeffTypes.dd) = sourcekVSet.dd
      .Coefficient(CoeffTypes.e) = sourcekVSet.e
    End With
  End Sub
End Class
