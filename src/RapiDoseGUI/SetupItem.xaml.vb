' Builds one row of a settings form: a label, an optional info text and an input control whose
' value is bound to the My.Settings.ApplicationSettings entry named by BindingTag. The constructor
' makes the row its own DataContext. The Loaded handler then calls DoBinding, which looks up the
' entry and binds its Value to the property that fits the control's type. The InfoText setter
' keeps InfoTextVisibility in step with the text. Loaded runs that setter again because values set
' from markup or bindings skip it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

<Markup.ContentProperty("Info")>
Public Class SetupItem
    ''' <summary>
    ''' The row's description, written as the element's child in XAML (Content holds the control).
    ''' </summary>
    Public Property Info As Object
    ''' <summary>
    ''' Defaults to positive infinity; AffectsMeasure and AffectsArrange make any change lay the row
    ''' out again.
    ''' </summary>
    Public Shared ReadOnly ColumnLabelWidthProperty As DependencyProperty = _
        DependencyProperty.Register("ColumnLabelWidth", GetType(Double), GetType(SetupItem), _
        New FrameworkPropertyMetadata _
            (System.Double.PositiveInfinity, _
             FrameworkPropertyMetadataOptions.AffectsMeasure Or _
             FrameworkPropertyMetadataOptions.AffectsArrange))
    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(SetupItem))
    Public Shared ReadOnly InfoTextProperty As DependencyProperty = _
        DependencyProperty.Register("InfoText", GetType(String), GetType(SetupItem), _
        New FrameworkPropertyMetadata _
            ("", _
             FrameworkPropertyMetadataOptions.AffectsMeasure Or _
             FrameworkPropertyMetadataOptions.AffectsArrange))
    Public Shared ReadOnly ControlLabelProperty As DependencyProperty = _
            DependencyProperty.Register("ControlLabel", GetType(String), GetType(SetupItem), _
        New FrameworkPropertyMetadata _
            ("", _
             FrameworkPropertyMetadataOptions.AffectsMeasure Or _
             FrameworkPropertyMetadataOptions.AffectsArrange))
    ''' <summary>
    ''' Set only by the InfoText setter, never on its own; starts Visible.
    ''' </summary>
    Public Shared ReadOnly InfoTextVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("InfoTextVisibility", GetType(System.Windows.Visibility), GetType(SetupItem), _
            New FrameworkPropertyMetadata _
                (Visibility.Visible, _
                    FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                    FrameworkPropertyMetadataOptions.AffectsArrange))

    Public Property ColumnLabelWidth() As Double
        Get
            Return GetValue(ColumnLabelWidthProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(ColumnLabelWidthProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Key into My.Settings.ApplicationSettings, read only by DoBinding, so it must be set before
    ''' Loaded fires.
    ''' </summary>
    Private _bindingTag As String
    Public Property BindingTag() As String
        Get
            Return _bindingTag
        End Get
        Set(ByVal value As String)
            _bindingTag = value
        End Set
    End Property
    Public Property ControlLabel() As String
        Get
            Return GetValue(ControlLabelProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ControlLabelProperty, value)
        End Set
    End Property
    Public Property Label() As String
        Get
            Return GetValue(LabelProperty)
        End Get
        Set(ByVal value As String)
            SetValue(LabelProperty, value)
        End Set
    End Property
    Public Property InfoText() As String
        Get
            Return GetValue(InfoTextProperty)
        End Get
        Set(ByVal value As String)
            ' Whitespace-only text counts as empty: "  " trims to "" and collapses the info text,
            ' while " a " keeps it visible.
            If value.Trim() = "" Then
                SetValue(InfoTextVisibilityProperty, Visibility.Collapsed)
            Else
                SetValue(InfoTextVisibilityProperty, Visibility.Visible)
            End If
            SetValue(InfoTextProperty, value)
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
        ' Bindings in the row's markup that name no source resolve against this instance's
        ' properties.
        DataContext = Me
    End Sub
    Private Sub DoBinding()
        If Content Is Nothing Then Return
        If My.Settings.ApplicationSettings Is Nothing Then Return 'not initialized yet?

        Dim nBind As New Binding("Value")
        Try
            nBind.Source = My.Settings.ApplicationSettings.Item(_bindingTag)
        Catch ex As Exception
            Throw New Exception("BindingTag " & _bindingTag & " not supported.")
            'no binding with that tag
        End Try
        ' Types are compared exactly, so a control derived from one of these four reaches the last
        ' branch and throws.
        If Content.GetType() Is GetType(CheckBox) Then

            Content.SetBinding(ToggleButton.IsCheckedProperty, nBind)
        ElseIf Content.GetType() Is GetType(TextBox) Then

            Content.SetBinding(TextBox.TextProperty, nBind)
        ElseIf Content.GetType() Is GetType(ComboBox) Then

            Content.SetBinding(Selector.SelectedValueProperty, nBind)
        ElseIf Content.GetType() Is GetType(SetupSettingsPathChooser) Then

            Content.SetBinding(SetupSettingsPathChooser.PathProperty, nBind)
        Else
            Throw New Exception("Type for binding not implemented!")
        End If
    End Sub
    ''' <summary>
    ''' Runs on every Loaded event; SetBinding replaces an earlier binding on the same property, so
    ''' a repeated Loaded rebinds instead of stacking bindings.
    ''' </summary>
    Private Sub SetupItem_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        DoBinding()
        ' Values given to InfoText in markup or through a binding go straight to the dependency
        ' property and skip the setter, so this reassignment is what computes InfoTextVisibility.
        InfoText = GetValue(InfoTextProperty) 'trigger visibility change
    End Sub
End Class
