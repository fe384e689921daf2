#Region " Imports definitions "
Imports System.ComponentModel
#End Region

#Region " Namespace RapidoseGUI "
#End Region

#Region " Class ViewProfilSwitcher "
''' -----------------------------------------------------------------------------
''' <summary>The ViewProlSwitcher class is used to allow swhitching between the 
''' Display Profiles.
''' </summary>
''' <remarks></remarks>
''' -----------------------------------------------------------------------------
'''   21.10.2011	    Created
''' -----------------------------------------------------------------------------
Partial Public Class ViewProfilSwitcher
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged
#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>The parent measurement control for this user control.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   25.10.2011	    Created
    ''' -----------------------------------------------------------------------------
#Region "Members"
    ''' <summary>
    ''' Stays Nothing until SetParent is called; the properties and CalculateNextIndex check for
    ''' this before using it.
    ''' </summary>
    Dim _parent As Measurement_ProfilView
#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>True, if the type of layout of view profile switcher control was 
    ''' already set once. The different types of layout can be shown by first from 
    ''' commands, later a different from configuration. Only one type of layout is 
    ''' permitten as long as the control is loaded.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''	  18.12.2012	    Created
    ''' -----------------------------------------------------------------------------
    Private _layoutSetOnce As Boolean = False

    ''' -----------------------------------------------------------------------------
    ''' <summary>The name of the profile just displayed.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property CurrentProfileName() As String
        Get
            ' Before SetParent, the bound ProfileName TextBlock gets an empty string rather
            ' than Nothing.
            If _parent Is Nothing Then
                Return ""
            Else
                Return _parent.CurrentDisplayProfile.Name
            End If
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>The display profile currently used.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property CurrentProfile() As RapiDoseFoundation.DisplayProfile
        Get
            ' Nothing until SetParent has been called.
            If _parent Is Nothing Then
                Return Nothing
            Else
                Return _parent.CurrentDisplayProfile
            End If
        End Get
    End Property


    ''' -----------------------------------------------------------------------------
    ''' <summary>Switches view to next profile in list of display profiles.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private Sub RightArrow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RightArrowIcon.Click
        CalculateNextIndex(1)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Switches view to previous profile in list of display profiles.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private Sub LeftArrow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LeftArrowIcon.Click
        CalculateNextIndex(-1)
    End Sub

    ''' <summary>
    ''' Offset is +1 (right arrow) or -1 (left arrow), and the index wraps at both ends. Example
    ''' with 4 profiles: index 3 + 1 gives 0, and index 0 - 1 gives 3. If the current profile is
    ''' not in the list, IndexOf returns -1, so +1 selects the first profile and -1 selects the
    ''' last. The list must hold at least one profile, because Item(0) is read even when Count
    ''' is 0.
    ''' </summary>
    Friend Sub CalculateNextIndex(ByVal Offset As Integer)
        If _parent Is Nothing Then
            Return
        End If
        'Get Index of current item
        Dim i As Integer = _parent.DisplayProfiles.IndexOf(_parent.CurrentDisplayProfile)
        'Add offset
        i = i + Offset
        'adjust to bounds of profile list
        If (i >= _parent.DisplayProfiles.Count) Then
            ' Past the last profile, wrap to the first.
            i = 0
        ElseIf (i < 0) Then
            ' Before the first profile, wrap to the last.
            i = _parent.DisplayProfiles.Count - 1
        End If
        'set current display profile index using the current _parent
        RemoveHandler ComboBoxProfil.SelectionChanged, AddressOf ComboBoxProfil_SelectionChanged
        ' The selection handler is detached around these two lines. Otherwise setting
        ' SelectedItem would run ComboBoxProfil_SelectionChanged, which assigns the profile
        ' again and raises PropertyChanged twice. If either line throws, the handler stays
        ' detached.
        _parent.CurrentDisplayProfile = _parent.DisplayProfiles.Item(i)
        ComboBoxProfil.SelectedItem = _parent.CurrentDisplayProfile
        AddHandler ComboBoxProfil.SelectionChanged, AddressOf ComboBoxProfil_SelectionChanged
        ' Both notifications are needed: the TextBlock binds CurrentProfileName, and other
        ' listeners may bind CurrentProfile.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfileName"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfile"))
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Creates and initializes this ViewProfileSwitcher user control.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   21.10.2011	    Created      
    ''' -----------------------------------------------------------------------------
    Public Sub New()
        InitializeComponent()
        ' Attached in code rather than with Handles so that CalculateNextIndex can detach and
        ' reattach it.
        AddHandler ComboBoxProfil.SelectionChanged, AddressOf ComboBoxProfil_SelectionChanged
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Sets and handles a new parent object for this control.</summary>
    ''' <param name="Parent"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   25.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Sub SetParent(ByVal Parent As Measurement_ProfilView)
        ' Parent must not be Nothing; the following lines dereference it without a check.
        _parent = Parent

        ' WPF throws if Items holds entries when ItemsSource is set, so Items is emptied
        ' first, unless an item source already fills it.
        If ComboBoxProfil.ItemsSource Is Nothing Then
            ComboBoxProfil.Items.Clear()
        End If
        ComboBoxProfil.ItemsSource = _parent.DisplayProfiles
        ' The selection handler is attached here, so this assignment writes the same profile
        ' back to the parent and raises PropertyChanged.
        ComboBoxProfil.SelectedItem = _parent.CurrentDisplayProfile

        ' Raised again so that bindings refresh even when the selection did not change.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfileName"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfile"))
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Handles changes of combobox selection.</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private Sub ComboBoxProfil_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' AddedItems is empty when the selection is cleared, for example while the item source
        ' is replaced. The parent's profile is left unchanged in that case.
        If (e.AddedItems Is Nothing OrElse e.AddedItems.Count = 0) Then
            Exit Sub
        End If
        ' The ComboBox allows a single selection, so only the first added item matters.
        _parent.CurrentDisplayProfile = CType(e.AddedItems(0), RapiDoseFoundation.DisplayProfile)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfileName"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentProfile"))
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Handles updates or new layout of combobox selection. If a layout 
    ''' occures the selected itemsource will be set as selected item again. Because 
    ''' this function changes the state of the control the layout will be calculated 
    ''' again. Ensure, that the selected item of the control and the source (parent 
    ''' measurement control) are equal.</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks> This event telling you that ALL properties in a dependency property's 
    ''' tree having its value are calculated by a LayoutTransform. If any of them are 
    ''' either animating or being modified locally. Means,.not only Height,Width are 
    ''' changed , but also any other inheritable property has been changed like Alignment .. 
    ''' - Does not fire when the Width or Height that effects the LayoutTransform changes . 
    ''' - Fires when Grid Row or Column is changed. - Fires evenif Visibility Collapsed.</remarks>
    ''' -----------------------------------------------------------------------------
    '''   12.12.2011	     Created
    ''' -----------------------------------------------------------------------------
    Private Sub ComboBoxProfil_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxProfil.LayoutUpdated
        ' LayoutUpdated fires very often. Re-asserting the parent's profile keeps the ComboBox
        ' in step when the profile was changed elsewhere. Assigning the already selected
        ' object raises no SelectionChanged, so this does not loop.
        If _parent IsNot Nothing Then
            ComboBoxProfil.SelectedItem = _parent.CurrentDisplayProfile
        End If
    End Sub


#Region " Event Delcarations "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Performed, if the displayed value was changed, or after a layout was 
    ''' updated.</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   20.10.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

End Class
