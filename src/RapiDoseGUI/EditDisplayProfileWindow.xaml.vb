' Provides a dialog for editing a copy of a display profile laid out as a grid of rows by columns,
' each cell choosing a measurement item type and a background colour. The constructor fills the
' choice lists, clones the given profile and starts a timer whose first tick builds the grid
' through ComboBoxRowsColumns_SelectionChanged, which also runs again whenever the row or column
' count changes. Clicking a cell stores its Border in _choosenGridCellChild, and clicking a colour
' rectangle then paints that cell and writes the colour into the matching profile field. Each
' cell's Tag holds its index into DisplayProfile.Fields, which ties the controls back to the
' profile.
Imports RapiDoseFoundation
Imports RapiDoseFoundation.DisplayProfile
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class EditDisplayProfileWindow

    ''' <summary>
    ''' The working copy all edits go to; the caller reads it back through DisplayProfile once the
    ''' dialog closes with a true result.
    ''' </summary>
    Private _displayProfile As RapiDoseFoundation.DisplayProfile
    Private _comboboxItemsList As New ComboBoxItemsList
    ''' <summary>
    ''' Shared, so a custom colour chosen in one window is still the custom colour in the next
    ''' window opened.
    ''' </summary>
    Private Shared _customColor As Color = Colors.Tan

    ''' <summary>
    ''' The Border of the currently highlighted cell, or Nothing when no cell is selected, in which
    ''' case colour clicks change nothing.
    ''' </summary>
    Private _choosenGridCellChild As UIElement
    ''' <summary>
    ''' A Windows Forms timer used once to defer the first grid build until after the constructor
    ''' has returned.
    ''' </summary>
    Private WithEvents _timer As New System.Windows.Forms.Timer()

    Public ReadOnly Property DisplayProfile As RapiDoseFoundation.DisplayProfile
        Get
            Return _displayProfile
        End Get
    End Property

    ''' <summary>
    ''' ProfileName, RowCount and ColumnCount forward straight to the working copy, so bindings set
    ''' up through LayoutRoot.DataContext edit the copy directly.
    ''' </summary>
    Public Property ProfileName As String
        Get
            Return _displayProfile.Name
        End Get
        Set(value As String)
            _displayProfile.Name = value
        End Set
    End Property

    Public Property RowCount As Integer
        Get
            Return _displayProfile.RowCount
        End Get
        Set(value As Integer)
            _displayProfile.RowCount = value
        End Set
    End Property

    Public Property ColumnCount As Integer
        Get
            Return _displayProfile.ColumnCount
        End Get
        Set(value As Integer)
            _displayProfile.ColumnCount = value
        End Set
    End Property

    Public Shared ReadOnly Property Fill1 As Brush
        Get
            Return Brushes.White
        End Get
    End Property

    Public Shared ReadOnly Property Fill2 As Brush
        Get
            ' Each get parses the hex string again and returns a new brush instance.
            Return GetBrushFromHex("#FFFFCC")
        End Get
    End Property

    Public Shared ReadOnly Property Fill3 As Brush
        Get
            Return GetBrushFromHex("#66FFCC")
        End Get
    End Property

    Public Shared ReadOnly Property Fill4 As Brush
        Get
            Return GetBrushFromHex("#95FFFF")
        End Get
    End Property

    Public Shared ReadOnly Property Fill5 As Brush
        Get
            Return GetBrushFromHex("#FFD9D9")
        End Get
    End Property

    ''' <summary>
    ''' The getter returns a new brush built from the shared colour on every call, so callers never
    ''' share an instance.
    ''' </summary>
    Public Shared Property FillCustom As Brush
        Get
            Return New SolidColorBrush(_customColor)
        End Get
        Set(value As Brush)
            ' The setter demands exactly SolidColorBrush and keeps only its Color, since other
            ' brush kinds have no single colour to store.
            If value.GetType IsNot GetType(SolidColorBrush) Then Throw New ArgumentException("Value has to be of type SolidColorBrush")
            _customColor = CType(value, SolidColorBrush).Color
        End Set
    End Property

    ''' <summary>
    ''' Accepts "#AARRGGBB" or "#RRGGBB"; the leading character is skipped without being checked,
    ''' and each pair is read as base-16.
    ''' </summary>
    Private Shared Function GetBrushFromHex(hexString As String) As SolidColorBrush
        If hexString.Length <> 9 And hexString.Length <> 7 Then Throw New ArgumentException("Wrong format of hex string.")

        Dim a, r, g, b As Byte
        If hexString.Length = 9 Then
            a = Convert.ToByte(hexString.Substring(1, 2), 16)
            r = Convert.ToByte(hexString.Substring(3, 2), 16)
            g = Convert.ToByte(hexString.Substring(5, 2), 16)
            b = Convert.ToByte(hexString.Substring(7, 2), 16)
        Else
            ' A seven-character string has no alpha pair, so the colour is fully opaque; for
            ' example "#FFFFCC" gives a=255, r=255, g=255, b=204.
            a = Byte.MaxValue
            r = Convert.ToByte(hexString.Substring(1, 2), 16)
            g = Convert.ToByte(hexString.Substring(3, 2), 16)
            b = Convert.ToByte(hexString.Substring(5, 2), 16)
        End If

        Return New SolidColorBrush(Color.FromArgb(a, r, g, b))
    End Function

    ''' <summary>
    ''' The counts used for the last grid build, so an unchanged selection does not rebuild the
    ''' grid.
    ''' </summary>
    Dim _oldRowCount, _oldColumnCount As Integer
    Private Sub ComboBoxRowsColumns_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        ' A Nothing sender, as from the timer tick, always forces a rebuild even if the counts
        ' match the previous ones.
        If RowCount = _oldRowCount And ColumnCount = _oldColumnCount And sender IsNot Nothing Then Exit Sub
        _oldColumnCount = ColumnCount
        _oldRowCount = RowCount

        GridProfileItems.Children.Clear()

        Dim MyBorder As Border
        Dim MyComboBox As ComboBox
        Dim col, row, i As Integer

        '*********************************************************
        'We adjust the eventually too less/ too many DisplayProfileItems
        ' (rowcount X columncount items are needed) 
        If _displayProfile.Fields.Count > RowCount * ColumnCount Then
            ' Fields must hold exactly RowCount*ColumnCount entries; for 2 rows by 3 columns with
            ' 8 fields, the 2 entries from index 6 onward are dropped and their settings are lost.
            _displayProfile.Fields.RemoveRange(RowCount * ColumnCount, _displayProfile.Fields.Count - (RowCount * ColumnCount))
        Else
            ' With 6 cells needed and 4 fields present, the loop runs from 0 to 1 and appends 2
            ' default items; with exactly 6 it runs zero times.
            For i = 0 To (RowCount * ColumnCount) - 1 - _displayProfile.Fields.Count
                _displayProfile.Fields.Add(New RapiDoseFoundation.DisplayProfileItem)
            Next
        End If

        GridProfileItems.RowDefinitions.Clear()
        For row = 1 To RowCount
            ' Every row gets the same star weight, so rows share the height equally.
            GridProfileItems.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New GridLength(100, GridUnitType.Star)})
        Next

        GridProfileItems.ColumnDefinitions.Clear()
        For col = 1 To ColumnCount
            ' Every column gets the same star weight, so the columns split the width equally
            ' whatever ActualWidth is.
            GridProfileItems.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New GridLength(BorderProfileItems.ActualWidth / ColumnCount, GridUnitType.Star)})
        Next

        ' Starts at -1 so the first cell, where i Mod ColumnCount is 0, moves it to row 0.
        row = -1
        For i = 0 To RowCount * ColumnCount - 1
            MyComboBox = New ComboBox With {.Height = Double.NaN, .MinHeight = 10, .Background = New SolidColorBrush(Color.FromArgb(125, 255, 255, 255))}
            MyBorder = New Border With {.Child = MyComboBox, .Padding = New Thickness(10)}
            GridProfileItems.Children.Add(MyBorder)

            ' Cells fill row by row: with 3 columns, i=4 lands in row 1, column 1.
            If (i) Mod ColumnCount = 0 Then
                row += 1
            End If
            Grid.SetColumn(MyBorder, (i) Mod ColumnCount)
            Grid.SetRow(MyBorder, row)

            MyComboBox.ItemsSource = _comboboxItemsList
            ' Both controls carry the field index so the selection and colour handlers can find
            ' the field to update.
            MyComboBox.Tag = i
            MyBorder.Tag = i

            If _displayProfile.Fields.Count - 1 >= i Then
                ' If the stored item type is one of those left out of the list, the lookup yields
                ' Nothing and the cell shows no selection.
                MyComboBox.SelectedValue = _comboboxItemsList.GetItemByItemType(_displayProfile.Fields(i).ItemType)
                MyComboBox.ToolTip = RapiDoseFoundation.MeasurementFormatter.LabelLong(_displayProfile.Fields(i).ItemType)
                MyBorder.Background = New SolidColorBrush(_displayProfile.Fields(i).BackColor)
                MyComboBox.Foreground = New SolidColorBrush(_displayProfile.Fields(i).ForeColor)
            Else
                MyComboBox.SelectedItem = _comboboxItemsList.GetItemByItemType(RapiDoseFoundation.Measurement.ItemTypes.None)
            End If


            ' Handlers are attached to new controls on each rebuild; the old cells were removed by
            ' the Children.Clear above.
            AddHandler MyComboBox.SelectionChanged, AddressOf ComboboxItem_SelectionChanged
            AddHandler MyComboBox.PreviewMouseLeftButtonUp, AddressOf ComboboxItem_Clicked
        Next

    End Sub

    Private Sub ButtonOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonOk.Click

        ' The edited profile receives a fresh identity on confirmation, while the profile passed
        ' to the constructor is left untouched.
        DisplayProfile.Guid = Guid.NewGuid            'Creates a new Guid

        Me.DialogResult = True
        Me.Close()
    End Sub

    Public Sub New(DisplayProfile As RapiDoseFoundation.DisplayProfile)

        ' This call is required by the designer.
        InitializeComponent()

        ComboBoxColumns.Items.Clear()
        ComboBoxRows.Items.Clear()
        ' Both dimensions are limited to 1 through 5, which keeps the grid at most 25 cells.
        For i As Integer = 1 To 5
            ComboBoxColumns.Items.Add(i)
            ComboBoxRows.Items.Add(i)
        Next

        Dim item As Object
        For Each item In [Enum].GetValues(GetType(RapiDoseFoundation.Measurement.ItemTypes))
            ' The item types listed here are excluded from the cell choices; every other enum
            ' value becomes one entry, in enum order.
            If Not (
            item = RapiDoseFoundation.Measurement.ItemTypes.Comment OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.S_ESD OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.C2 OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.BatteryControl OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.LAST_Custom OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.AvgCountRate OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.StartTime OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.AudioThreshold OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.AudioChoice OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.AudioRange OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.AlarmThreshold OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.AudioValue OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.Elements OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.HV OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.ProbeDetector OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.SPECTRW_AMBIENT_REP_RATE OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.LastAmbientReportRateLength OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.ProbeDetector OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.SPECTRW_ACQ_TIME OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.Range OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.LastSpectrometerWriteMode OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.LastSpectrometerWriteAcquisitionTime OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.ChargeTime OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.Averaging OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.DedicatedNeutronChannelSpectrum_CPS OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.BackgroundCorrectionRate OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.NeutronChannelBackgroundCPS OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.NetNeutronChRate OrElse
            item = RapiDoseFoundation.Measurement.ItemTypes.ParameterReport) Then
                _comboboxItemsList.Add(New ItemTypeObject(CType(item, RapiDoseFoundation.Measurement.ItemTypes)))
            End If
        Next

        _displayProfile = DisplayProfile.Clone        'Creates a deep copy for editing
        LayoutRoot.DataContext = Me
        _timer.Interval = 1
        ' On its first tick the timer stops itself and builds the grid, so the build happens only
        ' once from this path.
        _timer.Start()

    End Sub


    Private Sub ComboboxItem_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim cb As ComboBox = CType(sender, ComboBox)
        Dim i As Integer
        Dim success As Boolean = Integer.TryParse(cb.Tag, i)
        If Not success Then Exit Sub          'Maybe there is no valid tag, because of a Itemlist selectionchange.

        ' The chosen entry's item type is written into the field whose index is held in the
        ' combobox Tag, and the tooltip is refreshed to its long label.
        _displayProfile.Fields(i).ItemType = CType(cb.SelectedItem, ItemTypeObject)._itemType
        sender.Tooltip = RapiDoseFoundation.MeasurementFormatter.LabelLong(_displayProfile.Fields(i).ItemType)
    End Sub

    Private Sub ColorRectangle_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' The clicked rectangle's own fill is the colour applied, so each swatch supplies its
        ' brush directly.
        SetBackground(CType(CType(sender, Rectangle).Fill, SolidColorBrush), _choosenGridCellChild)
    End Sub
    Private Sub RectangleCustomColor_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' The custom colour swatch is handled like any other swatch, using whatever fill it
        ' currently has.
        ColorRectangle_MouseUp(sender, e)
    End Sub

    Private Sub SetBackground(brush As SolidColorBrush, border As Border)
        If border IsNot Nothing Then
            border.Background = brush
            Dim itemFieldIndex As Integer
            ' The Border's Tag gives the field index, so the visible background and the stored
            ' BackColor stay in step.
            If Integer.TryParse(border.Tag, itemFieldIndex) Then _displayProfile.Fields(itemFieldIndex).BackColor = brush.Color
        End If
    End Sub

    Private Sub GridProfileItems_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GridProfileItems.MouseUp
        ' Only clicks landing on a cell Border itself, such as its padding, select here; clicks on
        ' the inner combobox go through ComboboxItem_Clicked.
        If e.OriginalSource.GetType IsNot GetType(Border) Then Exit Sub

        _choosenGridCellChild = Nothing
        ' All highlights are cleared first so at most one cell shows the orange shadow.
        For Each child In GridProfileItems.Children
            CType(child, Border).Child.Effect = Nothing
        Next
        CType(e.OriginalSource, Border).Child.Effect = New System.Windows.Media.Effects.DropShadowEffect With {.Color = System.Windows.Media.Colors.Orange}
        _choosenGridCellChild = e.OriginalSource
    End Sub

    Private Sub ComboboxItem_Clicked(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Exits only when the sender is a combobox not hosted in a cell Border; otherwise it
        ' selects the hosting cell the same way as a click on the Border does.
        If sender.GetType Is GetType(ComboBox) AndAlso CType(sender, ComboBox).Parent.GetType IsNot GetType(Border) Then Exit Sub
        _choosenGridCellChild = Nothing
        For Each child In GridProfileItems.Children
            CType(child, Border).Child.Effect = Nothing
        Next
        CType(CType(sender, ComboBox).Parent, Border).Child.Effect = New System.Windows.Media.Effects.DropShadowEffect With {.Color = System.Windows.Media.Colors.Orange}
        _choosenGridCellChild = CType(sender, ComboBox).Parent
    End Sub

    Private Sub _timer_Tick(sender As System.Object, e As System.EventArgs) Handles _timer.Tick
        _timer.Stop()
        ComboBoxRowsColumns_SelectionChanged(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Shared as the ItemsSource of every cell combobox, so each cell offers the same entry
    ''' objects.
    ''' </summary>
    Private Class ComboBoxItemsList
        Inherits List(Of ItemTypeObject)
        ''' <summary>
        ''' Linear search returning the first entry with the given type, or Nothing when the type
        ''' was excluded from the list.
        ''' </summary>
        Public Function GetItemByItemType(itemType As RapiDoseFoundation.Measurement.ItemTypes) As ItemTypeObject
            For Each item As ItemTypeObject In Me
                If item._itemType = itemType Then
                    Return item
                End If
            Next
            Return Nothing
        End Function
    End Class

    Class ItemTypeObject
        Public _itemType As RapiDoseFoundation.Measurement.ItemTypes
        Public Overrides Function ToString() As String
            ' Supplies the long label that the combobox displays for this entry.
            Return MeasurementFormatter.LabelLong(_itemType)
        End Function
        Public Sub New(itemType As RapiDoseFoundation.Measurement.ItemTypes)
            _itemType = itemType
        End Sub
    End Class

End Class
