''' <summary>
''' Identity of a license holder with a new GUID per instance; only this assembly can create one,
''' and ToString joins Name, Organisation and CustomerID.
''' </summary>
Public Class Licensee
    Public Property InternalID As Guid = Guid.NewGuid

    Public Property Name As String

    Public Property Organisation As String

    Public Property CustomerID As String

    Friend Sub New()

    End Sub

    Public Overrides Function ToString() As String
        Return Name & ", " & Organisation & ", ID: " & CustomerID
    End Function
End Class
