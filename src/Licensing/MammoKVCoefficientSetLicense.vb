''' <summary>
''' Multimeter-based license carrying a kV coefficient set in KVSyncSet; it starts with presence
''' binding on and inherits CheckLicense unchanged, so validity depends on the current meter and
''' expiry.
''' </summary>
Public Class MammoKVCoefficientSetLicense
    Inherits AbstractLicenseBasedOnMultimeter

    Private _kVSyncSet As Licensing.kVData.KVSync

    Public Property KVSyncSet() As Licensing.kVData.KVSync
        Get
            Return _kVSyncSet
        End Get
        Set(ByVal value As Licensing.kVData.KVSync)
            _kVSyncSet = value
        End Set
    End Property

    Friend Sub New()
        MyBase.New()
        Me._identifier = "kV Coefficient Set"
        Me.NeedsPresenceBinding = True
    End Sub

End Class
