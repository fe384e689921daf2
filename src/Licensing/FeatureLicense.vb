''' <summary>
''' Multimeter-based license for a named feature, whose full constructor copies the feature tag into
''' Serial as well as FeatureTag. CheckLicense first runs the inherited meter and expiry check,
''' passing 0 and an empty tag, then turns a valid result into LicenseInvalid unless Serial equals
''' the requested tag; an expired result stays expired. Because Serial is what gets compared,
''' setting FeatureTag later does not change the outcome, and the parameterless constructor leaves
''' Identifier unset.
''' </summary>
Public Class FeatureLicense
    Inherits AbstractLicenseBasedOnMultimeter

    Private _featureTag As String

    Public Property FeatureTag() As String
        Get
            Return _featureTag
        End Get
        Set(ByVal value As String)
            _featureTag = value
        End Set
    End Property

    Public Overrides Function CheckLicense(ByVal currentMultiMeterSerial As String, ByVal connectedMultiMeterSerialHistory As System.Collections.Generic.List(Of String), ByVal softwareVersionNumber As Integer, ByVal featureTag As String) As LicenseCheckResult
        Dim result As LicenseCheckResult = MyBase.CheckLicense(currentMultiMeterSerial, connectedMultiMeterSerialHistory, 0, "")
        If result.LicenseValid Then
            If Me.Serial <> featureTag Then
                result.LicenseValid = False
                result.LicenseState = LicenseCheckResult.States.LicenseInvalid
            End If

        End If
        Return result
    End Function

    Friend Sub New(ByVal name As String, ByVal featureTag As String, ByVal needsPresenceBinding As Boolean)
        Me._identifier = "Feature License: " & name
        Me._featureTag = featureTag
        Me.NeedsPresenceBinding = needsPresenceBinding
        Me.Serial = Me._featureTag
    End Sub

    Friend Sub New()

    End Sub

End Class
