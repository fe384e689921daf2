''' <summary>
''' Licence for one software version. The version number is the Serial, which
''' Licenses.SoftwareLicenseIsAvailable parses back.
''' </summary>
Public Class SoftwareLicense
    Inherits AbstractLicenseBasedOnMultimeter

    Friend Sub New(ByVal versionNumber As Integer)
        Me.New()
        Me.Serial = versionNumber.ToString
    End Sub

    Friend Sub New()
        Me._identifier = "Software License"
    End Sub

End Class
