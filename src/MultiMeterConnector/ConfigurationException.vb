''' <summary>
''' Thrown when the meter's configuration lacks what a connection or a measurement needs.
''' </summary>
Public Class ConfigurationException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
