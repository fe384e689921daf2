''' <summary>
''' License bound to one multimeter serial, which may be a prefix pattern ending in "*".
''' CheckLicense accepts an exact or pattern match, then sets LicenseValid, or LicenseExpired with
''' LicenseValid cleared; a non-match is never valid and becomes
''' LicenseValidButNotForCurrentMultiMeter or LicenseExpiredAndNotForCurrentMultiMeter by the same
''' expiry test. LicenseListContainsSerial walks the list in order and stops at the first entry that
''' compares equal to a fresh super-wildcard license for its licensee, equals the serial, or
''' pattern-matches it. The list overload fails on a Nothing history, checks an empty history as one
''' empty serial, which only a bare "*", an empty serial or a wildcard-equal entry matches, and
''' otherwise tries each serial in turn.
''' </summary>
Public Class MultiMeterLicense
    Inherits AbstractLicense
    Protected _isSuperWildCardMultiMeter As Boolean = False
    Public Property IsSuperWildCardMultiMeter() As Boolean
        Get
            Return _isSuperWildCardMultiMeter
        End Get
        Set(ByVal value As Boolean)
            Me._isSuperWildCardMultiMeter = False
        End Set
    End Property

    Public Overrides Function CheckLicense(ByVal CurrentMultiMeterSerial As String, _
            ByVal ConnectedMultiMeterSerialHistory As List(Of String), _
            ByVal SoftwareVersionNumber As Integer, _
            ByVal FeatureTag As String) As LicenseCheckResult

        Dim result As New LicenseCheckResult
        If Me.Serial = CurrentMultiMeterSerial Then
            result.LicenseValid = True
            CheckExpiration(result)
        Else
            If AbstractLicense.CheckAsteriskSerial(Me.Serial, CurrentMultiMeterSerial) Then
                result.LicenseValid = True
                CheckExpiration(result)
            Else
                result.LicenseValid = False
                CheckExpirationInvalidLicense(result)
            End If
        End If
        Return result
    End Function

    Private Sub CheckExpirationInvalidLicense(ByVal LicenseCheckResult As LicenseCheckResult)
        If Me.IsNotExpired Then
            LicenseCheckResult.LicenseState = Licensing.LicenseCheckResult.States.LicenseValidButNotForCurrentMultiMeter
        Else
            LicenseCheckResult.LicenseState = Licensing.LicenseCheckResult.States.LicenseExpiredAndNotForCurrentMultiMeter
        End If
    End Sub

    Private Sub CheckExpiration(ByVal LicenseCheckResult As LicenseCheckResult)
        If Me.IsNotExpired Then
            LicenseCheckResult.LicenseState = Licensing.LicenseCheckResult.States.LicenseValid
        Else
            LicenseCheckResult.LicenseState = Licensing.LicenseCheckResult.States.LicenseExpired
            LicenseCheckResult.LicenseValid = False
        End If
    End Sub

    Friend Shared Function LicenseListContainsSerial(ByVal MultiMeters As List(Of MultiMeterLicense), ByVal currentSerial As String) As Boolean
        Console.WriteLine("Check 'MMLicenseListContainsSerial' with " & MultiMeters.Count & " items in 'MultiMeters'")
        For Each li As MultiMeterLicense In MultiMeters

            Dim wildCardLicense As MultiMeterLicense = LicenseFactory.GetSuperWildCardMultiMeterLicense(li.Licensee)
            If li.Compare(wildCardLicense) Then Return True
            If li.Serial = currentSerial Then Return True
            If AbstractLicense.CheckAsteriskSerial(li, currentSerial) Then Return True

            Console.WriteLine(li.Identifier & ": Check 'MMLicenseListContainsSerial' is not a hit.")


        Next
        Console.WriteLine("Check 'MMLicenseListContainsSerial' completely unsucessfull.")
        Return False
    End Function

    Friend Shared Function LicenseListContainsSerial(ByVal MultiMeters As List(Of MultiMeterLicense), ByVal currentSerials As List(Of String)) As Boolean
        If currentSerials Is Nothing Then Return False
        If currentSerials.Count = 0 Then If LicenseListContainsSerial(MultiMeters, "") Then Return True


        For Each li As String In currentSerials
            If LicenseListContainsSerial(MultiMeters, li) Then Return True
        Next

        Return False
    End Function

    Friend Sub New()
        Me._identifier = "MultiMeter License"
    End Sub

End Class
