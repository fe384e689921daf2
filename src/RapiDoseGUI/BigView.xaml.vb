' Shows the connector's current display profile enlarged in a uniform grid, one viewer cell per
' formatted measurement item. When the connector reports a new view, the grid is rebuilt if the
' profile object changed and otherwise updated in place. The window closes on any key press or
' mouse release. On close it restores the parent's profile view and drops the connector, which
' detaches the handler.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports RapiDoseFoundation

Partial Public Class BigView

#Region "Fields"

    ''' <summary>
    ''' Profile the grid was last built for, compared by reference to choose between rebuild and
    ''' in-place update.
    ''' </summary>
    Private _oldProfile As DisplayProfile
    Private WithEvents _connector As EngineConnector
    Private _parent As Measurement_ProfilView

#End Region

#Region "Constructor"

    Public Sub New(ByVal Connector As EngineConnector, ByVal Parent As Measurement_ProfilView)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _parent = Parent
        _connector = Connector

    End Sub
#End Region

#Region "Methods"

    Private Sub BigView_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        _parent.RestoreProfileView()
        ' Setting a WithEvents field to Nothing removes its Handles bindings, so a closed window
        ' stops receiving view updates.
        _connector = Nothing
    End Sub

    Private Sub BigView_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown

        Me.Close()
    End Sub

    Private Sub BigView_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyUp

    End Sub

    Private Sub BigView_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If _connector IsNot Nothing Then
            ' Asks the connector for a view-changed event so the grid is filled on first show;
            ' without a connector the window closes at once.
            _connector.RaiseDisplayProfileViewChanged()
        Else : Me.Close()
        End If
    End Sub

    Private Sub BigView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        Me.Close()
    End Sub

    Private Sub _connector_DisplayProfileViewChanged(ByVal _view As FormattedMeasurementItemList, ByVal Profile As DisplayProfile) Handles _connector.DisplayProfileViewChanged

        ' Return if the view is Nothing
        If _view Is Nothing Then
            Exit Sub
        End If

        ' Add or update the children if the profile is changed, otherwise only update the contained values
        If _oldProfile Is Nothing OrElse _oldProfile IsNot Me._connector.DisplayProfile Then
            MainProfilGrid.Children.Clear()

            ' Called before the new viewers are created, so shared viewer state is reset for the
            ' new profile.
            DisplayProfilItemViewer.DisplayProfileChanged()

            ' Set the columns and rows count
            MainProfilGrid.Columns = _view.ColumnCount
            MainProfilGrid.Rows = _view.RowCount

            Dim _dpiv As DisplayProfilItemViewer
            For Each _fmi As FormattedSimpleMeasurementItem In _view
                ' Create a DisplayProfilItemViewer to show result
                _dpiv = New DisplayProfilItemViewer
                _dpiv.Value = _fmi.Result
                _dpiv.Label = _fmi.LabelLong
                _dpiv.Unit = _fmi.Unit
                _dpiv.IsValid = _fmi.IsValid
                _dpiv.IsActive = _fmi.IsActive
                _dpiv.Foreground = New SolidColorBrush(_fmi.ForeColor)
                _dpiv.Background = New SolidColorBrush(_fmi.BackColor)
                MainProfilGrid.Children.Add(_dpiv)
            Next
        Else
            ' Proceed if profile is unchanged
            Dim i As Integer = 0
            ' The index advances for every child, which relies on the children having been added
            ' in the same order as the view's items during the last rebuild.
            For Each item In MainProfilGrid.Children

                If item.GetType Is GetType(DisplayProfilItemViewer) Then
                    With CType(item, DisplayProfilItemViewer)
                        .Value = _view(i).Result
                        .Unit = _view(i).Unit
                        .IsValid = _view(i).IsValid
                        .IsActive = _view(i).IsActive
                    End With
                End If
                i += 1
            Next
        End If

        ' Remember Profile for next time
        Me._oldProfile = Me._connector.DisplayProfile
    End Sub

#End Region


End Class
