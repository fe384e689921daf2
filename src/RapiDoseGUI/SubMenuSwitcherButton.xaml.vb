#Region " Imports definitions "
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.Windows
#End Region

#Region " Namespace RapidoseGUI "
#End Region

#Region " Class SubMenuSwitcherButton "
''' -----------------------------------------------------------------------------
''' <summary>The class SubMenuSwitcherButton is used as button to switch through 
''' the the items of sub-menues in the left user interace navigation area.</summary>
''' <remarks>The class inherits from Windows.Controls.UserControl.</remarks>
''' -----------------------------------------------------------------------------
'''   22.04.2011    Created
''' -----------------------------------------------------------------------------
Partial Public Class SubMenuSwitcherButton
    Inherits System.Windows.Controls.UserControl
#End Region

#Region " Members "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Stores the user control background brush, used to highlight the 
    ''' layout root border of this user control.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   25.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private _savedBackground As System.Windows.Media.Brush

    ''' -----------------------------------------------------------------------------
    ''' <summary>A OuterGlowBitmapEffect, used to highlight buttons.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   26.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private _outerGlow As OuterGlowBitmapEffect = New OuterGlowBitmapEffect With {.GlowColor = System.Windows.Media.Colors.White, .GlowSize = 10}

    ''' <summary>The graphic of the button up.</summary>
    Public Shared ReadOnly BmpSourceUpProperty As System.Windows.DependencyProperty = DependencyProperty.Register("BmpSourceUp", GetType(System.Uri), GetType(SubMenuSwitcherButton), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    ''' <summary>The graphic of the button down.</summary>
    Public Shared ReadOnly BmpSourceDownProperty As System.Windows.DependencyProperty = DependencyProperty.Register("BmpSourceDown", GetType(System.Uri), GetType(SubMenuSwitcherButton), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    ''' <summary>The label of the button.</summary>
    Public Shared ReadOnly LabelProperty As System.Windows.DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(SubMenuSwitcherButton), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))
#End Region

#Region " Events "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Occures if user press the button up.</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   02.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Event ClickUp(ByVal sender As Object, ByVal e As SwitcherButtonRoutedEventArgs)

    ''' -----------------------------------------------------------------------------
    ''' <summary>Occures if user press the button down .</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   02.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Event ClickDown(ByVal sender As Object, ByVal e As SwitcherButtonRoutedEventArgs)
#End Region

#Region " Properties "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Set.Sets the graphic of the button up.</summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   02.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Sub IconUp(ByVal value As System.Uri)
        ' A method rather than a property setter. The Image in ButtonUp binds BmpSourceUp
        ' through mainStack's DataContext, which the constructor sets to this control.
        Me.SetValue(BmpSourceUpProperty, value)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Set.Sets the graphic of the button down.</summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   02.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Sub IconDown(ByVal value As System.Uri)
        ' Bound by the Image in ButtonDown in the same way as IconUp.
        Me.SetValue(BmpSourceDownProperty, value)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Get/Set. Sets of gets the label.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   02.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Property Label() As String
        Get
            ' Nothing until a label is set, since the registered default is Nothing.
            Return CType(GetValue(LabelProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LabelProperty, value)
        End Set
    End Property
#End Region

#Region " Construcors "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Creates a new instance of SubMenuSwitcherButton.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   02.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Public Sub New()
        'Initialization
        InitializeComponent()
        'Set my Data context
        mainStack.DataContext = Me
        'Save first background
        _savedBackground = LayoutRoot.Background
    End Sub
#End Region

#Region " Button handling "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Presses and releases the down button and fire the ClickDown event.</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   05.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private Sub ButtonDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonDown.Click
        'Press Butto
        PressButton(TryCast(sender, RepeatButton))
        ' The highlight is applied before the event is raised and removed after it, so it
        ' stays visible while the handlers run. ButtonDown is a RepeatButton, so while it is
        ' held this whole sequence repeats, including the 100 ms sleep.
        RaiseEvent ClickDown(Me, New SwitcherButtonRoutedEventArgs(SwitcherButtonRoutedEventArgs.ActionEnum.down, e))
        ReleaseButton(TryCast(sender, RepeatButton))
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Presses and releases the up button and fire the ClickUp event.</summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   05.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private Sub ButtonUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonUp.Click
        'Press Butto
        PressButton(TryCast(sender, RepeatButton))
        ' Same order as ButtonDown_Click: press, raise, release.
        RaiseEvent ClickUp(Me, New SwitcherButtonRoutedEventArgs(SwitcherButtonRoutedEventArgs.ActionEnum.up, e))
        ReleaseButton(TryCast(sender, RepeatButton))
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Changes the background of the button to a highlight color and lets 
    ''' the pressed button glow.</summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   05.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private Sub PressButton(ByVal sender As RepeatButton)
        ' Alpha 55 of 255 makes this brush about 22 % opaque, so what lies behind LayoutRoot
        ' still shows through. It replaces the saved background until ReleaseButton runs.
        LayoutRoot.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(55, 226, 20, 58))
        ' One shared effect instance is used for both buttons.
        sender.BitmapEffect = _outerGlow
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>Restores the origial background of the button.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    '''   05.05.2011	    Created
    ''' -----------------------------------------------------------------------------
    Private Sub ReleaseButton(ByVal sender As RepeatButton)
        ' Lets pending render work run before the UI thread is blocked. Input and repeat
        ' clicks have a lower priority and wait until this handler has returned.
        Me.Dispatcher.Invoke(DispatcherPriority.Render, New Action(AddressOf RenderPending))
        ' Blocks the UI thread so the highlight stays visible; every click costs at least 100
        ' ms.
        Thread.Sleep(100)
        ' _savedBackground was captured in the constructor from the XAML background. If it is
        ' Nothing, the highlight brush remains.
        If _savedBackground IsNot Nothing Then
            LayoutRoot.Background = _savedBackground
        End If
        sender.BitmapEffect = Nothing

    End Sub

    ''' <summary>Empty callback queued at render priority by ReleaseButton.</summary>
    Private Sub RenderPending()
    End Sub
#End Region

#Region " Event arguments "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Routed event arguments telling which of the switcher buttons was 
    ''' pressed.</summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Class SwitcherButtonRoutedEventArgs
        Inherits System.Windows.RoutedEventArgs

        ''' <summary>The pressed button.</summary>
        Private _action As ActionEnum

        ''' <summary>Gets the pressed button.</summary>
        Public ReadOnly Property Action() As ActionEnum
            Get
                Return _action
            End Get
        End Property

        ''' <summary>Creates new event arguments for the given button.</summary>
        Public Sub New(ByVal Action As ActionEnum)
            _action = Action
        End Sub

        ''' <summary>Creates new event arguments for the given button, taking over the 
        ''' routing information of the original event.</summary>
        Public Sub New(ByVal Action As ActionEnum, ByVal e As System.Windows.RoutedEventArgs)
            ' The base constructor sets Source to OriginalSource; Source is overwritten below
            ' so the original event's Source and OriginalSource both stay distinct.
            MyBase.New(e.RoutedEvent, e.OriginalSource)
            ' Copying Handled keeps the handled state of the original click.
            Handled = e.Handled
            RoutedEvent = e.RoutedEvent
            Source = e.Source
            _action = Action
        End Sub

        ''' <summary>The switcher buttons.</summary>
        Public Enum ActionEnum As Integer
            up = 0
            down = 1
        End Enum
    End Class
#End Region

End Class
