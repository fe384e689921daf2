' Main application window that hosts either the Measurement page, in one of its profile, wave or
' list views, or the Setup page inside MainContentFrame. Both pages are created once in the
' constructor and reused, and radio buttons, routed commands and the page's ViewChanged event are
' kept in step. On load the window restores its saved geometry, adds a "move to primary screen"
' entry to the system menu, hooks WndProc to handle that entry and to block screen saver or
' monitor power-off while a multimeter is online, and offers to open or delete autosaved sessions.
' On closing it stores its geometry and guards against losing an unsaved session. Once closed it
' resets some settings, disposes the engine and the licence, then kills its own process.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Shapes
Imports System
Imports System.Drawing
Imports RapiDoseFoundation

Class MainWindow
    ''' <summary>
    ''' WithEvents is needed so that _measurementPage_ViewChanged can use a Handles clause.
    ''' </summary>
    Private WithEvents _measurementPage As Measurement
    ''' <summary>
    ''' Set at the end of the constructor so the Shared MoveWindowToPrimaryScreen can reach the
    ''' instance; until then that method does nothing.
    ''' </summary>
    Private Shared theMainWindow As MainWindow
    Private _setupPage As Setup
    ''' <summary>
    ''' Filled in MainWindow_Loaded; it stays Nothing when no system menu is available.
    ''' </summary>
    Private _systemMenu As SystemMenu = Nothing

    'Define constants for additions to system menu
    Private Const m_AboutID As Integer = &H100
    ''' <summary>
    ''' Command ID of the inserted system menu item; WndProc compares wParam against it exactly,
    ''' without masking.
    ''' </summary>
    Private Const m_ResetID As Integer = &H101

    'Define constants for system commands
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SC_SCREENSAVE As Integer = &HF140
    Private Const SC_MONITORPOWER As Integer = &HF170
    ''' <summary>
    ''' The system uses the low four bits of a WM_SYSCOMMAND wParam internally, so they are masked
    ''' off before comparing with SC_ values; for example &amp;HF172 And &amp;HFFF0 gives
    ''' &amp;HF170, SC_MONITORPOWER.
    ''' </summary>
    Private Const lowOrderMask As Integer = &HFFF0


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Constructor (build)
    ''' </summary>
    ''' <remarks></remarks>
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub New()
        ' This call is required by the designer.
        Try
            InitializeComponent()
        Catch ex As Exception
            ' Construction continues after this message, so the rest of the constructor still
            ' runs.
            MsgBox("An exception occoured while starting the application:" & Chr(13) & Chr(10) & ex.Message)
        End Try

        ' Add any initialization after the InitializeComponent() call.

        'Add the different views (pages) of the application to the MainContentFrame
        _measurementPage = New Measurement(Measurement.ViewsEnum.ProfileView, Me)
        ' Setup receives the same Measurement instance, so both pages work on one shared
        ' measurement state.
        _setupPage = New Setup(_measurementPage)

        'Add the command bindings
        Me.CommandBindings.Add(commandSwitchCurrentViewNext)
        ' The command binding fields are set by their initializers before this constructor body
        ' runs, so none of them is Nothing here.
        Me.CommandBindings.Add(commandSwitchCurrentViewPrevious)
        Me.CommandBindings.Add(commandSwitchCurrentViewToMeasure)
        Me.CommandBindings.Add(commandSwitchCurrentViewToWave)
        Me.CommandBindings.Add(commandSwitchCurrentViewToTable)
        Me.CommandBindings.Add(commandSwitchCurrentViewToSetup)
        Me.CommandBindings.Add(commandSwitchCurrentViewToInfo)

        'Show the measurementpage as default
        Me.RadioButtonMeasure.IsChecked = True

        ' Setting IsChecked above raises Checked, and MainMenuRadioButtonsCheckedChanged then puts
        ' the Measurement page into the frame in ProfileView. This is why _measurementPage must
        ' already exist at that point.
        theMainWindow = Me
    End Sub


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Readonly property for direct access to the Measurement page
    ''' </summary>
    ''' <remarks></remarks>
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property MeasurementPage() As Measurement
        Get
            Return _measurementPage
        End Get
    End Property


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Readonly property for direct access to the Setup page
    ''' </summary>
    ''' <remarks></remarks>
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property SetupPage() As Setup
        Get
            Return _setupPage
        End Get
    End Property


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' RadioButton Checked event handler. The event is raised when the RadioButton is pressed.
    ''' </summary>
    ''' <remarks></remarks>
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub MainMenuRadioButtonsCheckedChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioButtonMeasure.Checked, RadioButtonWave.Checked, RadioButtonList.Checked, RadioButtonSetup.Checked
        ' Buttons are matched by Name rather than by reference. Each measurement case sets View
        ' before it assigns the frame content.
        Select Case CType(sender, RadioButton).Name
            Case RadioButtonWave.Name
                _measurementPage.View = Measurement.ViewsEnum.WaveView
                MainContentFrame.Content = _measurementPage
            Case RadioButtonList.Name
                _measurementPage.View = Measurement.ViewsEnum.ListView
                MainContentFrame.Content = _measurementPage
            Case RadioButtonMeasure.Name
                _measurementPage.View = Measurement.ViewsEnum.ProfileView
                MainContentFrame.Content = _measurementPage
            ' Switching to Setup leaves the Measurement page's current view unchanged, so going
            ' back restores it only through the radio buttons or commands that set View again.
            Case RadioButtonSetup.Name
                MainContentFrame.Content = _setupPage
            Case Else
                ' Only the four buttons in the Handles clause reach this method, so this branch
                ' catches a button that is wired up here but has no case.
                Throw New Exception("Unhandled main menu radio button used")
        End Select
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' View changed event handler, called when the view is changed outside the main menu.
    ''' </summary>
    ''' <remarks>Synchronizes the main menu radio buttons.</remarks>
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub _measurementPage_ViewChanged(ByVal sender As Object, ByVal view As Measurement.ViewsEnum) Handles _measurementPage.ViewChanged
        ' Any other view value leaves the radio buttons unchanged. If the Measurement button is
        ' already checked, WPF raises no new Checked event, so this does not loop back into
        ' MainMenuRadioButtonsCheckedChanged.
        Select Case view
            Case Measurement.ViewsEnum.ProfileView
                RadioButtonMeasure.IsChecked = True
            Case Measurement.ViewsEnum.WaveView
                RadioButtonWave.IsChecked = True
            Case Measurement.ViewsEnum.ListView
                RadioButtonList.IsChecked = True
        End Select
    End Sub

    Private Sub ButtonClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonClose.Click
        Close()
    End Sub

    Private Sub ButtonInfo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonInfo.Click
        ' Executes the same command that keyboard and menu input use, so the About dialog is
        ' opened only in commandSwitchCurrentViewToInfo_Executed.
        commandSwitchCurrentViewToInfo.Command.Execute(Nothing)
    End Sub

    Private Sub ButtonMinimize_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonMinimize.Click
        ' The minimize button is visible only while maximized (see MainWindow_SizeChanged).
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub MainWindow_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' These two settings are reset on every exit, so the next start always begins with
        ' raw-data saving off and normal trigger sensitivity.
        My.Settings.ApplicationSettings("Measurement_SaveRawData").Value = False
        ' Stored as the enum's name text.
        My.Settings.ApplicationSettings("Measure_TriggerSensitivity").Value = MultiMeterConnector.TriggerSensitivity.Normal.ToString()
        My.Settings.Save()
        ' Each link of the chain is checked, because the connector or engine may never have been
        ' created.
        If Not _measurementPage Is Nothing AndAlso Not _measurementPage.MeasurementConnector Is Nothing AndAlso Not _measurementPage.MeasurementConnector.Engine Is Nothing Then
            _measurementPage.MeasurementConnector.Engine.Dispose()
        End If
        ' Disposing the licences saves the deleted licences and the known meters.
        If Not Measurement.License Is Nothing Then Measurement.License.Dispose()
        ' Ends the process at once, without the normal application shutdown. Every save and
        ' dispose that must happen has to come before this line.
        System.Diagnostics.Process.GetCurrentProcess.Kill()
    End Sub

    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        'Close demowindow
        If Not _demoWindow Is Nothing Then
            ' The demo window is created lazily by Ctrl+Alt+D, so it is only closed if it was ever
            ' opened.
            _demoWindow.Close()
        End If

        'Store the window state
        If WindowState = WindowState.Maximized Then
            ' When maximized, only the flag is stored, so the last normal size and position from
            ' an earlier session are kept for un-maximizing next time.
            My.Settings.ProgramSettings_StartupModeMaximized = True
        Else
            My.Settings.ProgramSettings_StartupModeMaximized = False
            My.Settings.ProgramSettings_StartupHeight = Height
            My.Settings.ProgramSettings_StartupWidth = Width
            My.Settings.ProgramSettings_StartupLeft = Left
            My.Settings.ProgramSettings_StartupTop = Top
        End If
        ' Saved before the unsaved-session prompt, so the geometry is stored even if the user then
        ' cancels closing.
        My.Settings.Save()

        'Handle unsaved measurement session
        If Not Me._measurementPage.MeasurementConnector.MyMeasurementSession.SessionIsSaved Then
            ' MessageBoxResult.No is the default button, so pressing Enter keeps the window open.
            If MessageBox.Show("Your measurement session has not been saved. Do you want close Rapidose anyway?", "Not Saved", MessageBoxButton.YesNo, MessageBoxImage.Information, MessageBoxResult.No) = MessageBoxResult.Yes Then
                ' Answering Yes discards the session's autosaved copies, so they are not offered
                ' again at the next start.
                MeasurementPage.DeleteAutoSavedMeasurements(MeasurementPage.MeasurementConnector.MyMeasurementSession)
            Else
                ' Cancelling here stops the close, so MainWindow_Closed and its process kill do
                ' not run.
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        'hack for other resolution than 1024x768 or small work areas
        Dim workArea As Rect = SystemParameters.WorkArea
        ' In VB, <= and = have equal precedence and are evaluated left to right, so each side
        ' reads as (comparison) = True. A work area of 1024x460, for example, forces maximized.
        If workArea.Height <= 480 = True Or SystemParameters.WorkArea.Width <= 600 = True Then
            WindowState = WindowState.Maximized
        End If

        ' The WinForms Screen API is used to find the monitor that holds the window's top-left
        ' corner, and its working area as an integer rectangle.
        Dim w32Point As New System.Drawing.Point(CInt(Me.Left), CInt(Me.Top))
        Dim r As System.Drawing.Rectangle = _
            Forms.Screen.FromPoint(w32Point).WorkingArea

        ' On a monitor whose working area is under 500 high, the Save menu item of the Measurement
        ' page is collapsed to save vertical space.
        If r.Height < 500 Then
            _measurementPage.MenuItemSave.Visibility = Windows.Visibility.Collapsed
        End If

        ' Geometry is restored only when the Program_RestoreWindow setting is on. The saved
        ' maximized flag takes precedence over the saved bounds.
        If CType(My.Settings.ApplicationSettings("Program_RestoreWindow").Value, Boolean) Then
            If My.Settings.ProgramSettings_StartupModeMaximized = True Then
                WindowState = WindowState.Maximized
            Else

                'Read window size and location from user settings
                If My.Settings.ProgramSettings_StartupTop >= 0 AndAlso My.Settings.ProgramSettings_StartupLeft >= 0 AndAlso My.Settings.ProgramSettings_StartupHeight >= MinHeight AndAlso My.Settings.ProgramSettings_StartupWidth >= MinWidth Then
                    Top = My.Settings.ProgramSettings_StartupTop
                    Left = My.Settings.ProgramSettings_StartupLeft
                    Height = My.Settings.ProgramSettings_StartupHeight
                    Width = My.Settings.ProgramSettings_StartupWidth
                End If
            End If
        End If

        Try
            'Get access to the windows System Menu and its handle
            _systemMenu = SystemMenu.FromWindow(Me)

            'Insert our own menu item (reset)
            _systemMenu.InsertSeparator(0)
            ' The separator goes in at index 0 first, then the item at index 0, so the new item
            ' ends up first with the separator below it.
            _systemMenu.InsertMenu(0, m_ResetID, "Move Window to &Primary Screen")


            'Add hook to the WndProc function of the window to handle the click of our menu item
            Dim hwndSource As HwndSource = HwndSource.FromHwnd(_systemMenu.Handle)
            ' WndProc now sees every message of this window, not only the system menu clicks.
            hwndSource.AddHook(New HwndSourceHook(AddressOf Me.WndProc))
        Catch ex As NoSystemMenuException
            'This will happen in design mode
        End Try


        'Check for unsaved measurements
        Dim myPath As String = ""
        Try
            ' Autosaved sessions live under the user's local application data folder, in the
            ' subfolder named by ProgramSettings_PathAutoSave.
            myPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            myPath = System.IO.Path.Combine(myPath, My.Settings.ProgramSettings_PathAutoSave)
            If Directory.Exists(myPath) Then
                Dim myFiles As String() = Directory.GetFiles(myPath, "*" + My.Settings.ProgramSettings_ExtensionSession)
                If myFiles.Count > 0 Then
                    ' MsgBoxStyle.OkCancel (1) Or AbortRetryIgnore (2) gives 3, the YesNoCancel
                    ' style, so the box offers Yes, No and Cancel. Only Yes and No act; any other
                    ' answer leaves the files in place.
                    Select Case MsgBox("There are unsaved measurements available. Should they be opened?" & Chr(13) & Chr(10) & MsgBoxResult.Yes.ToString & ": Open, " & MsgBoxResult.No.ToString & ": Delete, " & MsgBoxResult.Abort.ToString & ": Don't do anything", MsgBoxStyle.Information Or MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore, "Unsaved Measurements")
                        Case MsgBoxResult.Yes
                            For Each myFile As String In myFiles
                                ' Every autosaved file is loaded in turn. An exception stops the
                                ' loop, and the files after it are neither loaded nor deleted.
                                MeasurementPage.LoadMeasurementSession(myFile)
                            Next
                        Case MsgBoxResult.No
                            For Each myFile As String In myFiles
                                ' Deleted without confirmation once the user has answered No.
                                File.Delete(myFile)
                            Next
                    End Select
                End If
            End If
        Catch ex As Exception
            ' Any failure in the check is reported with the path tried, and loading continues
            ' normally.
            MsgBox("An error occoured while checking for unsaved measurements. Please check the path: " + myPath + Chr(13) + Chr(10) + ex.Message)
        End Try
    End Sub

    ' Intercepts WM_SYSCOMMAND message for settings window position
    Private Function WndProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        ' Returning handled = True stops the default system processing of this command.
        If msg = WM_SYSCOMMAND AndAlso wParam.ToInt32() = m_ResetID Then
            MoveWindowToPrimaryScreen()
            handled = True
        Else
            If msg = WM_SYSCOMMAND AndAlso _
               ((wParam.ToInt32() And lowOrderMask) = SC_MONITORPOWER Or (wParam.ToInt32() And lowOrderMask) = SC_SCREENSAVE) Then
                If Not _measurementPage Is Nothing AndAlso _
                Not _measurementPage.MeasurementConnector Is Nothing AndAlso Not Me._measurementPage.MeasurementConnector.Engine Is Nothing AndAlso _
                ((Me._measurementPage.MeasurementConnector.Engine).GetType Is GetType(RapiDoseFoundation.MultiMeterEngine)) Then
                    With CType(_measurementPage.MeasurementConnector.Engine, RapiDoseFoundation.MultiMeterEngine)
                        ' Blocking happens only while the meter reports Online. In any other state
                        ' the system command goes through.
                        If .MultiMeter.State.OnlineState = MultiMeterConnector.State.OnlineStates.Online Then
                            'Block the standby or screen safer when connected
                            handled = True
                        End If
                    End With
                End If
            End If
        End If

        ' The return value is always zero. Whether the message is consumed is signalled only
        ' through handled.
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Shared so that it can be reached without an instance, using theMainWindow.
    ''' </summary>
    Private Shared Sub MoveWindowToPrimaryScreen()
        If Not theMainWindow Is Nothing Then
            ' The window is set to Normal first, because Top and Left do not move a maximized
            ' window. (0,0) is the top-left corner of the primary screen.
            theMainWindow.WindowState = WindowState.Normal
            theMainWindow.Top = 0
            theMainWindow.Left = 0
        End If
    End Sub

    ''' <summary>
    ''' Tool windows created on first use by keyboard shortcuts and then reused for each later Show.
    ''' </summary>
    Private _demoWindow As Demo
    Private _memoryWindow As Memory

    Private Sub MainWindow_PreviewKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
        ' Modifiers must equal exactly Ctrl+Alt, so Ctrl+Alt+Shift+D does not match.
        If e.Key = Key.D And Keyboard.Modifiers = (ModifierKeys.Alt Or ModifierKeys.Control) Then
            If _demoWindow Is Nothing Then _demoWindow = New Demo(_measurementPage)
            _demoWindow.Show()
            e.Handled = True
        ElseIf e.Key = Key.M And Keyboard.Modifiers = (ModifierKeys.Alt Or ModifierKeys.Control) Then
            If _memoryWindow Is Nothing Then
                _memoryWindow = New Memory
            End If
            _memoryWindow.Show()
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Maximized mode uses WindowStyle None so the custom header replaces the system caption. The
    ''' header's own buttons are then swapped to suit.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Change the toolbar button image when the form is maximized
        Dim maximized As Boolean = (Me.WindowState = Windows.WindowState.Maximized)

        If maximized Then
            Me.WindowStyle = WindowStyle.None
            Me.ButtonMaximizeImage.Source = New BitmapImage(New Uri("pack://application:,,/Images/HeaderIconWindowMode.png"))
            Me.ButtonMaximizeImage.ToolTip = "Normalize Window"
            Me.ButtonMinimize.Visibility = Windows.Visibility.Visible
        Else
            Me.WindowStyle = WindowStyle.SingleBorderWindow
            Me.ButtonMaximizeImage.Source = New BitmapImage(New Uri("pack://application:,,/Images/HeaderIconFullscreen.png"))
            Me.ButtonMaximizeImage.ToolTip = "Maximize Window"
            Me.ButtonMinimize.Visibility = Windows.Visibility.Collapsed
        End If

        ' The logo is hidden when it plus a 15 unit margin no longer fits its grid cell. Hidden,
        ' unlike Collapsed, keeps its ActualWidth, so later size changes can compare again and
        ' show it.
        If Me.TalbeliaLogo.ActualWidth + 15 > Me.TalbeliaLogoGridCell.ActualWidth Then
            Me.TalbeliaLogo.Visibility = Windows.Visibility.Hidden
        Else
            Me.TalbeliaLogo.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub ToggleWindowsState(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MenuMain.MouseDown
        ' A Nothing argument means the call came from ButtonMaximize_Click. From the menu bar,
        ' only a double-click toggles. A minimized window is left unchanged.
        If e Is Nothing OrElse e.ClickCount = 2 Then
            Select Case WindowState
                Case WindowState.Normal
                    WindowState = WindowState.Maximized
                Case WindowState.Maximized
                    WindowState = WindowState.Normal
            End Select
        End If
    End Sub

    Private Sub MoveWindow(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MenuMain.MouseDown
        ' DragMove may only be called while the left button is down. The menu bar doubles as the
        ' window's drag handle.
        If e.LeftButton = MouseButtonState.Pressed Then DragMove()
    End Sub

    Private Sub ButtonMaximize_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonMaximize.Click
        ToggleWindowsState(sender, Nothing)
    End Sub

    ''' <summary>
    ''' Left empty; the logo's visibility is decided in MainWindow_SizeChanged.
    ''' </summary>
    Private Sub TalbeliaLogo_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles TalbeliaLogo.SizeChanged

    End Sub

    'Commands

    Private WithEvents commandSwitchCurrentViewNext As CommandBinding = _
        New CommandBinding(RapidoseCommands.SwitchCurrentViewNext)

    ''' <summary>
    ''' WithEvents fields, so that the CanExecute and Executed handlers below can attach through
    ''' Handles clauses. The constructor registers each one in CommandBindings.
    ''' </summary>
    Private WithEvents commandSwitchCurrentViewPrevious As CommandBinding = _
        New CommandBinding(RapidoseCommands.SwitchCurrentViewPrevious)

    Private WithEvents commandSwitchCurrentViewToMeasure As CommandBinding = _
        New CommandBinding(RapidoseCommands.SwitchCurrentViewToMeasure)

    Private WithEvents commandSwitchCurrentViewToWave As CommandBinding = _
        New CommandBinding(RapidoseCommands.SwitchCurrentViewToWave)

    ''' <summary>
    ''' Bound to the SwitchCurrentViewToList command, the same view as RadioButtonList.
    ''' </summary>
    Private WithEvents commandSwitchCurrentViewToTable As CommandBinding = _
        New CommandBinding(RapidoseCommands.SwitchCurrentViewToList)

    Private WithEvents commandSwitchCurrentViewToSetup As CommandBinding = _
        New CommandBinding(RapidoseCommands.SwitchCurrentViewToSetup)

    Private WithEvents commandSwitchCurrentViewToInfo As CommandBinding = _
            New CommandBinding(RapidoseCommands.SwitchCurrentViewToInfo)


    Private Function GetViewModuloValue() As Integer
        ' A Static local keeps the result across calls. Integer.MinValue marks "not yet computed",
        ' so the enum is scanned only once.
        Static _viewModuloValue As Integer = Integer.MinValue
        If _viewModuloValue = Integer.MinValue Then
            Dim myViewValues = System.Enum.GetValues(GetType(Measurement.ViewsEnum))
            Array.Sort(myViewValues)
            ' After sorting, the last element is the largest underlying value; if the views are 1,
            ' 2 and 3, the result is 3.
            _viewModuloValue = CInt(myViewValues(myViewValues.Length - 1))
        End If
        Return _viewModuloValue
    End Function

    ''' <summary>
    ''' One handler serves all five measurement-view commands. CanExecute stays False until the
    ''' Measurement page exists, which disables their inputs.
    ''' </summary>
    Private Sub commandSwitchCurrentViewNext_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs) Handles commandSwitchCurrentViewNext.CanExecute, commandSwitchCurrentViewPrevious.CanExecute, commandSwitchCurrentViewToMeasure.CanExecute, commandSwitchCurrentViewToWave.CanExecute, commandSwitchCurrentViewToTable.CanExecute
        If Not _measurementPage Is Nothing Then
            e.CanExecute = True
        End If
    End Sub

    Private Sub commandSwitchCurrentViewNext_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) Handles commandSwitchCurrentViewNext.Executed
        ' With views 1 to 3: from 2, (2 + 1) Mod 4 = 3; from 3, 4 Mod 4 = 0, which the next line
        ' turns into ProfileView. The radio buttons follow only through the ViewChanged event.
        Dim CurrentViewValue As Integer = ((_measurementPage.View + 1) Mod (1 + GetViewModuloValue()))
        If CurrentViewValue = 0 Then CurrentViewValue = Measurement.ViewsEnum.ProfileView ' 0 is not handled by modulo function. 0-2=1 but 0-3=-3 mod (1+3)=1 but -3 mod 4 = -3
        ' The frame is set too, because these commands can run while the Setup page is showing.
        _measurementPage.View = CType(CurrentViewValue, Measurement.ViewsEnum)
        MainContentFrame.Content = _measurementPage
    End Sub

    Private Sub commandSwitchCurrentViewPrevious_Execute(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) Handles commandSwitchCurrentViewPrevious.Executed
        ' Steps back one view. If the largest value is 3: from view 1, (1 - 1) Mod 4 = 0, which is
        ' then mapped to 3. The wrap target ListView is fixed here and does not come from
        ' GetViewModuloValue.
        Dim CurrentViewValue As Integer = ((_measurementPage.View - 1) Mod (1 + GetViewModuloValue()))
        If CurrentViewValue = 0 Then CurrentViewValue = Measurement.ViewsEnum.ListView ' 0 is not handled by modulo function. 0-2=1 but 0-3=-3 mod (1+3)=1 but -3 mod 4 = -3
        _measurementPage.View = CType(CurrentViewValue, Measurement.ViewsEnum)
        MainContentFrame.Content = _measurementPage
    End Sub

    Private Sub commandSwitchCurrentViewToMeasure_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) Handles commandSwitchCurrentViewToMeasure.Executed
        _measurementPage.View = Measurement.ViewsEnum.ProfileView
        MainContentFrame.Content = _measurementPage
    End Sub

    Private Sub commandSwitchCurrentViewToTable_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) Handles commandSwitchCurrentViewToTable.Executed
        _measurementPage.View = Measurement.ViewsEnum.ListView
        MainContentFrame.Content = _measurementPage
    End Sub

    Private Sub commandSwitchCurrentViewToWave_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) Handles commandSwitchCurrentViewToWave.Executed
        _measurementPage.View = Measurement.ViewsEnum.WaveView
        MainContentFrame.Content = _measurementPage
    End Sub

    ''' <summary>
    ''' Separate from the measurement commands, because it depends on _setupPage instead.
    ''' </summary>
    Private Sub commandSwitchCurrentViewToSetup_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs) Handles commandSwitchCurrentViewToSetup.CanExecute
        If Not _setupPage Is Nothing Then
            e.CanExecute = True
        End If
    End Sub

    Private Sub commandSwitchCurrentViewToSetup_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) Handles commandSwitchCurrentViewToSetup.Executed
        MainContentFrame.Content = _setupPage
        ' Checking the radio button runs MainMenuRadioButtonsCheckedChanged too, which assigns the
        ' same Setup content again and keeps the menu in step.
        RadioButtonSetup.IsChecked = True
    End Sub
    Private Sub commandSwitchCurrentViewToInfo_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs) Handles commandSwitchCurrentViewToInfo.CanExecute
        ' The About dialog can always be opened.
        e.CanExecute = True
    End Sub
    Private Sub commandSwitchCurrentViewToInfo_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs) Handles commandSwitchCurrentViewToInfo.Executed
        ' Modal dialog given the current engine and the shared licence object; either may be
        ' Nothing if it was never created.
        Dim myAboutForm As About = New About(_measurementPage.MeasurementConnector.Engine, Measurement.License)
        myAboutForm.ShowDialog()
    End Sub
End Class
