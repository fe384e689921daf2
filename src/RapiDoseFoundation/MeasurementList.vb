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
    ''' The clone is a shallow copy with its own item storage, so it shares its measurements with this list.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim c As New MeasurementList
        For Each m As Measurement In Me
            c.Items.Add(m)
        Next
        Return c
    End Function
End Class
