''' <summary>
''' Base for every license kind, holding shared metadata and leaving CheckLicense to subclasses,
''' whose constructors must set _identifier, because Identifier, and so ToString, throws
''' NotImplementedException while it is Nothing. IsNotExpired treats Date.MaxValue (the default) and
''' Date.MinValue as never expiring and otherwise allows one day of grace, so an expiry at noon
''' still passes until noon the next day. Two licenses compare equal when they share InternalID and
''' Serial, or share runtime type and Serial. CheckAsteriskSerial reads a trailing "*" as a prefix
''' pattern: "AB*" matches "AB" and "AB123" but not "A", and a pattern without the asterisk never
''' matches.
''' </summary>
Public MustInherit Class AbstractLicense
    Protected _identifier As String = Nothing

    Public ReadOnly Property Identifier() As String
        Get
            If _identifier Is Nothing Then
                Throw New System.NotImplementedException("Has to be defined in subclass.")
            Else
                Return _identifier
            End If
        End Get
    End Property

    Public Property Licensee As Licensee

    Public Property InternalID As Guid = Guid.NewGuid

    Public Property LicenseIssued As Date = Now

    Public Property LicenseExpiration As Date = Date.MaxValue

    Public Function IsNotExpired() As Boolean
        If Date.Equals(LicenseExpiration, Date.MaxValue) OrElse LicenseExpiration.AddHours(24) > Now OrElse Date.Equals(LicenseExpiration, Date.MinValue) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Property Serial As String = ""

    Public Property Label As String

    Public Property Description As String

    Public Property Vendor As String

    Public Shared Function Compare(ByVal l As AbstractLicense, ByVal r As AbstractLicense) As Boolean
        If l.InternalID = r.InternalID And l.Serial = r.Serial Then Return True
        If l.GetType Is r.GetType And l.Serial = r.Serial Then Return True
        Return False
    End Function

    Public Overridable Function Compare(ByVal compareTo As AbstractLicense) As Boolean
        If Compare(Me, compareTo) Then Return True
        Return False
    End Function

    Friend Shared Function CheckAsteriskSerial(ByVal multimeterLicense As MultiMeterLicense, ByVal currentSerial As String) As Boolean
        Return CheckAsteriskSerial(multimeterLicense.Serial, currentSerial)
    End Function

    Protected Shared Function CheckAsteriskSerial(ByVal multimeterLicense As String, ByVal currentSerial As String) As Boolean
        If multimeterLicense.Length = 0 OrElse multimeterLicense.Last <> "*"c Then Return False
        Dim checkLength As String = multimeterLicense.Substring(0, multimeterLicense.Length - 1)
        If checkLength.Length > currentSerial.Length Then Return False
        If checkLength = currentSerial.Substring(0, checkLength.Length) Then Return True

        Return False

    End Function

    Public MustOverride Function CheckLicense(ByVal CurrentMultiMeterSerial As String, _
                ByVal ConnectedMultiMeterSerialHistory As List(Of String), _
                ByVal SoftwareVersionNumber As Integer, _
                ByVal FeatureTag As String) As LicenseCheckResult

    Public Overrides Function ToString() As String
        Return "Serial: " & Me.Serial & ", " & Me.Identifier
    End Function

    Public SignaturCheckMessage As String
    Friend Sub New()

    End Sub
End Class
