Imports RapiDoseFoundation

''' <summary>
''' A card of the list view for one measurement. Clicking it makes its measurement the current
''' one; the list marks the current card through IsSelected.
''' </summary>
Public MustInherit Class ListViewDetailAbstract
    Inherits Border

    ''' <summary>
    ''' Passed in through the constructor and exposed as Type. The code here does not act on it.
    ''' </summary>
    Public Enum Types
        Header
        Data
    End Enum

    Private _isSelected As Boolean
    ''' <summary>
    ''' When the connector is Nothing, a click on the card does nothing.
    ''' </summary>
    Protected ReadOnly _connector As EngineConnector

    Public ReadOnly Property BaseMeasurement As RapiDoseFoundation.Measurement
    Public ReadOnly Property Type As Types

    Protected Sub New(ByVal baseMeasurement As RapiDoseFoundation.Measurement, ByVal connector As EngineConnector, ByVal type As Types)
        Me.BaseMeasurement = baseMeasurement
        Me.Type = type
        _connector = connector
        BorderThickness = New Thickness(2)
        CornerRadius = New CornerRadius(5)
        Margin = New Thickness(5)
        Padding = New Thickness(5)
        ' Setting this through the property, not the field, is what gives the card its gray border
        ' at creation. Without it the border would have no brush until the first selection.
        IsSelected = False
    End Sub

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            _isSelected = value
            ' The border is 2 wide, so the Orange and Gray brushes are what mark the current card.
            BorderBrush = If(value, Brushes.Orange, Brushes.Gray)
        End Set
    End Property

    Protected Overrides Sub OnMouseLeftButtonUp(ByVal e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        ' The base handler runs first. Setting CurrentMeasurement is the only selection effect
        ' here; IsSelected is left for the list to set.
        If BaseMeasurement IsNot Nothing AndAlso _connector IsNot Nothing Then _connector.CurrentMeasurement = BaseMeasurement
    End Sub
End Class

''' <summary>
''' The card: the fields of the chosen display profile, label, value and unit, in rows.
''' </summary>
Public Class ListViewDetail1
    Inherits ListViewDetailAbstract

    Public Sub New(ByVal baseMeasurement As RapiDoseFoundation.Measurement, ByVal format As MeasurementFormat, ByVal profile As DisplayProfile, ByVal connector As EngineConnector, ByVal type As Types)
        MyBase.New(baseMeasurement, connector, type)
        ' A vertical WrapPanel fills one column until 220 high, then starts a new column to the
        ' right. Each row is at least 260 wide, with a 10-wide gap on its right.
        Dim panel As New WrapPanel() With {.Orientation = Orientation.Vertical, .MaxHeight = 220}
        ' Adds one row per formatted item, in the order the formatter returns them. The label is
        ' at least 150 wide, so the values line up.
        For Each item As FormattedSimpleMeasurementItem In MeasurementFormatter.Format(baseMeasurement, format, profile)
            Dim row As New StackPanel() With {.Orientation = Orientation.Horizontal, .MinWidth = 260, .Margin = New Thickness(0, 0, 10, 0)}
            row.Children.Add(New TextBlock() With {.Text = item.LabelLong, .MinWidth = 150})
            row.Children.Add(New TextBlock() With {.Text = item.ValidResult, .FontWeight = FontWeights.Bold})
            panel.Children.Add(row)
        Next
        Child = panel
    End Sub
End Class
