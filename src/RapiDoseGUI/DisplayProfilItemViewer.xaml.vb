' Shows one labelled value with its unit as a tile whose font sizes follow the tile's size, and
' keeps the fonts of all loaded tiles in step. On each resize the tile derives label and value
' font sizes from its height, then shrinks them in steps until the measured text fits. The results
' go into shared maxima. Lowering a maximum raises a shared event, and every loaded tile shrinks
' its own text to match, so the tiles end at the smallest size any of them needed. The maxima are
' cleared when the profile changes or when the parent of the last loaded tile grows or shrinks
' markedly.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media



''' <summary>
''' implementationsdatum: 10.07.2012
''' </summary>
Partial Public Class DisplayProfilItemViewer
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' These events are shared, so one tile's shrinking reaches every other loaded tile; they are
    ''' raised only from the MaxLabelTextSize and MaxValueTextSize setters.
    ''' </summary>
    Private Shared Event MaxLabelTextSizeDecreased(ByVal NewSize As Double)
    Private Shared Event MaxValueTextSizeDecreased(ByVal NewSize As Double)
    ''' <summary>
    ''' This field is shared across all tiles; each Loaded overwrites it with that tile's parent, so
    ''' its SizeChanged handler watches the parent of the tile loaded last.
    ''' </summary>
    Private Shared WithEvents _parentElement As FrameworkElement


    Public Shared LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(DisplayProfilItemViewer))
    Public ReadOnly Property ForegroundLabel As SolidColorBrush
        Get
            ' Fügen Sie Ihren Code zum Abrufen des abhängigen Eigenschaftswerts hinzu.
            Return GetForegroundLabel()
        End Get
    End Property

    ''' <summary>
    ''' Builds the brush from Foreground's colour with alpha 200 of 255, a slightly faded label
    ''' colour. The Static local belongs to the instance and is set on the first call only, so later
    ''' changes to Foreground don't reach it; Foreground must be a SolidColorBrush for the cast.
    ''' </summary>
    Private Function GetForegroundLabel() As SolidColorBrush
        Dim foregroundBrush As SolidColorBrush = CType(Foreground, SolidColorBrush)
        Static ForegroundLabelTemp As SolidColorBrush = New SolidColorBrush(Color.FromArgb(200, foregroundBrush.Color.R, foregroundBrush.Color.G, foregroundBrush.Color.B))
        Return ForegroundLabelTemp
    End Function

    ''' <summary>
    ''' Positive infinity means no limit yet, so the first tile to finish sizing sets the limit.
    ''' </summary>
    Private Shared _maxLabelTextSize As Double = Double.PositiveInfinity
    Private Shared Property MaxLabelTextSize As Double
        Get
            Return _maxLabelTextSize
        End Get
        Set(value As Double)
            ' Only a drop of more than 0.001 is stored and announced, so equal or larger sizes
            ' leave the limit alone and raise no event; for example, 20 to 18 fires, while 18 to
            ' 18 or 18 to 24 does not.
            If _maxLabelTextSize > value + 0.001 Then
                _maxLabelTextSize = value
                RaiseEvent MaxLabelTextSizeDecreased(_maxLabelTextSize)
            End If
        End Set
    End Property
    Private Shared _maxValueTextSize As Double = Double.PositiveInfinity
    Private Shared Property MaxValueTextSize As Double
        Get
            Return _maxValueTextSize
        End Get
        Set(value As Double)
            If _maxValueTextSize > value + 0.001 Then
                _maxValueTextSize = value
                RaiseEvent MaxValueTextSizeDecreased(_maxValueTextSize)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the fields directly, bypassing the setters, so no event fires and tiles keep their
    ''' current fonts until their next sizing pass, which may then grow them.
    ''' </summary>
    Private Shared Sub ResetMaxTextSize()
        _maxLabelTextSize = Double.PositiveInfinity
        _maxValueTextSize = Double.PositiveInfinity
    End Sub
    ''' <summary>
    ''' Callers use this to clear the shared limits when the set of shown values changes, so fonts
    ''' may grow again.
    ''' </summary>
    Public Shared Sub DisplayProfileChanged()
        ResetMaxTextSize()
    End Sub

    Public Property Label As String
        Get
            ' Fügen Sie Ihren Code zum Abrufen des abhängigen Eigenschaftswerts hinzu.
            Return CStr(GetValue(LabelProperty))
        End Get
        Set(value As String)
            ' Fügen Sie Ihren Code zum Festlegen des abhängigen Eigenschaftswerts hinzu.
            SetValue(LabelProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Keeps the raw text in _value and pushes it to ValueProperty through SetTheValue, which may
    ''' show a placeholder instead.
    ''' </summary>
    Public WriteOnly Property Value As String
        Set(value As String)
            _value = value
            SetTheValue()
        End Set
    End Property
    Public Shared ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(String), GetType(DisplayProfilItemViewer))
    Private _value As String

    Public Shared UnitProperty As DependencyProperty = DependencyProperty.Register("Unit", GetType(String), GetType(DisplayProfilItemViewer))
    Public WriteOnly Property Unit As String
        Set(value As String)
            _unit = value
            SetTheUnit()
        End Set
    End Property
    Private _unit As String
    ''' <summary>
    ''' Refreshes the displayed value and unit only when the flag differs from its last setting;
    ''' IsActive below works the same way.
    ''' </summary>
    Public WriteOnly Property IsValid As Boolean
        Set(value As Boolean)
            _isValid = value
            If _isValid <> _isValidOld Then
                SetTheValue()
                SetTheUnit()
            End If
            _isValidOld = value
        End Set
    End Property
    Private _isValid As Boolean = True
    Private _isValidOld As Boolean = True
    Public WriteOnly Property IsActive As Boolean
        Set(value As Boolean)
            _isActive = value
            If _isActive <> _isActiveOld Then
                SetTheValue()
                SetTheUnit()
            End If
            _isActiveOld = value
        End Set
    End Property
    Private _isActive As Boolean = True
    Private _isActiveOld As Boolean = True

    ''' <summary>
    ''' Inactive or invalid items show "n. a." in place of the stored value; _value is kept, so it
    ''' reappears once both flags are true again.
    ''' </summary>
    Private Sub SetTheValue()
        If Not _isActive Then
            SetValue(ValueProperty, "n. a.")
        ElseIf Not _isValid Then
            SetValue(ValueProperty, "n. a.")
        Else
            SetValue(ValueProperty, _value)
        End If
    End Sub

    ''' <summary>
    ''' Hides the unit whenever the value shows the placeholder.
    ''' </summary>
    Private Sub SetTheUnit()
        If Not _isActive Then
            SetValue(UnitProperty, "")
        ElseIf Not _isValid Then
            SetValue(UnitProperty, "")
        Else
            SetValue(UnitProperty, _unit)
        End If
    End Sub

    ''' <summary>
    ''' Making the control its own DataContext lets bindings inside LayoutRoot read Label, Value,
    ''' Unit and ForegroundLabel from it.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie nach dem Aufruf von InitializeComponent Initialisierungen hinzu.
        LayoutRoot.DataContext = Me
    End Sub

    Private Sub DisplayProfilItemViewer_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The cast requires the parent to be a FrameworkElement; storing it moves the shared
        ' resize watch to this tile's parent.
        _parentElement = CType(Parent, FrameworkElement)
        ' Handles attaches each tile when it is built; Unloaded detaches it, so a tile shown again
        ' attaches here, once.
        RemoveHandler MaxLabelTextSizeDecreased, AddressOf MaxLabelTextSizeChanged
        RemoveHandler MaxValueTextSizeDecreased, AddressOf MaxValueTextSizeChanged
        AddHandler MaxLabelTextSizeDecreased, AddressOf MaxLabelTextSizeChanged
        AddHandler MaxValueTextSizeDecreased, AddressOf MaxValueTextSizeChanged
    End Sub

    Private Sub DisplayProfilItemViewer_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler MaxLabelTextSizeDecreased, AddressOf MaxLabelTextSizeChanged
        RemoveHandler MaxValueTextSizeDecreased, AddressOf MaxValueTextSizeChanged
    End Sub

    ''' <summary>
    ''' Recomputes both font sizes from the available height, then hands over to the shrink passes
    ''' when text overflows the width or height; does nothing while LayoutRoot has no height yet.
    ''' </summary>
    Private Sub DisplayProfilItemViewer_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        If LayoutRoot.ActualHeight > 0 Then
            Dim heightMainGrid As Double = LayoutRoot.ActualHeight - LayoutRoot.Margin.Top - LayoutRoot.Margin.Bottom - MainGrid.Margin.Top - MainGrid.Margin.Bottom
            ' Width falls back to 10 when LayoutRoot is 5 or narrower, so the overflow checks
            ' never compare against a zero or negative width.
            Dim widthMainGrid As Double = CType(IIf(LayoutRoot.ActualWidth > 5, LayoutRoot.ActualWidth - LayoutRoot.Margin.Left - LayoutRoot.Margin.Right - MainGrid.Margin.Left - MainGrid.Margin.Right, 10), Double)
            Const factorLabelToValueInGrid As Integer = 3
            ' With factor 3 the label gets a fifth of the height and the value three quarters
            ' minus 10; for a height of 100 that is 20 and 65. Results that would round to 0
            ' fall back to 5.
            Dim textsizeCandidate As Double = heightMainGrid / (factorLabelToValueInGrid + 2)
            ' CInt rounds the candidate to a whole font size.
            TextBlockLabel.FontSize = CType(IIf(textsizeCandidate > 0.5, CInt(textsizeCandidate), 5), Double)
            textsizeCandidate = heightMainGrid / (factorLabelToValueInGrid + 1) * factorLabelToValueInGrid - 10
            TextBlockValue.FontSize = CType(IIf(textsizeCandidate > 0.5, CInt(textsizeCandidate), 5), Double)

            With TextBlockValue
                ' The value width is checked first, then the label width, then their combined
                ' height. Each overflow runs the matching shrink pass, and that pass also clamps
                ' fonts to the shared limits and updates them.
                If GetNewText(.FontSize, .Text).Width - .Margin.Left - .Margin.Right - .Padding.Left - .Padding.Right > widthMainGrid Then
                    TextBlockValue_SizeChanged(Me, Nothing)
                End If
            End With
            With TextBlockLabel
                If GetNewText(.FontSize, .Text).Width - .Margin.Left - .Margin.Right - .Padding.Left - .Padding.Right > widthMainGrid Then
                    TextBlockLabel_SizeChanged(Me, Nothing)
                End If
            End With
            With TextBlockValue
                If GetNewText(.FontSize, .Text).Height - .Margin.Top - .Margin.Bottom - .Padding.Bottom - .Padding.Top + GetNewText(TextBlockLabel.FontSize, TextBlockLabel.Text).Height - TextBlockLabel.Margin.Top - TextBlockLabel.Margin.Bottom - TextBlockLabel.Padding.Bottom - TextBlockLabel.Padding.Top > heightMainGrid Then
                    TextBlockValue_SizeChanged(Me, Nothing)
                End If
            End With
        End If
    End Sub
    Private Sub TextBlockValue_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles TextBlockValue.SizeChanged
        If LayoutRoot.ActualWidth > 0 Then
            ' Keeps shrinking while the value is wider than MainGrid minus margins, or while value
            ' and label together are taller than LayoutRoot's inner height.
            While GetNewText(TextBlockValue.FontSize, TextBlockValue.Text).Width > MainGrid.ActualWidth - MainGrid.Margin.Left - MainGrid.Margin.Right - TextBlockValue.Margin.Left - TextBlockValue.Margin.Right Or GetNewText(TextBlockValue.FontSize, TextBlockValue.Text).Height - TextBlockValue.Margin.Top - TextBlockValue.Margin.Bottom - TextBlockValue.Padding.Bottom - TextBlockValue.Padding.Top + GetNewText(TextBlockLabel.FontSize, TextBlockLabel.Text).Height - TextBlockLabel.Margin.Top - TextBlockLabel.Margin.Bottom - TextBlockLabel.Padding.Bottom - TextBlockLabel.Padding.Top > LayoutRoot.ActualHeight - LayoutRoot.Margin.Top - LayoutRoot.Margin.Bottom - MainGrid.Margin.Top - MainGrid.Margin.Bottom
                Dim factor As Double
                ' Steps shrink faster at large sizes: from 40 the sizes go 35, 30, 28, 26 … 12,
                ' 10, 9 … 1, and a step that would reach 0 ends the loop instead.
                If TextBlockValue.FontSize > 30 Then
                    factor = 5
                ElseIf TextBlockValue.FontSize > 10 Then
                    factor = 2
                Else
                    factor = 1
                End If
                Dim newSize As Double = TextBlockValue.FontSize - factor
                If newSize > 0 Then
                    TextBlockValue.FontSize = CInt(newSize)
                Else
                    Exit While
                End If
            End While
            ' Clamps both fonts to the shared limits, then publishes this tile's sizes. Because
            ' the setters keep only smaller values, a tile that needs less space lowers the limit
            ' for all tiles, and a roomier tile is pulled down to it.
            If TextBlockValue.FontSize > MaxValueTextSize Then
                TextBlockValue.FontSize = CInt(MaxValueTextSize)
            End If
            MaxValueTextSize = CInt(TextBlockValue.FontSize)
            If TextBlockLabel.FontSize > MaxLabelTextSize Then
                TextBlockLabel.FontSize = CInt(MaxLabelTextSize)
            End If
            MaxLabelTextSize = CInt(TextBlockLabel.FontSize)
        End If
    End Sub

    Private Sub TextBlockLabel_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles TextBlockLabel.SizeChanged
        If LayoutRoot.ActualWidth > 0 Then
            ' The label shrinks only for width, 5 points a step; for example, 20 goes to 15, 10
            ' and 5, then stops because 0 is not allowed.
            While GetNewText(TextBlockLabel.FontSize, TextBlockLabel.Text).Width > MainGrid.ActualWidth - MainGrid.Margin.Left - MainGrid.Margin.Right - TextBlockLabel.Margin.Left - TextBlockLabel.Margin.Right
                Dim newSize As Double = TextBlockLabel.FontSize - 5
                If newSize > 0 Then
                    TextBlockLabel.FontSize = CInt(newSize)
                Else
                    Exit While
                End If
            End While
            ' Same clamp-and-publish step as in the value pass, so the label limit stays shared.
            If TextBlockLabel.FontSize > MaxLabelTextSize Then
                TextBlockLabel.FontSize = CInt(MaxLabelTextSize)
            End If
            MaxLabelTextSize = CInt(TextBlockLabel.FontSize)
        End If
    End Sub

    ''' <summary>
    ''' Only ever lowers this tile's font; the infinity check keeps CInt from receiving an unbounded
    ''' value, which it cannot convert.
    ''' </summary>
    Private Sub MaxLabelTextSizeChanged(ByVal newSize As Double) Handles Me.MaxLabelTextSizeDecreased
        If TextBlockLabel.FontSize > newSize And newSize < Double.PositiveInfinity Then
            TextBlockLabel.FontSize = CInt(newSize)
        End If
    End Sub

    Private Sub MaxValueTextSizeChanged(ByVal newSize As Double) Handles Me.MaxValueTextSizeDecreased
        If TextBlockValue.FontSize > newSize And newSize < Double.PositiveInfinity Then
            TextBlockValue.FontSize = CInt(newSize)
        End If
    End Sub

    ''' <summary>
    ''' Measures text with a Calibri typeface in the current culture. Blank text is measured as "0",
    ''' so an empty tile still gets a real width and height.
    ''' </summary>
    Private Function GetNewText(ByVal FontSize As Double, ByVal Text As String) As FormattedText
        If Text.Trim = "" Then
            Text = "0"
        End If
        Return New FormattedText(Text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Calibri"), FontSize, Brushes.Black)
    End Function

    ''' <summary>
    ''' Starts at zero size, so the first parent resize always clears the limits.
    ''' </summary>
    Private Shared _oldParentSize As New Size
    Private Shared Sub _parentElement_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles _parentElement.SizeChanged
        ' Clears the limits when the parent grows past its last recorded size in either direction,
        ' or shrinks by more than 30 in one step; for example, 400 wide to 380 keeps them, while
        ' 400 to 360 clears them.
        If e.NewSize.Width > _oldParentSize.Width Or e.NewSize.Height > _oldParentSize.Height Or (e.PreviousSize.Height > e.NewSize.Height + 30 Or e.PreviousSize.Width > e.NewSize.Width + 30) Then
            ResetMaxTextSize()
        End If
        _oldParentSize = e.NewSize
    End Sub

End Class
