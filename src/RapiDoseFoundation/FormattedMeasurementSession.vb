''' <summary>
''' Holds an observable collection of formatted measurements and re-raises its change notifications
''' as this class's own CollectionChanged event, passing the original sender through.
''' </summary>
Public Class FormattedMeasurementSession

#Region "Events"

  Public Event CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

#End Region

#Region "Properties"

  Private WithEvents _Items As New ObjectModel.ObservableCollection(Of FormattedMeasurement)

  Public Property Items() As ObjectModel.ObservableCollection(Of FormattedMeasurement)
    Get
      Return Me._Items
    End Get
    Set(ByVal value As ObjectModel.ObservableCollection(Of FormattedMeasurement))
      ' Because the field is WithEvents, assigning a new collection moves the handler to it, and
      ' the old one stops forwarding.
      Me._Items = value
    End Set
  End Property

#End Region

#Region "Methods / Events"

  Private Sub _Items_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) _
Handles _Items.CollectionChanged
    RaiseEvent CollectionChanged(sender, e)
  End Sub

#End Region

End Class
