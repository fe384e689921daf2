#Region " Imports definitions "
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports RapiDoseFoundation
Imports RapiDoseFoundation.Measurement
Imports RapiDoseFoundation.Devices
#End Region

#Region " Namespace RapidoseGUI "
#End Region

#Region " Class WaveViewInfowWindow "
''' -----------------------------------------------------------------------------
''' <summary>The class WaveViewInfowWindow is used in the WaveView 
''' display profile.</summary>
''' <remarks></remarks>
''' -----------------------------------------------------------------------------
'''   20.10.2011	    Created
''' -----------------------------------------------------------------------------
Public Class WaveViewInfowWindow
#End Region

#Region " Member "
    ''' -----------------------------------------------------------------------------
    ''' <summary>The time format.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private _timeFormat As New MeasurementItemFormat(Nothing, ItemTypes.Time) With {.DecimalDigitCount = 1, .FixScalingFactor = MeasurementItemFormat.FixScalings.milli, .ScalingType = MeasurementItemFormat.ScalingTypes.Fix}

    ''' -----------------------------------------------------------------------------
    ''' <summary>The time.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private _time As Double


    ''' <summary>
    ''' A list of all allready created legend items, that should not be created 
    ''' twice
    ''' </summary>
    ''' <remarks></remarks>
    Private _legendItemList As New Dictionary(Of ItemTypes, FrameworkElement)
#End Region

#Region " Properties "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Gets or set the displayed time. Cause of the scaling factor of 
    ''' between 0 and 1ms, this propety assumes that the time sets is given in 
    ''' milliseconds.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Property Time() As Double
        Get
            Return _time
        End Get
        Set(ByVal value As Double)
            _time = value
            ' Formatted with _timeFormat: fixed milli scaling and one decimal digit. The CType
            ' expects the formatter to return a FormattedSimpleMeasurementItem for a time
            ' item; any other type throws InvalidCastException.
            TimeText.Text = CType(MeasurementFormatter.Format(New MeasurementItem(ItemTypes.Time, _time, MeasurementItem.BaseUnits.None, 0, False, True, True), _timeFormat, Nothing), FormattedSimpleMeasurementItem).Result
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>Sets the labels for measurement items and their format.</summary>
    ''' <remarks></remarks>
    ''' <history>
    '''   20.09.2016	    Created
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property Labels As FormattedMeasurementItemList
        Set(ByVal value As FormattedMeasurementItemList)
            ' Any failure, including a Nothing list, leaves the legend empty instead of
            ' half-built, and the exception is not passed on. Sort reorders the caller's list
            ' in place.
            Try
                'Sort the list for itemtypes, to keep a constant display during measurements  
                'and wave view
                value.Sort(AddressOf SortFormattedMeasurementItemByItemType)

                ' The cached panels in _legendItemList are reused, and a UIElement can have
                ' only one parent, so they must be removed before being added again.
                StackPanelValues.Children.Clear()


                For Each item As FormattedMeasurementItem In value
                    'Add new or adjust existing legend items
                    Dim LegendItem = AdjustLegendItem(item, CType(GetLegendItem(item), StackPanel))
                    ' Items sharing an ItemType map to the same cached panel. This check stops
                    ' it from being added twice; the later item's text wins.
                    If Not StackPanelValues.Children.Contains(LegendItem) Then
                        StackPanelValues.Children.Add(LegendItem)
                    End If
                Next
            Catch ex As Exception
                StackPanelValues.Children.Clear()
            End Try
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Relies on the layout built in CreateLegendItem: Children(1) is a Border whose Child is a
    ''' TextBlock. Only the value text is updated; the label, colour and tooltip keep the values
    ''' they had at creation.
    ''' </summary>
    Private Function AdjustLegendItem(ByVal Item As FormattedMeasurementItem, ByVal LegendItem As StackPanel) As FrameworkElement
        'Set text
        CType(CType(LegendItem.Children(1), Border).Child, TextBlock).Text = Item.Result
        Return LegendItem
    End Function

    ''' <summary>
    ''' Creates a new legend item or gets it from a list of already created legend
    ''' items
    ''' </summary>
    ''' <param name="Item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLegendItem(ByVal Item As FormattedMeasurementItem) As UIElement

        Dim LegendItem As System.Windows.UIElement

        ' One panel per ItemType is created once and kept for the life of this control;
        ' entries are never removed.
        If _legendItemList.ContainsKey(Item.ItemType) Then
            LegendItem = _legendItemList.Item(Item.ItemType)
        Else
            LegendItem = CreateLegendItem(Item)
            _legendItemList.Add(Item.ItemType, CType(LegendItem, FrameworkElement))
        End If

        Return LegendItem
    End Function

    ''' <summary>
    ''' Child order matters: index 0 is the label and index 1 is the value Border that
    ''' AdjustLegendItem updates.
    ''' </summary>
    Private Function CreateLegendItem(ByVal Item As FormattedMeasurementItem) As UIElement
        'Nerw legend item
        Dim legendPanel As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Tag = Item.ItemType}
        With legendPanel.Children
            .Add(New TextBlock With {.MinWidth = 5, .FontSize = 12, .VerticalAlignment = VerticalAlignment.Center, .Text = MeasurementFormatter.LabelVeryShort(Item.ItemType) + ": "})
            ' The background comes from GraphRenderer.GetStrokeColor for the item's type and
            ' base unit, and is fixed when the panel is created.
            Dim valueBorder As New Border With {.CornerRadius = New CornerRadius(5), .MinWidth = 85, .Margin = New Thickness(5, 0, 0, 5), .VerticalAlignment = VerticalAlignment.Stretch, .ToolTip = Item.LabelLong, .Background = New SolidColorBrush(GraphRenderer.GetStrokeColor(Item.ItemType, Item.BaseUnitEnum)), .Tag = Item.ItemType}
            valueBorder.Child = New TextBlock With {.Foreground = New SolidColorBrush(Color.FromRgb(255, 255, 255)), .FontWeight = FontWeights.Normal, .HorizontalAlignment = HorizontalAlignment.Center, .Margin = New Thickness(3, 0, 3, 0), .Text = Item.Result, .VerticalAlignment = VerticalAlignment.Stretch}
            legendPanel.Children.Add(valueBorder)
        End With
        Return legendPanel
    End Function
#End Region

#Region " Sort procedure "
    ''' <summary>Sorts the MeasurementItem </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <returns></returns>
    ''' <remarks>This method sorts the MeasuremtItems by their ItemType. Items 
    ''' that are Nothing are placed first.</remarks>
    Private Shared Function SortFormattedMeasurementItemByItemType(ByVal x As FormattedMeasurementItem, ByVal y As FormattedMeasurementItem) As Integer
        ' Nothing sorts before any item. List.Sort is not stable, so items with equal ItemType
        ' may change their relative order.
        If x Is Nothing Then
            If y Is Nothing Then
                ' If x is null and y is null, they're
                ' equal.
                Return 0
            Else
                ' If x is null and y is not null, y
                ' is greater.
                Return -1
            End If
        Else
            ' If x is not null...
            '
            If y Is Nothing Then
                ' ...and y is null, x is greater.
                Return 1
            Else
                ' ...and y is not null, compare the 
                ' item types of the two items.
                '
                Return x.ItemType.CompareTo(y.ItemType)
            End If
        End If
    End Function
End Class
#End Region
