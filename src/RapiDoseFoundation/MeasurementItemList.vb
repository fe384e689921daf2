Imports System.Collections.ObjectModel

''' <summary>
''' A list of measurement items.
''' </summary>
Public Class MeasurementItemList
	Inherits Collection(Of MeasurementItem)

End Class
