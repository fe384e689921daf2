' Works as the same settings row as SetupItem, but without the Info property or content attribute,
' so a child element written in XAML goes to Content and becomes the control that DoBinding binds.
' On Loaded it binds the Value of the My.Settings.ApplicationSettings entry named by BindingTag to
' that control's value property. It then pushes InfoText back through its setter to set
' InfoTextVisibility. A bad tag throws ArgumentException, and an unsupported control type throws
' NotImplementedException.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

Public Class SetupItemSimple
    ''' <summary>
    ''' Starts at positive infinity; a change triggers measure and arrange.
    ''' </summary>
    Public Shared ReadOnly ColumnLabelWidthProperty As DependencyProperty = _
        DependencyProperty.Register("ColumnLabelWidth", GetType(Double), GetType(SetupItemSimple), _
        New FrameworkPropertyMetadata _
            (System.Double.PositiveInfinity, _
             FrameworkPropertyMetadataOptions.AffectsMeasure Or _
             FrameworkPropertyMetadataOptions.AffectsArrange))
    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(SetupItemSimple))
    Public Shared ReadOnly InfoTextProperty As DependencyProperty = _
        DependencyProperty.Register("InfoText", GetType(String), GetType(SetupItemSimple), _
        New FrameworkPropertyMetadata _
            ("", _
             FrameworkPropertyMetadataOptions.AffectsMeasure Or _
             FrameworkPropertyMetadataOptions.AffectsArrange))
    Public Shared ReadOnly ControlLabelProperty As DependencyProperty = _
            DependencyProperty.Register("ControlLabel", GetType(String), GetType(SetupItemSimple), _
        New FrameworkPropertyMetadata _
            ("", _
             FrameworkPropertyMetadataOptions.AffectsMeasure Or _
             FrameworkPropertyMetadataOptions.AffectsArrange))
    ''' <summary>
    ''' Kept in step with InfoText by its setter: Collapsed when the text is blank.
    ''' </summary>
    Public Shared ReadOnly InfoTextVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("InfoTextVisibility", GetType(Visibility), GetType(SetupItemSimple), _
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
    ''' Must be set before Loaded, because DoBinding reads it only then.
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
            ' Blank means empty after trimming: " " collapses the info line, while "x" shows it.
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
        ' Makes this instance the default source for bindings in its markup.
        DataContext = Me
    End Sub
    Private Sub DoBinding()
        ' Returns without binding when no control is set or the settings collection is not there
        ' yet, and the row stays unbound until the next Loaded.
        If Content Is Nothing Then Return
        If My.Settings.ApplicationSettings Is Nothing Then Return 'not initialized yet?

        Dim nBind As New Binding("Value")
        Try
            ' Any exception from the lookup becomes an ArgumentException naming the tag.
            nBind.Source = My.Settings.ApplicationSettings.Item(_bindingTag)
        Catch ex As Exception
            Throw New ArgumentException("BindingTag " & _bindingTag & " not supported.")
            'no binding with that tag
        End Try
        ' Exact type match: a control derived from one of these four reaches the Else branch and
        ' throws NotImplementedException.
        If Content.GetType() Is GetType(CheckBox) Then

            Content.SetBinding(ToggleButton.IsCheckedProperty, nBind)
        ElseIf Content.GetType() Is GetType(TextBox) Then

            Content.SetBinding(TextBox.TextProperty, nBind)
        ElseIf Content.GetType() Is GetType(ComboBox) Then

            Content.SetBinding(Selector.SelectedValueProperty, nBind)
        ElseIf Content.GetType() Is GetType(SetupSettingsPathChooser) Then

            Content.SetBinding(SetupSettingsPathChooser.PathProperty, nBind)
        Else
            Throw New NotImplementedException("Type for binding not implemented!")
        End If
    End Sub
    ''' <summary>
    ''' Loaded can fire again when the row is added to the tree once more; each time the binding is
    ''' rebuilt and replaces the previous one.
    ''' </summary>
    Private Sub SetupItem_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        DoBinding()
        ' Markup and bindings set InfoTextProperty directly and skip the setter, so this
        ' reassignment is what applies the blank-text visibility rule.
        InfoText = GetValue(InfoTextProperty) 'trigger visibility change
    End Sub
End Class
