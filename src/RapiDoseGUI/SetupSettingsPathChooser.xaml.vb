' Shows a button that opens a folder browser and keeps the chosen folder in Path, whose dependency
' property is the target that SetupItem rows bind. When Tag is a String, setting Path through the
' property also writes the value to the settings entry of that name.
Imports System.Windows

Public Class SetupSettingsPathChooser
    Public Shared PathProperty As DependencyProperty = _
    DependencyProperty.Register("FilePath", GetType(String), GetType(SetupSettingsPathChooser), _
    New FrameworkPropertyMetadata(""))
    Public Property ButtonCaption As String
        Get
            Return ButtonPathChooser.Content.ToString()
        End Get
        Set(ByVal value As String)
            ButtonPathChooser.Content = value
        End Set
    End Property
    Public Property Path() As String
        Get
            Return GetValue(PathProperty)
        End Get
        Set(ByVal value As String)
            SetValue(PathProperty, value)
            ' Only this CLR setter does the write; SetValue calls made by bindings or XAML leave
            ' the settings entry untouched.
            If Not Tag Is Nothing AndAlso Tag.GetType() Is GetType(String) Then
                'save the value in settings that is connected to this button ...
                My.Settings.ApplicationSettings.Item(Tag).Value = value
            End If
        End Set
    End Property
    Private Sub ButtonFileChooser_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonPathChooser.Click
        Using dlg As New System.Windows.Forms.FolderBrowserDialog()
            ' Cancelling the dialog leaves Path as it was.
            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Path = dlg.SelectedPath
            End If
        End Using
    End Sub
    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub
End Class
