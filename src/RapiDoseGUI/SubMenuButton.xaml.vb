' Shows a menu button with an icon, a label and a background that changes while pressed, and
' re-raises the inner button's click as its own Click event. Mouse down sets a pressed brush, and
' mouse up puts back _savedBackground. The constructor fills _savedBackground by reading
' Background, whose getter supplies a default brush when none is set.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class SubMenuButton
    Private _savedBackground As Brush
    Public Event Click As EventHandler(Of RoutedEventArgs)
    Public Shared ReadOnly BmpSourceProperty As DependencyProperty = DependencyProperty.Register("BmpSource", GetType(Uri), GetType(SubMenuButton), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))
    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(SubMenuButton), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))
    Public Shared ReadOnly BackgroundProperty As DependencyProperty = DependencyProperty.Register("Background", GetType(Brush), GetType(SubMenuButton), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    Public Property Icon As Uri
        Get
            Return GetValue(BmpSourceProperty)
        End Get
        Set(value As Uri)
            SetValue(BmpSourceProperty, value)
        End Set
    End Property
    Public Property Label As String
        Get
            Return GetValue(LabelProperty)
        End Get
        Set(value As String)
            SetValue(LabelProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Hides the inherited Background; reading it while unset stores a default brush, so this
    ''' getter changes state.
    ''' </summary>
    Public Overloads Property Background As Brush
        Get
            If GetValue(BackgroundProperty) Is Nothing Then
                SetValue(BackgroundProperty, New SolidColorBrush(Color.FromArgb(&H55, &HB3, &HB3, &HB3)))

            End If

            Return CType(GetValue(BackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            _savedBackground = value
            SetValue(BackgroundProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' Only LayoutRoot gets this instance as DataContext, so bindings that a parent places on
        ' the control itself still see the parent's context.
        LayoutRoot.DataContext = Me

        _savedBackground = Background
    End Sub
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs) Handles Button.Click
        ' Subscribers receive the SubMenuButton as sender, not the inner Button.
        RaiseEvent Click(Me, e)

    End Sub

    ''' <summary>
    ''' Preview events tunnel down before the Button handles the press, so this fires even though
    ''' the Button marks the press handled.
    ''' </summary>
    Private Sub Button_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Button.PreviewMouseDown
        SetValue(BackgroundProperty, New SolidColorBrush(Color.FromArgb(&H37, &HE2, &H14, &H3A)))
    End Sub

    Private Sub Button_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Button.PreviewMouseUp
        If _savedBackground IsNot Nothing Then
            SetValue(BackgroundProperty, _savedBackground)
        End If
    End Sub
End Class
