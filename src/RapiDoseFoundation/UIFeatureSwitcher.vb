' Switches named UI features on and off by writing preset values into dependency properties of
' registered WPF elements. Each registration wraps an element, a property and its on and off
' values in a FeatureProperty, grouped under a feature tag. Setting the default Feature property
' records the tag's state and pushes it to every FeatureProperty in that tag's list. A state can
' be set before any element is registered. The switchToCurrentState overload then applies the
' stored state to the newly added element.
Imports System.Windows
Public Class FeatureProperty
    Private _dependencyObject As DependencyObject
    Private _property As DependencyProperty
    Private _onValue, _offValue As Object
    ''' <summary>
    ''' Starts as Undefined, so the first TurnOn or TurnOff always writes its value, whichever is
    ''' called.
    ''' </summary>
    Private _isOn As OnState
    Private Enum OnState
        Undefined
        [On]
        Off
    End Enum

    Public Property DependencyObject As DependencyObject
        Get
            Return _dependencyObject
        End Get
        Set(ByVal value As DependencyObject)
            _dependencyObject = value
        End Set
    End Property

    Public Property [Property] As DependencyProperty
        Get
            Return _property
        End Get
        Set(ByVal value As DependencyProperty)
            _property = value
        End Set
    End Property

    Public Property OnValue As Object
        Get
            Return _onValue
        End Get
        Set(ByVal value As Object)
            _onValue = value
        End Set
    End Property

    Public Property OffValue As Object
        Get
            Return _offValue
        End Get
        Set(ByVal value As Object)
            _offValue = value
        End Set
    End Property

    Public Property IsTurnedOn As Boolean
        Get
            ' Undefined reads as False, the same as Off.
            If _isOn = OnState.On Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                TurnOn()
            Else
                TurnOff()
            End If
        End Set
    End Property

    Public Sub TurnOn()
        ' Repeating the current state writes nothing, so a value changed on the property elsewhere
        ' is not overwritten by a repeated call.
        If _isOn = OnState.On Then Return
        _isOn = OnState.On
        ' DependencyObject and Property must be set before switching, or SetValue is called on
        ' Nothing.
        _dependencyObject.SetValue(_property, _onValue)
    End Sub

    Public Sub TurnOff()
        If _isOn = OnState.Off Then Return
        _isOn = OnState.Off
        _dependencyObject.SetValue(_property, _offValue)
    End Sub

End Class

''' <summary>
''' UIFeatureSwitcher helps with UI features.Additional UI parts which can be shown or not. 
''' It can dynamically register UIElements and the properties which correlate with the frature. 
''' Setting a featrure state it automatically changes it in all registered UIElements. 
''' </summary>
Public Class UIFeatureSwitcher
    ''' <summary>
    ''' Maps each tag to all its element and property pairs; the same element may be registered more
    ''' than once under one tag.
    ''' </summary>
    Private _features As New Dictionary(Of String, List(Of FeatureProperty))
    ''' <summary>
    ''' Holds the last state per tag, separate from the registrations, so a state can exist for a
    ''' tag with no elements yet.
    ''' </summary>
    Private _featureState As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Only records the entry; the element keeps its current value until the tag's state is next
    ''' set.
    ''' </summary>
    Public Sub RegisterUIFeatureSwitch(ByVal featureTag As String, ByVal uiElement As UIElement, ByVal [property] As DependencyProperty, ByVal onValue As Object, ByVal offValue As Object)
        If Not _features.ContainsKey(featureTag) Then
            _features.Add(featureTag, New List(Of FeatureProperty))
        End If
        With _features(featureTag)
            Dim prop As New FeatureProperty
            prop.DependencyObject = uiElement
            prop.Property = [property]
            prop.OffValue = offValue
            prop.OnValue = onValue
            .Add(prop)
        End With
    End Sub

    Public Sub RegisterUIFeatureSwitch(ByVal featureTag As String, ByVal uiElement As UIElement, ByVal [property] As DependencyProperty, ByVal onValue As Object, ByVal offValue As Object, ByVal switchToCurrentState As Boolean)
        RegisterUIFeatureSwitch(featureTag, uiElement, [property], onValue, offValue)

        If switchToCurrentState Then
            ' Assigning the stored state to itself runs the setter, which switches every entry of
            ' the tag. Entries already in that state skip the write. For a tag never set, the
            ' getter gives False, so the new entry gets its off value.
            Feature(featureTag) = Feature(featureTag)
        End If
    End Sub


    Public Function GetRegisteredFeatureTags() As List(Of String)
        Return _features.Keys.ToList
    End Function

    ''' <summary>
    ''' An unknown tag reads as False.
    ''' </summary>
    Default Public Property Feature(ByVal featureTag As String) As Boolean
        Get
            If Not _featureState.ContainsKey(featureTag) Then
                Return False
            End If
            Return _featureState(featureTag)
        End Get
        Set(ByVal value As Boolean)
            If Not _featureState.ContainsKey(featureTag) Then
                _featureState.Add(featureTag, value)
            Else
                _featureState(featureTag) = value
            End If
            ' With no registrations the state is still stored, for later registrations that ask
            ' for the current state.
            If Not _features.ContainsKey(featureTag) Then Exit Property
            For Each featureProp As FeatureProperty In _features(featureTag)
                If value = True Then
                    featureProp.TurnOn()
                Else
                    featureProp.TurnOff()
                End If
            Next
        End Set
    End Property
End Class
