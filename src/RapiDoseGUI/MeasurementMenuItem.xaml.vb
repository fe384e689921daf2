Imports System.Windows.Controls
Imports System.Windows

''' <summary>
''' A menu item that adds a Description string, kept in a dependency property so WPF can bind and
''' style it like the built-in properties.
''' </summary>
Public Class MeasurementMenuItem
    Inherits MenuItem
    ''' <summary>
    ''' Defaults to Nothing. A change triggers re-measure and re-arrange.
    ''' </summary>
    Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", _
        GetType(String), GetType(MeasurementMenuItem), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange))

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Property Description() As String
        Get
            ' GetValue returns Object. The conversion to String holds because the property is
            ' registered with type String, so the value is a string or Nothing.
            Return GetValue(DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DescriptionProperty, value)
        End Set
    End Property
End Class
