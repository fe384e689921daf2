''' <summary>
''' Outcome of a licence check. Callees fill in a result that is handed to them; a new result reads
''' LicenseInvalid with LicenseValid False.
''' </summary>
Public Class LicenseCheckResult
    Public Enum States
        LicenseValid
        LicenseExpired
        LicenseInvalid
        LicenseValidButNotForCurrentMultiMeter
        LicenseExpiredAndNotForCurrentMultiMeter
    End Enum

    Public Property LicenseState As States = States.LicenseInvalid

    Public Property LicenseValid As Boolean = False
End Class
