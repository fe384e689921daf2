''' <summary>
''' Raised when a licence file's XML signature does not verify against the public key.
''' </summary>
Public Class XmlSignatureIsNotValidException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
