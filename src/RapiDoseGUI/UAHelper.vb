''' <summary>
''' Marks the program's assembly: Setup finds the exe to register for autostart through this type.
''' </summary>
Public Class UAHelper
End Class
