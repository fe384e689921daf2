Imports System.Collections.ObjectModel

''' <summary>
''' A adaptation of the ObservableCollection(of Measurement) class to be used with a Measurement session
''' </summary>
Public Class MeasurementList
	Inherits ObservableCollection(Of Measurement)
    Implements System.ICloneable

    ''' <summary>
    ''' The measurement's ParentList is set to this list, and any later MeasurementChanged on the
    ''' measurement is raised again as this list's own MeasurementChanged.
    ''' </summary>
    Public Overloads Sub Add(ByVal value As Measurement)
        value.ParentList = Me
        MyBase.Add(value)

        AddHandler value.MeasurementChanged, AddressOf OnMeasurementChanged
    End Sub

    ''' <summary>
    ''' Triggers the MeasurementChanged event of the collection
    ''' </summary>
    Friend Event MeasurementChanged As EventHandler

    Private Sub OnMeasurementChanged()
        RaiseEvent MeasurementChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone shares its measurements with this list.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone
    End Function
End Class
