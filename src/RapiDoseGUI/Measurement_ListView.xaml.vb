' Shows the measurements of the connector's session in one of two layouts, chosen by the current
' display profile. Profile index 0 is a DataGrid table whose rows are MeasurementenListItem
' objects; any other index builds one ListViewDetail1 card per measurement and stacks them in
' MainStack. Most callers run the same three steps in turn: BuildNewListView rebuilds the rows or
' cards, UpdateIsSelected marks the connector's current measurement, and UpdateUi shows the
' matching control. Connector events rebuild at once while the view is visible; while it is hidden
' they only set the two dirty flags, which the IsVisibleChanged handler then works off.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Windows.Controls
Imports RapiDoseFoundation

Public Class Measurement_ListView
    Inherits Measurement_AbstractView

#Region "public Properties"

    ''' <summary>
    ''' Setting this always rebuilds the view through ListProfilChanged, even when the value is
    ''' unchanged. The value must be a valid index into AvailableDisplayProfiles, because
    ''' BuildNewListView, CrateTableHeader and MenuButtonExport index that list with it directly.
    ''' </summary>
    Public Property CurrentDisplayProfileIndex As Integer
        Get
            Return _currentDisplayProfileIndex
        End Get
        Set(ByVal value As Integer)
            ' The backing field is written first so that the rebuild started on the next line
            ' already reads the new profile.
            _currentDisplayProfileIndex = value
            Me.ListProfilChanged()
        End Set
    End Property

    ''' <summary>
    ''' 0 selects the "Table" profile, which CreateDisplayProfiles adds first; BuildNewListView and
    ''' UpdateUi treat index 0 as the grid layout.
    ''' </summary>
    Private _currentDisplayProfileIndex As Integer = 0

    ''' <summary>
    ''' Replacing the list neither rebuilds the view nor adjusts _currentDisplayProfileIndex, so the
    ''' current index must still be in range for the new list.
    ''' </summary>
    Public Property AvailableDisplayProfiles As List(Of DisplayProfile)
        Get
            Return _availableDisplayProfiles
        End Get
        Set(ByVal value As List(Of DisplayProfile))
            _availableDisplayProfiles = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor fills this with the two predefined profiles: "Table" at index 0 and "Card
    ''' View" at index 1.
    ''' </summary>
    Private _availableDisplayProfiles As List(Of DisplayProfile) = New List(Of DisplayProfile)

#End Region


#Region "Constructors and Variables"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal parent As Measurement)
        ' ParentMeasurement is read later in this constructor to reach the connector and its
        ' events.
        MyBase.New(parent)

        InitializeComponent()

        Dim myGradientStop As GradientStop

        ' Vertical brush in relative coordinates, from the top edge (0,0) to the bottom edge
        ' (0,1); the collection is created with room for the two stops added below.
        _backgroundGradient = New LinearGradientBrush() With {
            .StartPoint = New Point(0, 0),
            .EndPoint = New Point(0, 1),
            .GradientStops = New GradientStopCollection(2)
        }
        ' The cast is needed because the field is declared as a plain Brush, which has no
        ' GradientStops.
        With CType(_backgroundGradient, LinearGradientBrush)
            myGradientStop = New GradientStop() With {
                .Offset = 0,
                .Color = Color.FromRgb(223, 223, 223)
            }
            .GradientStops.Add(myGradientStop)
            ' No stop follows offset 0.5, so the lower half of the area keeps this second colour.
            myGradientStop = New GradientStop() With {
                .Offset = 0.5,
                .Color = Color.FromRgb(230, 228, 189)
            }
            .GradientStops.Add(myGradientStop)
        End With

        ' The background set in XAML is kept here so that BuildNewListView can put it back on
        ' MainStack each time it builds the card layout.
        _backgroundNormal = MainStack.Background

        MyView = Measurement.ViewsEnum.ListView
        MenuItemsRightTop.Add(SubMenuButtonMeasurementSwitcher)

        ' The profiles have to exist before BuildNewListView runs below, because it indexes
        ' _availableDisplayProfiles with the current profile index.
        CreateDisplayProfiles()
        DetailSwitcher.SetParent(Me)

        Dim myButton As SubMenuButton
        ' The alpha byte &H64 (100 of 255) makes the red background partly transparent.
        myButton = New SubMenuButton() With { _
                    .Name = "ButtonDelete", _
                    .Label = "Delete", _
                    .Icon = New Uri("pack://application:,,/Images/ActionIconDelete.png"), _
                    .IsEnabled = True, _
                    .Background = New SolidColorBrush(Color.FromArgb(&H64, &HFF, &H0, &H0)), _
                    .ToolTip = "Delete current measurement"}
        MenuItemsLeftTop.Add(myButton)
        ' The handler deletes the rows selected in the table, not only the current measurement;
        ' see MenuButtonDelete.
        AddHandler myButton.Click, AddressOf Me.MenuButtonDelete
        ' Same transparency as the Delete button, here with green and blue at full strength.
        myButton = New SubMenuButton() With { _
                    .Name = "ButtonExport", _
                    .Label = "Export", _
                    .Icon = New Uri("pack://application:,,/Images/ActionIconExport.png"), _
                    .IsEnabled = True, _
                    .Background = New SolidColorBrush(Color.FromArgb(&H64, &H0, &HFF, &HFF)), _
                    .ToolTip = "Export current or all measurements to clipboard or file"}
        MenuItemsRightBottom.Add(myButton)
        AddHandler myButton.Click, AddressOf Me.MenuButtonExport

        ' The first build runs in the usual order. UpdateIsSelected sets IsSelected on the new
        ' cards before UpdateUi adds them to MainStack, so UpdateUi can bring the selected card
        ' into view.
        Me.BuildNewListView()
        Me.UpdateIsSelected()
        Me.UpdateUi()

        ' A finished measurement changes the values shown in its row or card, so it takes the same
        ' full-rebuild path as a change to the collection.
        AddHandler ParentMeasurement.MeasurementConnector.MeasurementFinished, AddressOf Me.ItemsOfCurrentMeasurementChanged
        AddHandler ParentMeasurement.MeasurementConnector.CurrentMeasurementChanged, AddressOf Me.CurrentMeasurementChanged
        AddHandler ParentMeasurement.MeasurementConnector.MeasurementCollectionChanged, AddressOf Me.MeasurementCollectionChanged
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds the two predefined profiles. The order of each Fields list sets the column order in
    ''' the table, or the field order handed to each card.
    ''' </summary>
    Private Sub CreateDisplayProfiles()
        Dim myProfil As DisplayProfile
        Dim myProfilItem As DisplayProfileItem

        ' The eleven Table fields match, one for one, the eleven properties of
        ' MeasurementenListItem. CreateDataGridColumn binds each column to a property path built
        ' from ItemType.ToString, so a field added here also needs a matching property and a
        ' SetItem case.
        myProfil = New DisplayProfile() With { _
                .ColumnCount = 0, _
                .RowCount = 0, _
                .Name = "Table", _
                .Predefined = True _
        }
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.Index} '0
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.kVp}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.Duration}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.Filtration}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MammoFilterMaterial}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MammoAnodeFilterCombination}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.TubeType}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MeasurementFailure}
        myProfil.Fields.Add(myProfilItem)
        ' Added first, so this profile sits at index 0, which the rest of the class treats as the
        ' grid layout.
        _availableDisplayProfiles.Add(myProfil)

        ' This profile is only passed to the ListViewDetail1 cards built in BuildNewListView. Its
        ' LineBreak entries stand between groups of fields in the list.
        myProfil = New DisplayProfile() With { _
                .ColumnCount = 0, _
                .RowCount = 0, _
                .Name = "Card View", _
                .Predefined = True _
        }
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.Index} '0
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MammoAnodeFilterCombination}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.TubeType}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_Technique}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_DAP_Calc_Rate}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_DAP_Calc}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_Field}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.LineBreak}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_ElectronMode}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_CT_Length_Calc}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_BeamFilter_Calc}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_DistancePri}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_DistanceSec}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_MeasuredDoseRate}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.LineBreak}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MC_kVSet}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.Duration}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.HVL}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.Filtration}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MammoFilterMaterial}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MC_IntegrationTime}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.StartTime}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.LineBreak}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_GridCombination}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_Gridcode}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_GridFrom}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_Grid_Calc_Factor}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.LineBreak}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_DoseArea}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_DoseLengthProduct}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.kVp}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MC_kV_Min}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.AvekV}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MC_kV_Ripple}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.LineBreak}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MC_Dur_Effective}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.MC_TotalDose}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_RS2}
        myProfil.Fields.Add(myProfilItem)
        myProfilItem = New DisplayProfileItem() With { _
                    .ItemType = RapiDoseFoundation.Measurement.ItemTypes.ME_EXT_RawData}
        myProfil.Fields.Add(myProfilItem)
        ' Added second, at index 1. Any index other than 0 selects the card layout.
        _availableDisplayProfiles.Add(myProfil)


    End Sub


    ''' <summary>
    ''' Steps the profile index one place up or down and wraps at both ends. Count is added before
    ''' Mod because VB's Mod keeps the sign of the dividend. With Count = 2: from 0 going down, (0 +
    ''' 2 - 1) Mod 2 = 1; from 1 going up, (1 + 2 + 1) Mod 2 = 0. An empty profile list makes the
    ''' Mod a division by zero.
    ''' </summary>
    Private Sub MenuButtonDetails(ByVal sender As Object, ByVal e As SubMenuSwitcherButton.SwitcherButtonRoutedEventArgs)
        Dim increment As Integer
        If (e.Action = SubMenuSwitcherButton.SwitcherButtonRoutedEventArgs.ActionEnum.down) Then
            increment = -1
        Else
            increment = 1
        End If
        ' The field is written directly rather than through CurrentDisplayProfileIndex, so the
        ' rebuild sequence below runs once and not twice.
        _currentDisplayProfileIndex = (_currentDisplayProfileIndex + _availableDisplayProfiles.Count + increment) Mod _availableDisplayProfiles.Count
        Me.BuildNewListView()
        Me.UpdateIsSelected()
        Me.UpdateUi()
    End Sub

    ''' <summary>
    ''' Called from the CurrentDisplayProfileIndex setter; it runs the usual build, mark and show
    ''' sequence for the new profile.
    ''' </summary>
    Friend Sub ListProfilChanged()
        Me.BuildNewListView()
        Me.UpdateIsSelected()
        Me.UpdateUi()
    End Sub

    ''' <summary>
    ''' The dialog receives the connector and the profile currently shown. ShowDialog is modal and
    ''' blocks until the window closes.
    ''' </summary>
    Private Sub MenuButtonExport(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim myWindow As New ListExportOptions( _
           ParentMeasurement.MeasurementConnector, _
           _availableDisplayProfiles(_currentDisplayProfileIndex))
        myWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' A current measurement must exist before anything is deleted. What gets removed, though, is
    ''' every measurement whose index matches a row selected in TableDataGrid, so a multi-row
    ''' selection deletes several measurements at once.
    ''' </summary>
    Private Sub MenuButtonDelete(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not ParentMeasurement.MeasurementConnector.CurrentMeasurement Is Nothing Then
            ' The flags are combined with Or into a single MsgBoxStyle; only the OK answer goes on
            ' to delete.
            If MsgBox("Do you really want to delete this measurement?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Deletion Warning") = MsgBoxResult.Ok Then
                Mouse.OverrideCursor = Cursors.Wait
                Dim selectedIndexList As List(Of Integer)
                Dim selectedMeasurementList As List(Of RapiDoseFoundation.Measurement)
                ' Indices are collected and matched to measurements into a separate list first, so
                ' the loop below never removes from the Items collection it is enumerating.
                selectedIndexList = GetSelectedIndices()
                selectedMeasurementList = GetSelectedMeasurements(selectedIndexList)
                For Each myMeasurement In selectedMeasurementList
                    ParentMeasurement.MeasurementConnector.MyMeasurementSession.Items.Remove(myMeasurement)
                Next
                ' The view is rebuilt straight away, so the deleted rows or cards disappear and
                ' the selection marker is worked out again from whatever measurement is current
                ' now.
                Me.BuildNewListView()
                Me.UpdateIsSelected()
                Me.UpdateUi()
                ' BuildNewListView has already reset the cursor to Arrow; the cursor is set again
                ' here after the last step.
                Mouse.OverrideCursor = Cursors.Arrow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the index cell of each selected grid row and converts its Result with CInt. An empty
    ''' selection gives an empty list, and MenuButtonDelete then removes nothing.
    ''' </summary>
    Private Function GetSelectedIndices() As List(Of Integer)
        Dim returnValue As List(Of Integer) = New List(Of Integer)
        For Each myIndexString In TableDataGrid.SelectedItems
            ' Each selected item is a row built by BuildNewListView, and its index property holds
            ' a FormattedSimpleMeasurementItem, which the cast relies on.
            returnValue.Add(CInt(CType(CType(myIndexString, MeasurementenListItem).index, FormattedSimpleMeasurementItem).Result))
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Goes through the whole session and keeps every measurement whose Index, converted to
    ''' Integer, is in the given list. If two measurements share an index, both are returned.
    ''' </summary>
    Private Function GetSelectedMeasurements(ByVal indexCollection As List(Of Integer)) As List(Of RapiDoseFoundation.Measurement)
        Dim returnValue As New List(Of RapiDoseFoundation.Measurement)
        For Each myMeasurement In ParentMeasurement.MeasurementConnector.MyMeasurementSession.Items
            If (indexCollection.Contains(CInt(myMeasurement.Index.Value))) Then
                returnValue.Add(myMeasurement)
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Rebuilds the grid columns for the current profile, one per field and in field order. The two
    ''' lists passed in receive the columns whose visibility BuildNewListView later sets from the
    ''' data.
    ''' </summary>
    Private Sub CrateTableHeader(ByRef mammoListColumns As List(Of DataGridColumn), ByRef failureListColumns As List(Of DataGridColumn))
        ' The old columns are cleared first; otherwise switching back to the table would add a
        ' second set next to the first.
        TableDataGrid.Columns.Clear()
        Dim myColumn As DataGridColumn

        For Each myDisplayProfileItem As DisplayProfileItem In _availableDisplayProfiles(_currentDisplayProfileIndex).Fields
            myColumn = CreateDataGridColumn(myDisplayProfileItem)
            FillSpecialColumnLists(mammoListColumns, failureListColumns, myDisplayProfileItem, myColumn)
        Next


    End Sub

    ''' <summary>
    ''' Creates one read-only text column and also adds it to TableDataGrid. For ItemType kVp the
    ''' cell binds to "kVp.ValidResult" and sorting uses "kVp.BaseItem.Value", so the column sorts
    ''' by the stored value and not by the formatted text.
    ''' </summary>
    Private Function CreateDataGridColumn(ByVal i As DisplayProfileItem) As DataGridColumn
        Dim result As DataGridColumn

        result = New DataGridTextColumn() With { _
       .Header = MeasurementFormatter.LabelVeryShort(i.ItemType), _
       .IsReadOnly = True, _
       .Width = New DataGridLength(1, DataGridLengthUnitType.Auto), _
                .SortMemberPath = i.ItemType.ToString & ".BaseItem.Value", _
                .Binding = New System.Windows.Data.Binding(i.ItemType.ToString & ".ValidResult")}

        ' Adding the column here is a side effect that CrateTableHeader relies on; it does not add
        ' the returned column itself.
        TableDataGrid.Columns.Add(result)

        ' Every column except Index and MammoFilterMaterial gets at least 120 units of width;
        ' those two stay at their automatic size.
        If (i.ItemType <> RapiDoseFoundation.Measurement.ItemTypes.Index) And _
           (i.ItemType <> RapiDoseFoundation.Measurement.ItemTypes.MammoFilterMaterial) Then
            result.MinWidth = 120
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sorts columns into the two groups whose visibility depends on the data. The failure column
    ''' goes to failureListColumns, and the anode/filter combination and tube type columns go to
    ''' mammoListColumns; every other column stays visible.
    ''' </summary>
    Private Shared Sub FillSpecialColumnLists(ByRef mammoListColumns As List(Of DataGridColumn), ByRef failureListColumns As List(Of DataGridColumn), ByVal i As DisplayProfileItem, ByVal c As DataGridColumn)
        If (i.ItemType = RapiDoseFoundation.Measurement.ItemTypes.MeasurementFailure) Then
            failureListColumns.Add(c)
        End If

        If (i.ItemType = RapiDoseFoundation.Measurement.ItemTypes.MammoAnodeFilterCombination) Or
           (i.ItemType = RapiDoseFoundation.Measurement.ItemTypes.TubeType) Then
                mammoListColumns.Add(c)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the data for the current profile. Index 0 fills the grid with new
    ''' MeasurementenListItem rows; any other index creates one ListViewDetail1 card per measurement
    ''' in _listViewList. This method does not change what is displayed; UpdateUi does that.
    ''' </summary>
    Private Sub BuildNewListView()
        Mouse.OverrideCursor = Cursors.Wait

        ' Cleared in both branches, so in the table layout _listViewList stays empty and
        ' UpdateIsSelectedInListViewList has nothing to mark.
        _listViewList.Clear()

        ' The old rows are detached from the grid before its columns are replaced below.
        If _currentDisplayProfileIndex = 0 Then
            'Table view
            TableDataGrid.ItemsSource = Nothing

            Dim myListItem As MeasurementenListItem
            Dim myListItemCollection As List(Of MeasurementenListItem) = New List(Of MeasurementenListItem)
            Dim mammoList As Boolean
            Dim mammoListColumns As List(Of DataGridColumn)
            Dim failureList As Boolean
            Dim failureListColumns As List(Of DataGridColumn)


            ' Both lists start empty and are filled by CrateTableHeader with the columns that can
            ' be hidden.
            mammoListColumns = New List(Of DataGridColumn)
            failureListColumns = New List(Of DataGridColumn)
            CrateTableHeader(mammoListColumns, failureListColumns)


            ' The session is walked in reverse order, so the last item of the session fills the
            ' first row.
            For Each currentMeasurement As RapiDoseFoundation.Measurement In ParentMeasurement.MeasurementConnector.MyMeasurementSession.Items.Reverse
                myListItem = New MeasurementenListItem

                ' Each profile field is formatted and stored in the row property named after its
                ' item type.
                For Each myProfilItem As DisplayProfileItem In _availableDisplayProfiles(_currentDisplayProfileIndex).Fields

                    ' The format comes from the connector's shared MeasurementFormat, keyed by the
                    ' item type.
                    Dim myFormat = ParentMeasurement.MeasurementConnector.MeasurementFormat.GetItemByType(myProfilItem.ItemType)

                    If myProfilItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.StartTime Then
                        ' The connector's shared format is cloned before its date format is
                        ' changed. Other users of MeasurementFormat keep their date style, and
                        ' only this table cell uses the short date and time style.
                        myFormat = CType(myFormat.Clone(), MeasurementItemFormat)
                        myFormat.MyDateFormat = MeasurementItemFormat.DateFormats.ShortDateTime
                    End If
                    ' SetItem casts the result to FormattedSimpleMeasurementItem to read its
                    ' ItemType, so Format must return that subtype for every field of the Table
                    ' profile.
                    Dim baseItem = MeasurementFormatter.Format(currentMeasurement.GetItemByType(myProfilItem.ItemType), myFormat, currentMeasurement)
                    myListItem.SetItem(baseItem)
                Next

                myListItemCollection.Add(myListItem)

                ' Both flags start as False and only ever turn on. One measurement with an active
                ' anode/filter combination is enough to show the mammo columns; with no
                ' measurements at all, both groups stay collapsed.
                If currentMeasurement.MammoAnodeFilterCombination.IsActive = True Then mammoList = True
                If CType(currentMeasurement.MeasurementFailure.Value, Boolean) Then failureList = True
            Next

            ' The columns are collapsed rather than removed, so they stay in TableDataGrid.Columns
            ' and can be shown on a later rebuild.
            If Not mammoList Then
                SetVisibility(mammoListColumns, Visibility.Collapsed)
            Else
                SetVisibility(mammoListColumns, Visibility.Visible)
            End If
            If Not failureList Then
                SetVisibility(failureListColumns, Visibility.Collapsed)
            Else
                SetVisibility(failureListColumns, Visibility.Visible)
            End If

            ' A plain List is assigned, and the grid does not see changes made to it later; new or
            ' removed measurements only appear after another BuildNewListView.
            TableDataGrid.ItemsSource = myListItemCollection

        Else
            'List view
            MainStack.Background = _backgroundNormal
            ' Every card receives the same shared format, the current profile and the connector.
            ' The cards are only created here; UpdateUi puts them into MainStack.
            For Each myMeasurement As RapiDoseFoundation.Measurement In ParentMeasurement.MeasurementConnector.MyMeasurementSession.Items.Reverse
                _listViewList.Add(New ListViewDetail1(myMeasurement, ParentMeasurement.MeasurementConnector.MeasurementFormat, Me._availableDisplayProfiles(_currentDisplayProfileIndex), ParentMeasurement.MeasurementConnector, ListViewDetailAbstract.Types.Data))
            Next
        End If
        ' This also ends a Wait cursor that a caller such as MenuButtonDelete set before calling
        ' in.
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Gives every column in the list the same visibility; an empty list changes nothing.
    ''' </summary>
    Private Sub SetVisibility(ByVal columnsList As List(Of DataGridColumn), ByVal columnVisibility As Visibility)
        For Each myColumn In columnsList
            myColumn.Visibility = columnVisibility
        Next
    End Sub

    ''' <summary>
    ''' Passes a row chosen in the grid back to the connector as its current measurement. A cleared
    ''' selection (SelectedItem Nothing) is ignored, so the current measurement stays as it was.
    ''' </summary>
    Private Sub TableDataGrid_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If (Not TableDataGrid.SelectedItem Is Nothing) Then
            Dim indexNumber As Integer
            Dim newSelectedMeasurements As IEnumerable(Of RapiDoseFoundation.Measurement)

            ' The row's index is read here from ScaledValue, whereas GetSelectedIndices and
            ' UpdateIsSelectedInTableDataGrid read Result.
            indexNumber = CType(CType((CType(TableDataGrid.SelectedItem, MeasurementenListItem)).index, FormattedSimpleMeasurementItem).ScaledValue, Integer)
            newSelectedMeasurements = From m As RapiDoseFoundation.Measurement In ParentMeasurement.MeasurementConnector.MyMeasurementSession.Items Where CType(m.Index.Value, Integer) = indexNumber
            ' First throws if no session measurement has this index. If setting CurrentMeasurement
            ' raises CurrentMeasurementChanged, UpdateIsSelected then finds the same row already
            ' selected, and IsSelectedItemScrollIntoView leaves the grid as it is.
            ParentMeasurement.MeasurementConnector.CurrentMeasurement = newSelectedMeasurements.First
        End If
    End Sub

    ''' <summary>
    ''' Marks the connector's current measurement in both layouts, matching by index; -1 is used
    ''' when there is no current measurement.
    ''' </summary>
    Private Sub UpdateIsSelected()
        Dim selectedIndex As Integer = -1
        If Not ParentMeasurement.MeasurementConnector.CurrentMeasurement Is Nothing Then
            selectedIndex = CType(ParentMeasurement.MeasurementConnector.CurrentMeasurement.Index.Value, Integer)
        End If
        UpdateIsSelectedInListViewList(selectedIndex)
        UpdateIsSelectedInTableDataGrid(selectedIndex)
    End Sub

    ''' <summary>
    ''' Looks for the first row whose index Result, as a Double, equals selectedIndex, and hands it,
    ''' or Nothing, to the deferred select-and-scroll step. It is skipped while the grid has no
    ''' ItemsSource.
    ''' </summary>
    Private Sub UpdateIsSelectedInTableDataGrid(ByVal selectedIndex As Integer)
        If Not TableDataGrid.ItemsSource Is Nothing Then
            Dim resultLista As List(Of MeasurementenListItem)
            Dim item As MeasurementenListItem
            ' The cast holds because BuildNewListView only ever assigns a List(Of
            ' MeasurementenListItem).
            resultLista = CType(TableDataGrid.ItemsSource, List(Of MeasurementenListItem))
            item = Nothing
            For Each myListViewItem In resultLista
                If CDbl(CType(myListViewItem.index, FormattedSimpleMeasurementItem).Result) = selectedIndex Then
                    item = myListViewItem
                    Exit For
                End If
            Next
            IsSelectedItemScrollIntoView(item)
        End If
    End Sub

    ''' <summary>
    ''' The work is queued at ContextIdle so that it runs after the grid has processed its new
    ''' ItemsSource and layout. UpdateLayout comes before ScrollIntoView so the row's position is
    ''' known when the grid scrolls.
    ''' </summary>
    Private Sub IsSelectedItemScrollIntoView(ByVal item As MeasurementenListItem)
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle, _
        New Action(Sub()
                       If item IsNot Nothing Then
                           ' The selection is only assigned when it differs, so a SelectionChanged
                           ' that started here does not set the same row again.
                           If TableDataGrid.SelectedItem IsNot item Then
                               TableDataGrid.SelectedItem = item
                               TableDataGrid.UpdateLayout()
                               TableDataGrid.ScrollIntoView(item)
                           End If
                       Else
                           ' Clearing the selection raises SelectionChanged with no SelectedItem,
                           ' which TableDataGrid_SelectionChanged ignores.
                           TableDataGrid.SelectedItem = Nothing
                       End If
                   End Sub))
    End Sub


    ''' <summary>
    ''' Selects every card whose measurement index equals selectedIndex and clears all the others; a
    ''' card without a measurement is always cleared. With selectedIndex = -1 every card is normally
    ''' cleared.
    ''' </summary>
    Private Sub UpdateIsSelectedInListViewList(ByVal selectedIndex As Integer)
        For i = 0 To _listViewList.Count - 1
            If _listViewList(i).BaseMeasurement IsNot Nothing Then
                If _listViewList(i).BaseMeasurement.Index.Value = selectedIndex Then
                    _listViewList(i).IsSelected = True
                    ' UpdateUi repeats BringIntoView for selected cards after adding them to
                    ' MainStack, which covers calls where this runs before the cards are in the
                    ' panel.
                    _listViewList(i).BringIntoView()
                Else
                    _listViewList(i).IsSelected = False
                End If
            Else
                _listViewList(i).IsSelected = False
            End If
        Next
    End Sub


    ''' <summary>
    ''' Shows the control for the current profile. MainStack is always emptied first, so cards from
    ''' an earlier card profile do not stay in the panel after switching to the table.
    ''' </summary>
    Private Sub UpdateUi()
        MainStack.Children.Clear()

        If _currentDisplayProfileIndex = 0 Then
            'Table view
            TableDataGrid.Visibility = Visibility.Visible
            MainStack.Visibility = Visibility.Collapsed
        Else
            'List view
            TableDataGrid.Visibility = Visibility.Collapsed
            MainStack.Visibility = Visibility.Visible
            ' The cards are added in the order BuildNewListView created them, with the last
            ' session item at the top.
            For Each myListItem As ListViewDetailAbstract In _listViewList
                MainStack.Children.Add(myListItem)
                If myListItem.IsSelected Then myListItem.BringIntoView()
            Next
        End If

    End Sub

    ''' <summary>
    ''' When the view becomes visible, it catches up on changes that arrived while it was hidden.
    ''' The handlers that set _listViewIsDirty also set _listViewCurrentMarkerIsDirty, so a delayed
    ''' rebuild is always followed by UpdateIsSelected here.
    ''' </summary>
    Private Sub Measurement_ListView_IsVisibleChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If CType(e.NewValue, Boolean) = True Then
            'is now VISIBLE
            If _listViewIsDirty Then
                _listViewIsDirty = False
                BuildNewListView()
                UpdateUi()
            End If
            ' Zero or several selected rows do not map to one current measurement, so the
            ' selection is cleared and the marker is worked out again from the connector.
            If TableDataGrid.SelectedItems.Count <> 1 Then
                _listViewCurrentMarkerIsDirty = True
                TableDataGrid.SelectedItems.Clear()
            End If
            If _listViewCurrentMarkerIsDirty Then
                _listViewCurrentMarkerIsDirty = False
                UpdateIsSelected()
            End If
        End If
        ' The profile next and previous commands are attached to the parent window only while this
        ' view is visible and are detached again when it hides, so they never act on a hidden
        ' view.
        If Me.IsVisible Then
            ParentMeasurement.ParentWindow.CommandBindings.Add(commandSwitchCurrentProfileNext)
            ParentMeasurement.ParentWindow.CommandBindings.Add(commandSwitchCurrentProfilePrevious)
        Else
            ParentMeasurement.ParentWindow.CommandBindings.Remove(commandSwitchCurrentProfileNext)
            ParentMeasurement.ParentWindow.CommandBindings.Remove(commandSwitchCurrentProfilePrevious)
        End If
    End Sub

    ''' <summary>
    ''' While visible, rebuilds at once and clears both flags. While hidden, it only sets the flags
    ''' so that the IsVisibleChanged handler rebuilds later. Here UpdateIsSelected runs after
    ''' UpdateUi, so the selected card is already in MainStack when it is brought into view.
    ''' </summary>
    Private Sub MeasurementCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Me.IsVisible Then
            BuildNewListView()
            UpdateUi()
            UpdateIsSelected()
            _listViewIsDirty = False
            _listViewCurrentMarkerIsDirty = False
        Else
            _listViewCurrentMarkerIsDirty = True
            _listViewIsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Handles MeasurementFinished, which has no parameters here. A finished measurement changes
    ''' the values shown, so this does a full rebuild, or defers it while hidden, just like a change
    ''' to the collection.
    ''' </summary>
    Private Sub ItemsOfCurrentMeasurementChanged()
        If Me.IsVisible Then
            Me.BuildNewListView()
            Me.UpdateIsSelected()
            Me.UpdateUi()
            _listViewIsDirty = False
            _listViewCurrentMarkerIsDirty = False
        Else
            _listViewCurrentMarkerIsDirty = True
            _listViewIsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Only the marker has to change when another measurement becomes current, so there is no
    ''' rebuild; while hidden, only the marker flag is set.
    ''' </summary>
    Private Sub CurrentMeasurementChanged()
        If Me.IsVisible Then
            Me.UpdateIsSelected()
            _listViewCurrentMarkerIsDirty = False
        Else
            _listViewCurrentMarkerIsDirty = True
        End If
    End Sub

#Region "CommandBindings"
    ''' <summary>
    ''' Created once per view and added to or removed from the parent window's CommandBindings as
    ''' visibility changes.
    ''' </summary>
    Private WithEvents commandSwitchCurrentProfileNext As CommandBinding = New CommandBinding(RapidoseCommands.SwitchCurrentProfileNext)

    Private WithEvents commandSwitchCurrentProfilePrevious As CommandBinding = New CommandBinding(RapidoseCommands.SwitchCurrentProfilePrevious)

    ''' <summary>
    ''' One handler serves both bindings. CanExecute stays at its default False unless
    ''' DetailSwitcher exists.
    ''' </summary>
    Private Sub commandSwitchCurrentProfileNext_CanExecute( _
            ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs) _
            Handles commandSwitchCurrentProfileNext.CanExecute, commandSwitchCurrentProfilePrevious.CanExecute
        If DetailSwitcher IsNot Nothing Then
            e.CanExecute = True
        End If
    End Sub

    Private Sub commandSwitchCurrentProfileNext_Executed( _
            ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) _
            Handles commandSwitchCurrentProfileNext.Executed
        ' The profile step is delegated to DetailSwitcher with +1; the previous command below
        ' passes -1.
        DetailSwitcher.CalculateNextIndex(1)
    End Sub


    Private Sub commandSwitchCurrentProfilePrevious_Executed( _
            ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) _
            Handles commandSwitchCurrentProfilePrevious.Executed
        DetailSwitcher.CalculateNextIndex(-1)
    End Sub

#End Region

#End Region


    ''' <summary>
    ''' Built in the constructor as a two-stop vertical gradient.
    ''' </summary>
    Private _backgroundGradient As Brush
    ''' <summary>
    ''' MainStack's background from XAML, set on MainStack again each time the card layout is built.
    ''' </summary>
    Private _backgroundNormal As Brush
    ''' <summary>
    ''' True when a change to the collection or to a finished measurement arrived while the view was
    ''' hidden; the IsVisibleChanged handler then rebuilds.
    ''' </summary>
    Private _listViewIsDirty As Boolean = False
    ''' <summary>
    ''' True when the selection marker may be stale, because the current measurement changed or the
    ''' data was rebuilt while hidden, or because the grid did not have exactly one row selected.
    ''' </summary>
    Private _listViewCurrentMarkerIsDirty As Boolean = False


    ''' <summary>
    ''' Cards built by BuildNewListView for the card layout and placed in MainStack by UpdateUi; it
    ''' stays empty in the table layout.
    ''' </summary>
    Private _listViewList As List(Of ListViewDetailAbstract) = New List(Of ListViewDetailAbstract)

    ''' <summary>
    ''' Row object for the table layout. Each property name matches an ItemType name of the Table
    ''' profile, so the column bindings "&lt;ItemType&gt;.ValidResult" find it. A property that
    ''' SetItem never fills stays Nothing.
    ''' </summary>
    Private Class MeasurementenListItem
        ''' <summary>
        ''' Read through a FormattedSimpleMeasurementItem cast by GetSelectedIndices,
        ''' TableDataGrid_SelectionChanged and UpdateIsSelectedInTableDataGrid to tie a row to its
        ''' measurement.
        ''' </summary>
        Public Property index As FormattedMeasurementItem
            Get
                Return Me._index
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._index = value
            End Set
        End Property
        Private _index As FormattedMeasurementItem
        Public Property kVp As FormattedMeasurementItem
            Get
                Return Me._kVp
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._kVp = value
            End Set
        End Property
        Private _kVp As FormattedMeasurementItem
        Public Property Duration As FormattedMeasurementItem
            Get
                Return Me._Duration
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._Duration = value
            End Set
        End Property
        Private _Duration As FormattedMeasurementItem
        Public Property InternalDoseChannelDose As FormattedMeasurementItem
            Get
                Return Me._InternalDoseChannelDose
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._InternalDoseChannelDose = value
            End Set
        End Property
        Private _InternalDoseChannelDose As FormattedMeasurementItem
        Public Property InternalDoseChannelDoseRate As FormattedMeasurementItem
            Get
                Return Me._InternalDoseChannelDoseRate
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._InternalDoseChannelDoseRate = value
            End Set
        End Property
        Private _InternalDoseChannelDoseRate As FormattedMeasurementItem
        Public Property HVL As FormattedMeasurementItem
            Get
                Return Me._HVL
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._HVL = value
            End Set
        End Property
        Private _HVL As FormattedMeasurementItem
        Public Property Filtration As FormattedMeasurementItem
            Get
                Return Me._Filtration
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._Filtration = value
            End Set
        End Property
        Private _Filtration As FormattedMeasurementItem
        Public Property MammoFilterMaterial As FormattedMeasurementItem
            Get
                Return Me._MammoFilterMaterial
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._MammoFilterMaterial = value
            End Set
        End Property
        Private _MammoFilterMaterial As FormattedMeasurementItem
        Public Property MammoAnodeFilterCombination As FormattedMeasurementItem
            Get
                Return Me._MammoAnodeFilterCombination
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._MammoAnodeFilterCombination = value
            End Set
        End Property
        Private _MammoAnodeFilterCombination As FormattedMeasurementItem
        Public Property TubeType As FormattedMeasurementItem
            Get
                Return Me._TubeType
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._TubeType = value
            End Set
        End Property
        Private _TubeType As FormattedMeasurementItem
        Public Property MeasurementFailure As FormattedMeasurementItem
            Get
                Return Me._MeasurementFailure
            End Get
            Set(ByVal value As FormattedMeasurementItem)
                Me._MeasurementFailure = value
            End Set
        End Property
        Private _MeasurementFailure As FormattedMeasurementItem

        ''' <summary>
        ''' Stores a formatted item in the property named after its ItemType. An item type that is
        ''' not listed falls through the Select Case and is dropped.
        ''' </summary>
        Public Sub SetItem(ByVal item As FormattedMeasurementItem)
            Select Case CType(item, FormattedSimpleMeasurementItem).ItemType
                Case RapiDoseFoundation.Measurement.ItemTypes.Index
                    index = item
                Case RapiDoseFoundation.Measurement.ItemTypes.kVp
                    kVp = item
                Case RapiDoseFoundation.Measurement.ItemTypes.Duration
                    Duration = item
                Case RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDose
                    InternalDoseChannelDose = item
                Case RapiDoseFoundation.Measurement.ItemTypes.InternalDoseChannelDoseRate
                    InternalDoseChannelDoseRate = item
                Case RapiDoseFoundation.Measurement.ItemTypes.HVL
                    HVL = item
                Case RapiDoseFoundation.Measurement.ItemTypes.Filtration
                    Filtration = item
                Case RapiDoseFoundation.Measurement.ItemTypes.MammoFilterMaterial
                    MammoFilterMaterial = item
                Case RapiDoseFoundation.Measurement.ItemTypes.MammoAnodeFilterCombination
                    MammoAnodeFilterCombination = item
                Case RapiDoseFoundation.Measurement.ItemTypes.TubeType
                    TubeType = item
                Case RapiDoseFoundation.Measurement.ItemTypes.MeasurementFailure
                    MeasurementFailure = item
            End Select
        End Sub

    End Class
End Class
