' Lets the user step through or pick the parent list view's display profiles, keeping the parent's
' CurrentDisplayProfileIndex, the combo box selection and bound listeners in step. SetParent must
' be called first: it fills the combo box from AvailableDisplayProfiles and selects the current
' profile. The arrow buttons go through CalculateNextIndex, which wraps around the list, and a
' pick in the combo box goes through its SelectionChanged handler. Both paths write the index on
' the parent and then raise PropertyChanged for CurrentProfileName and CurrentProfile.
Imports RapiDoseFoundation
Imports System.ComponentModel
Imports System.Windows.Markup
Public Class ListViewDetailSwitcher
    Implements INotifyPropertyChanged

#Region "Private members"
    Private _parent As Measurement_ListView
    Private _layoutSetOnce As Boolean = False
#End Region

    Public ReadOnly Property CurrentProfileName As String
        Get
            ' Before SetParent there is no parent, so the name is an empty string; after it, the
            ' current index must be a valid position in AvailableDisplayProfiles.
            If _parent Is Nothing Then
                Return ""
            End If
            Return _parent.AvailableDisplayProfiles(_parent.CurrentDisplayProfileIndex).Name
        End Get
    End Property

    Public ReadOnly Property CurrentProfile As DisplayProfile
        Get
            If _parent Is Nothing Then
                Return Nothing
            End If
            Return _parent.AvailableDisplayProfiles(_parent.CurrentDisplayProfileIndex)
        End Get
    End Property

#Region "UI Events"
    Private Sub RightArrow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RightArrowIcon.Click
        Me.CalculateNextIndex(1)
    End Sub

    Private Sub LeftArrow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LeftArrowIcon.Click
        Me.CalculateNextIndex(-1)
    End Sub

    ''' <summary>
    ''' calculates the next index of AvailableDisplayProfiles of Parent.
    ''' </summary>
    ''' <param name="offset">-1 when arrow_left pressed, 1 when arrow_right pressed, 0 if onlyCurrentprofile should be displayed</param>
    ''' <remarks>calculates the next displayprofileindex</remarks>
    Friend Sub CalculateNextIndex(ByVal offset As Integer)
        If _parent Is Nothing Then
            Return
        End If
        ' Adding Count keeps the left operand non-negative, since Mod keeps the sign of the
        ' dividend: with index 0, three profiles and offset -1 this gives (0 + 3 - 1) Mod 3 = 2,
        ' the last profile, and index 2 with offset 1 gives 0.
        Dim nextprofileindex As Integer = (_parent.CurrentDisplayProfileIndex + _parent.AvailableDisplayProfiles.Count + offset) Mod _parent.AvailableDisplayProfiles.Count
        ' The handler is detached so that the programmatic selection below does not run it; the
        ' index is written directly and the notifications are raised once afterwards.
        RemoveHandler ComboBoxProfil.SelectionChanged, AddressOf ComboBoxProfil_SelectionChanged
        _parent.CurrentDisplayProfileIndex = nextprofileindex
        ComboBoxProfil.SelectedItem = _parent.AvailableDisplayProfiles(nextprofileindex)
        AddHandler ComboBoxProfil.SelectionChanged, AddressOf ComboBoxProfil_SelectionChanged
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfileName"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfile"))
    End Sub

#End Region

    ''' <summary>
    ''' Constructor. The parent gets set in SetParent
    ''' </summary>
    ''' <remarks>Constructor. The parent gets set in SetParent</remarks>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        AddHandler ComboBoxProfil.SelectionChanged, AddressOf ComboBoxProfil_SelectionChanged

    End Sub

    ''' <summary>
    ''' set the parent and fill combobox
    ''' </summary>
    ''' <param name="Parent"></param>
    ''' <remarks></remarks>
    Public Sub SetParent(ByVal Parent As Measurement_ListView)
        _parent = Parent
        ' Items must be empty before ItemsSource is assigned, because WPF rejects an ItemsSource
        ' while the Items collection holds entries.
        ComboBoxProfil.Items.Clear()
        ComboBoxProfil.ItemsSource = _parent.AvailableDisplayProfiles
        ' An index of -1 means no profile is chosen, so the selection stays empty and no change is
        ' announced.
        If _parent.CurrentDisplayProfileIndex > -1 Then
            ComboBoxProfil.SelectedItem = _parent.AvailableDisplayProfiles(_parent.CurrentDisplayProfileIndex)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfileName"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfile"))
        End If
    End Sub


#Region "Combobox"
    Private Sub ComboBoxProfil_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If e.AddedItems IsNot Nothing AndAlso e.AddedItems.Count > 0 Then
            ' The chosen profile's position in AvailableDisplayProfiles becomes the parent's
            ' index; a change that only removes an item leaves the index as it is.
            _parent.CurrentDisplayProfileIndex = _parent.AvailableDisplayProfiles.IndexOf(DirectCast(e.AddedItems(0), DisplayProfile))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfileName"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfile"))
        End If
    End Sub

    Private Sub ComboBoxProfil_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxProfil.LayoutUpdated

        ' Each layout pass reapplies the parent's index to the selection, so an index changed
        ' elsewhere on the parent shows up in the combo box.
        If _parent.CurrentDisplayProfileIndex > -1 Then
            ComboBoxProfil.SelectedItem = _parent.AvailableDisplayProfiles(_parent.CurrentDisplayProfileIndex)
        End If

    End Sub
#End Region

#Region "INotifyPropertyChanged Members"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class
