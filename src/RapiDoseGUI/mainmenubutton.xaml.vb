' Defines a radio button used as a main-menu entry that carries an icon URI and shows black text
' when checked and light grey text when unchecked.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows

Public Class MainMenuButton
    Inherits RadioButton
    ''' <summary>
    ''' Registered under the name BitmapSource while its CLR wrapper is called Icon; it defaults to
    ''' Nothing, and a new value triggers new measure and arrange passes.
    ''' </summary>
    Public Shared ReadOnly BitmapSourceProperty As DependencyProperty = DependencyProperty.Register("BitmapSource", _
        GetType(Uri), GetType(MainMenuButton), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange))

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Property Icon() As Uri
        Get
            Return GetValue(BitmapSourceProperty)
        End Get
        Set(ByVal value As Uri)
            SetValue(BitmapSourceProperty, value)
        End Set
    End Property
    Private Sub OnIsChecked() Handles Me.Checked
        Me.Foreground = Media.Brushes.Black
    End Sub
    Private Sub OnIsUnchecked() Handles Me.Unchecked
        Me.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(238, 238, 238))
    End Sub
End Class
