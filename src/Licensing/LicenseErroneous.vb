''' <summary>
''' License kind that never validates: it labels itself "Bad License", carries the Identifier
''' "License Error", and its CheckLicense returns LicenseInvalid whatever arguments it gets.
''' </summary>
Public Class LicenseErroneous
    Inherits AbstractLicense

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
        Me.Label = "Bad License"
        Me._identifier = "License Error"
    End Sub
End Class
