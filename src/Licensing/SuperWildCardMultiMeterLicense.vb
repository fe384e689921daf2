''' <summary>
''' A meter licence for every meter: its Serial is a lone "*", which the asterisk check matches with
''' any serial.
''' </summary>
Public Class SuperWildCardMultiMeterLicense
    Inherits MultiMeterLicense

    Friend Sub New()
        Me._identifier = "Super Wildcard MultiMeter License"
        Me._isSuperWildCardMultiMeter = True
        Me.Serial = "*"
    End Sub

End Class
