''' <summary>
''' Base for licenses that are valid only together with the multimeter licenses in
''' AvailableForMultiMeter; its CheckLicense ignores the version and feature-tag arguments. With
''' NeedsPresenceBinding (True by default) the list must cover the currently connected serial,
''' otherwise any serial in the connection history, and a hit gives LicenseValid or LicenseExpired
''' by IsNotExpired while a miss gives LicenseInvalid. The shared Compare also accepts same type and
''' Serial when every meter serial in l's list appears in r's list, so r may list extra meters and
''' an empty l list always passes. The instance Compare uses it only for strict subclasses of this
''' class, else the base comparison.
''' </summary>
Public MustInherit Class AbstractLicenseBasedOnMultimeter
    Inherits AbstractLicense
    Public Property NeedsPresenceBinding As Boolean = True
    Public Property AvailableForMultiMeter As New List(Of MultiMeterLicense)

    Public Overrides Function CheckLicense(ByVal CurrentMultiMeterSerial As String, _
                                           ByVal ConnectedMultiMeterSerialHistory As List(Of String), _
                                           ByVal SoftwareVersionNumber As Integer, _
                                           ByVal FeatureTag As String) As LicenseCheckResult

        Dim result As New LicenseCheckResult

        If Me.NeedsPresenceBinding Then
            If MultiMeterLicense.LicenseListContainsSerial(AvailableForMultiMeter, CurrentMultiMeterSerial) Then
                If Me.IsNotExpired Then
                    result.LicenseState = LicenseCheckResult.States.LicenseValid
                    result.LicenseValid = True
                    Return result
                Else
                    result.LicenseState = LicenseCheckResult.States.LicenseExpired
                    result.LicenseValid = False
                    Return result
                End If
            Else
                result.LicenseState = LicenseCheckResult.States.LicenseInvalid
                result.LicenseValid = False
                Return result
            End If
        Else
            If MultiMeterLicense.LicenseListContainsSerial(AvailableForMultiMeter, ConnectedMultiMeterSerialHistory) Then
                If Me.IsNotExpired Then
                    result.LicenseState = LicenseCheckResult.States.LicenseValid
                    result.LicenseValid = True
                    Return result
                Else
                    result.LicenseState = LicenseCheckResult.States.LicenseExpired
                    result.LicenseValid = False
                    Return result
                End If

            Else
                result.LicenseState = LicenseCheckResult.States.LicenseInvalid
                result.LicenseValid = False
                Return result
            End If
        End If
    End Function


    Friend Sub New()
    End Sub

    Public Shared Overloads Function Compare(ByVal l As AbstractLicenseBasedOnMultimeter, ByVal r As AbstractLicenseBasedOnMultimeter) As Boolean
        If l.InternalID = r.InternalID And l.Serial = r.Serial Then Return True
        If l.GetType Is r.GetType And l.Serial = r.Serial Then

            For Each lMeter As MultiMeterLicense In l.AvailableForMultiMeter
                Dim result As Boolean = False
                For Each rMeter As MultiMeterLicense In r.AvailableForMultiMeter
                    If rMeter.Serial = lMeter.Serial Then
                        result = True
                        Exit For
                    End If
                Next
                If Not result Then Return False
            Next
            Return True
        End If
        Return False
    End Function
    Public Overrides Function Compare(ByVal compareTo As AbstractLicense) As Boolean
        If compareTo.GetType.IsSubclassOf(GetType(AbstractLicenseBasedOnMultimeter)) Then
            If Compare(Me, DirectCast(compareTo, AbstractLicenseBasedOnMultimeter)) Then Return True
            Return False
        Else
            Return MyBase.Compare(compareTo)
        End If

    End Function

    
End Class
