' Combines kV coefficient sets read from licenses with sets read from device flash into one list
' of calibrations. GetMergedCalibrations first splits each source into base calibrations, whose
' correction coefficients equal the identity, and corrections. It then marks the license sets as
' user defined and copies the license base calibrations into the result. For each license
' correction, it appends a clone of every base calibration, from either source, that has the same
' anode and filter, overwritten with the correction's values. The protected lists carry the state
' between these steps, and the input sets are modified in place.
Imports System.Globalization
Imports System.Collections.ObjectModel

Public Class CorrectionsToCalibrationsMerger

  ''' <summary>
  ''' Filled during GetMergedCalibrations and replaced with new lists on each call; Nothing before
  ''' the first call.
  ''' </summary>
  Private _BaseCalibrationsFromLicenses As List(Of kVCoefficientSet)
  Private _BaseCalibrationsFromFlash As IEnumerable(Of kVCoefficientSet)
  Private _CorrectionsFromFlash As IEnumerable(Of kVCoefficientSet)
  Private _CorrectionsFromLicense As List(Of kVCoefficientSet)

  ''' <summary>
  ''' Stored as given and only enumerated inside GetMergedCalibrations, so the sequences must still
  ''' be readable when that runs.
  ''' </summary>
  Private ReadOnly _fromLicenses As IEnumerable(Of kVCoefficientSet)
  Private ReadOnly _fromFlash As IEnumerable(Of kVCoefficientSet)


  Protected Property BaseCalibrationsFromLicenses() As List(Of kVCoefficientSet)
    Get
      Return _BaseCalibrationsFromLicenses
    End Get
    Set(value As List(Of kVCoefficientSet))
      _BaseCalibrationsFromLicenses = value
    End Set
  End Property
  Protected Property BaseCalibrationsFromFlash() As IEnumerable(Of kVCoefficientSet)
    Get
      Return _BaseCalibrationsFromFlash
    End Get
    Set(value As IEnumerable(Of kVCoefficientSet))
      _BaseCalibrationsFromFlash = value
    End Set
  End Property
  Protected Property CorrectionsFromFlash() As IEnumerable(Of kVCoefficientSet)
    Get
      Return _CorrectionsFromFlash
    End Get
    Set(value As IEnumerable(Of kVCoefficientSet))
      _CorrectionsFromFlash = value
    End Set
  End Property
  Protected Property CorrectionsFromLicense() As List(Of kVCoefficientSet)
    Get
      Return _CorrectionsFromLicense
    End Get
    Set(value As List(Of kVCoefficientSet))
      _CorrectionsFromLicense = value
    End Set
  End Property


  Public Sub New(fromLicenses As IEnumerable(Of kVCoefficientSet), fromFlash As IEnumerable(Of kVCoefficientSet))

    If fromLicenses Is Nothing Then
      Throw New ArgumentNullException("fromLicenses")
    End If
    If fromFlash Is Nothing Then
      Throw New ArgumentNullException("fromFlash")
    End If

    _fromLicenses = fromLicenses
    _fromFlash = fromFlash
  End Sub


  ''' <summary>
  ''' Order matters: segmentation creates the lists before anything reads them. License sets are
  ''' marked user defined before merging, so merged sets, which copy DefinitionSource from the
  ''' correction, come out user defined too. Flash base calibrations reach the result only as merged
  ''' clones.
  ''' </summary>
  Public Function GetMergedCalibrations() As ReadOnlyCollection(Of kVCoefficientSet)

    SegmentateCalibrationsAndCorrections()

    SetDefinitionSourceToUserDefined(BaseCalibrationsFromLicenses)
    SetDefinitionSourceToUserDefined(CorrectionsFromLicense)

    Dim result As New List(Of kVCoefficientSet)()
    result.AddRange(BaseCalibrationsFromLicenses)
    MergeCalibrationsAndCorrections(result)
    Return result.AsReadOnly()
  End Function

  Private Shared Sub SetDefinitionSourceToUserDefined(kVCoefficientSets As List(Of kVCoefficientSet))
    Dim kVSet As kVCoefficientSet
    For Each kVSet In kVCoefficientSets
      If kVSet.DefinitionSource <> kVCoefficientSet.DefinitionSources.Userdefined Then
        kVSet.DefinitionSource = kVCoefficientSet.DefinitionSources.Userdefined
      End If
    Next
  End Sub

  Private Sub MergeCalibrationsAndCorrections(result As List(Of kVCoefficientSet))

    For i As Integer = 0 To CorrectionsFromLicense.Count - 1
      Dim correction = CorrectionsFromLicense(i)
      MatchCalibrationsWithThisCorrection(correction, result)
    Next
  End Sub


  Private Sub MatchCalibrationsWithThisCorrection(correction As kVCoefficientSet, result As List(Of kVCoefficientSet))
    Dim matchingBaseCalibrations = New List(Of kVCoefficientSet)

    ' License matches are added before flash matches, which fixes the order of the merged sets
    ' made from this correction.
    Dim licenseMatches = From b In BaseCalibrationsFromLicenses Where AreMatching(b, correction)
    Dim flashMatches = From b In BaseCalibrationsFromFlash Where AreMatching(b, correction)

    matchingBaseCalibrations.AddRange(licenseMatches)
    matchingBaseCalibrations.AddRange(flashMatches)

    MergeCorrectionToOneOrMoreBaseCalibrations(matchingBaseCalibrations, correction, result)
  End Sub

  ''' <summary>
  ''' Zero matches add nothing. One match keeps the correction's name. Several matches append the
  ''' base name in parentheses, so correction "C" matching bases "A" and "B" yields "C (A)" then "C
  ''' (B)".
  ''' </summary>
  Private Shared Sub MergeCorrectionToOneOrMoreBaseCalibrations(matchingBaseCalibration As IEnumerable(Of kVCoefficientSet), correction As kVCoefficientSet, result As List(Of kVCoefficientSet))

    If matchingBaseCalibration.Count = 1 Then
      Dim name As String = correction.Name
      Dim merged As kVCoefficientSet = MergeCalibrationAndCorrection(matchingBaseCalibration.First(), correction, name)
      result.Add(merged)

    ElseIf matchingBaseCalibration.Count > 1 Then
      For Each b In matchingBaseCalibration
        Dim nameToSet As String = String.Format(CultureInfo.CurrentCulture, "{0} ({1})", correction.Name, b.Name)

        Dim merged As kVCoefficientSet = MergeCalibrationAndCorrection(b, correction, nameToSet)
        result.Add(merged)
      Next

    End If
  End Sub

  ''' <summary>
  ''' Works on local copies of the IDs, so neither set is changed. Only an Unknown/Unknown pair is
  ''' read as W/Al: Unknown/Unknown matches W/Al, but Unknown/Al does not match W/Al.
  ''' </summary>
  Friend Shared Function AreMatching(base As kVCoefficientSet, correction As kVCoefficientSet) As Boolean

    Dim baseAnodeFilter = base.Anode
    Dim correctionAnodeFilter = correction.Anode
    Dim baseFilter = base.Filter
    Dim correctionFilter = correction.Filter

    ChangeIfUnknownUnknownCombination(baseAnodeFilter, baseFilter)
    ChangeIfUnknownUnknownCombination(correctionAnodeFilter, correctionFilter)

    Return baseAnodeFilter = correctionAnodeFilter AndAlso baseFilter = correctionFilter
  End Function

  Private Shared Sub ChangeIfUnknownUnknownCombination(ByRef anode As kVCoefficientSet.AnodeFilterID, ByRef filter As kVCoefficientSet.AnodeFilterID)
    If anode = kVCoefficientSet.AnodeFilterID.Unknown AndAlso filter = kVCoefficientSet.AnodeFilterID.Unknown Then
      anode = kVCoefficientSet.AnodeFilterID.W
      filter = kVCoefficientSet.AnodeFilterID.Al
    End If
  End Sub


  ''' <summary>
  ''' Starts from a clone of the base so its other settings carry over, then takes name, tube,
  ''' source and every correction coefficient from the correction; StandardSet is cleared.
  ''' </summary>
  Private Shared Function MergeCalibrationAndCorrection(baseCalibration As kVCoefficientSet, correction As kVCoefficientSet, name As String) As kVCoefficientSet

    Dim mergedSet = baseCalibration.Clone()
    mergedSet.Name = name
    mergedSet.StandardSet = False
    mergedSet.TubeID = correction.TubeID
    mergedSet.DefinitionSource = correction.DefinitionSource
    mergedSet.DoseCorrectionLevel = correction.DoseCorrectionLevel
    mergedSet.DoseCorrectionFactor = correction.DoseCorrectionFactor
    mergedSet.TriggerLevel = correction.TriggerLevel
    mergedSet.kVPolynomFactorA = correction.kVPolynomFactorA
    mergedSet.kVPolynomFactorB = correction.kVPolynomFactorB
    mergedSet.kVPolynomFactorC = correction.kVPolynomFactorC
    mergedSet.HvlCorrectionFactorA = correction.HvlCorrectionFactorA
    mergedSet.HvlCorrectionFactorB = correction.HvlCorrectionFactorB
    mergedSet.HvlCorrectionFactorC = correction.HvlCorrectionFactorC

    Return mergedSet
  End Function

  ''' <summary>
  ''' InitLists must run first because the overload only appends; running it on every call keeps
  ''' repeated calls from accumulating duplicates.
  ''' </summary>
  Private Sub SegmentateCalibrationsAndCorrections()


    InitLists()

    SegmentateCalibrationsAndCorrections(_fromLicenses, BaseCalibrationsFromLicenses, CorrectionsFromLicense)
    SegmentateCalibrationsAndCorrections(_fromFlash, BaseCalibrationsFromFlash, CorrectionsFromFlash)
  End Sub

  ''' <summary>
  ''' Gaps are filled before classifying, so a set with no correction data counts as a base
  ''' calibration. For example, all factors 0, level 0 and trigger 0 becomes identity, while a dose
  ''' factor of 1.05 stays a correction.
  ''' </summary>
  Private Shared Sub SegmentateCalibrationsAndCorrections(kVSets As IEnumerable(Of kVCoefficientSet), calibrations As List(Of kVCoefficientSet), corrections As List(Of kVCoefficientSet))
    Dim kVCoefficientSet As kVCoefficientSet
    For Each kVCoefficientSet In kVSets
      SetMissingCorrectionsToIdentity(kVCoefficientSet)

      If IsBaseCalibration(kVCoefficientSet) Then
        calibrations.Add(kVCoefficientSet)
      Else
        corrections.Add(kVCoefficientSet)
      End If
    Next
  End Sub

  ''' <summary>
  ''' An all-zero group counts as unset and gets its identity written into the caller's object:
  ''' polynomial 0,0,0 becomes 0,1,0, likewise for HVL, and dose factor 0 becomes 1. A group such as
  ''' 0.5,0,0 is left alone.
  ''' </summary>
  Private Shared Sub SetMissingCorrectionsToIdentity(kVCoefficientSet As kVCoefficientSet)
    With kVCoefficientSet
      If .kVPolynomFactorB = 0 AndAlso .kVPolynomFactorA = 0 AndAlso .kVPolynomFactorC = 0 Then
        .kVPolynomFactorB = 1.0
      End If

      If .DoseCorrectionFactor = 0 Then
        .DoseCorrectionFactor = 1.0
      End If

      If .HvlCorrectionFactorA = 0 AndAlso .HvlCorrectionFactorB = 0 AndAlso .HvlCorrectionFactorC = 0 Then
        .HvlCorrectionFactorB = 1.0
      End If
    End With
  End Sub


  Private Sub InitLists()
    BaseCalibrationsFromLicenses = New List(Of kVCoefficientSet)()
    CorrectionsFromLicense = New List(Of kVCoefficientSet)()

    BaseCalibrationsFromFlash = New List(Of kVCoefficientSet)()
    CorrectionsFromFlash = New List(Of kVCoefficientSet)()
  End Sub

  Private Shared Function IsBaseCalibration(kVCoefficientSet As kVCoefficientSet) As Boolean
    Return AreCorrectionCoefficientsIdentity(kVCoefficientSet)
  End Function


  Private Shared Function AreCorrectionCoefficientsIdentity(kVCoefficientSet As kVCoefficientSet) As Boolean
    ' Identity means polynomial and HVL factors 0, 1, 0, dose factor 1, and dose correction level
    ' and trigger level 0; the Doubles are compared exactly, so 1.0000001 counts as a correction.
    Return CorrectionIsEqual(kVCoefficientSet, 0.0R, 1.0R, 0.0R, 1.0R, 0, 0.0R, 0.0R, 1.0R, 0.0R)
  End Function

  Private Shared Function CorrectionIsEqual(kVCoefficientSet As kVCoefficientSet, polFactorA As Double, polFactorB As Double, polFactorC As Double, _
                                 doseFactor As Double, doseLevel As Integer, triggerLevel As Double, hvlFactorA As Double, hvlFactorB As Double, hvlFactorC As Double) As Boolean

    With kVCoefficientSet

      If .kVPolynomFactorA <> polFactorA OrElse .kVPolynomFactorB <> polFactorB OrElse .kVPolynomFactorC <> polFactorC OrElse .DoseCorrectionFactor <> doseFactor OrElse _
          .DoseCorrectionLevel <> doseLevel OrElse .TriggerLevel <> triggerLevel OrElse .HvlCorrectionFactorA <> hvlFactorA OrElse _
          .HvlCorrectionFactorB <> hvlFactorB OrElse .HvlCorrectionFactorC <> hvlFactorC Then
        Return False
      End If
    End With

    Return True
  End Function
End Class
