''' <summary>
''' Multimeter-based license whose CheckLicense always returns LicenseInvalid, ignoring its meter
''' list, expiry and arguments; the constructor sets the Identifier text, and Calibration holds a
''' DetectorCalibrationSetting, which has no data and only an assembly-internal constructor.
''' </summary>
Public Class DetectorLicense
    Inherits AbstractLicenseBasedOnMultimeter

    Public Calibration As DetectorCalibrationSetting

    Public Overrides Function CheckLicense(ByVal CurrentMultiMeterSerial As String, _
                                           ByVal ConnectedMultiMeterSerialHistory As List(Of String), _
                                           ByVal SoftwareVersionNumber As Integer, _
                                           ByVal FeatureTag As String) As LicenseCheckResult

        Dim result As New LicenseCheckResult
        result.LicenseState = LicenseCheckResult.States.LicenseInvalid
        result.LicenseValid = False
        Return result
    End Function
    Friend Sub New()
        Me._identifier = "Detector License"
    End Sub

End Class

Public Class DetectorCalibrationSetting
    Friend Sub New()
    End Sub
End Class
