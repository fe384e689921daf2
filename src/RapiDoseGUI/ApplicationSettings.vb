Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' The program's keyed settings (My.Settings.ApplicationSettings). Setup adds each key with its
''' default; an unknown key throws KeyNotFoundException. Stored by XmlSerializer with the settings.
''' </summary>
<Serializable()>
Public Class ApplicationSettings
    Inherits KeyedCollection(Of String, SingleSetting)

    Protected Overrides Function GetKeyForItem(ByVal item As SingleSetting) As String
        Return item.Key
    End Function

    Public Function ContainsKey(ByVal key As String) As Boolean
        Return Contains(key)
    End Function
End Class

''' <summary>
''' One setting: its key and its value, which the Setup controls bind to.
''' </summary>
<Serializable()>
Public Class SingleSetting
    Implements INotifyPropertyChanged

    Private _value As Object

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Key As String

    Public Property Value As Object
        Get
            Return _value
        End Get
        Set(ByVal value As Object)
            _value = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal key As String, ByVal value As Object)
        Me.Key = key
        _value = value
    End Sub
End Class
