''' <summary>
''' Event arguments that hand a MeasurementSession to handlers through a public field.
''' </summary>
Public Class SessionOpenedEventArgs
	Inherits EventArgs
	Public Session As MeasurementSession
End Class
