''' <summary>
''' Shared construction helpers for licenses. GetSuperWildCardMultiMeterLicense only attaches the
''' licensee to a new SuperWildCardMultiMeterLicense and returns it typed as MultiMeterLicense;
''' MultiMeterLicense.LicenseListContainsSerial builds one per list entry to compare against.
''' GetSoftwareLicense accepts versions 1 through 25, throwing ArgumentException for 0 or 26, and
''' fills the text fields from the number, so version 3 gets Description "Software License Version
''' 3" and Label "License Version 3", plus an issue time of now, a vendor and the licensee. Every
''' Select Case branch draws a new random GUID, so repeated calls for one version give different
''' InternalIDs, and such licenses compare equal only through matching type and Serial.
''' </summary>
Public Class LicenseFactory
    Private Shared _rnd As New Random

    Public Shared Function GetSuperWildCardMultiMeterLicense(ByVal Licensee As Licensee) As MultiMeterLicense
        Dim result As New SuperWildCardMultiMeterLicense
        result.Licensee = Licensee
        Return result
    End Function

    Public Shared Function GetSoftwareLicense(ByVal Licensee As Licensee, ByVal VersionNumber As Integer) As SoftwareLicense
        If VersionNumber < 1 Then Throw New ArgumentException("Version Number has to be greater than 0")
        If VersionNumber > 25 Then Throw New ArgumentException("Version Number greater than 25 not implemented yet")
        Dim result As SoftwareLicense = New SoftwareLicense(VersionNumber)
        result.Description = "Software License Version " & VersionNumber
        result.Label = "License Version " & VersionNumber
        result.LicenseIssued = Now
        result.Vendor = "Talbelia"
        result.Licensee = Licensee
        Select Case VersionNumber
            Case 1
                result.InternalID = Guid.NewGuid
            Case 2
                result.InternalID = Guid.NewGuid
            Case 3
                result.InternalID = Guid.NewGuid
            Case 4
                result.InternalID = Guid.NewGuid
            Case 5
                result.InternalID = Guid.NewGuid
            Case 6
                result.InternalID = Guid.NewGuid
            Case 7
                result.InternalID = Guid.NewGuid
            Case 8
                result.InternalID = Guid.NewGuid
            Case 9
                result.InternalID = Guid.NewGuid
            Case 10
                result.InternalID = Guid.NewGuid
            Case 11
                result.InternalID = Guid.NewGuid
            Case 12
                result.InternalID = Guid.NewGuid
            Case 13
                result.InternalID = Guid.NewGuid
            Case 14
                result.InternalID = Guid.NewGuid
            Case 15
                result.InternalID = Guid.NewGuid
            Case 16
                result.InternalID = Guid.NewGuid
            Case 17
                result.InternalID = Guid.NewGuid
            Case 18
                result.InternalID = Guid.NewGuid
            Case 19
                result.InternalID = Guid.NewGuid
            Case 20
                result.InternalID = Guid.NewGuid
            Case 21
                result.InternalID = Guid.NewGuid
            Case 22
                result.InternalID = Guid.NewGuid
            Case 23
                result.InternalID = Guid.NewGuid
            Case 24
                result.InternalID = Guid.NewGuid
            Case 25
                result.InternalID = Guid.NewGuid
        End Select
        Return result
    End Function

End Class
