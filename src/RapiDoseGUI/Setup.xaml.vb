' Code-behind for a tabbed WPF setup window that edits application settings, display profiles,
' licenses and the active detector sensor for one Measurement. The constructor builds the settings
' tree, whose controls bind straight to SingleSetting objects in My.Settings.ApplicationSettings,
' then loads licenses, sensor lists and text-to-speech. Leaving a tab, or hiding the tab control,
' calls Save for that tab, which commits the sensor choice or applies and stores the settings,
' then calls RenewMeasurement. The flag _measurementHasToBeRenewed is the shared state between
' these paths: sample-rate and trigger changes, raw-data saving and sensor commits set it, and
' RenewMeasurement acts on it and clears it. Most handlers dereference _measurement, so the window
' must be built with the Measurement-taking constructor.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Microsoft.Win32
Imports RapiDoseFoundation
Imports Licensing
Imports MultiMeterConnector

Partial Public Class Setup
    ''' <summary>
    ''' The measurement this window configures; it supplies the connector, display profiles, license
    ''' and sensor lists, and most handlers use it without a null check.
    ''' </summary>
    Private _measurement As Measurement
    ''' <summary>
    ''' True while the hidden settings tab is collapsed; Ctrl+Alt+S flips it together with that
    ''' tab's visibility.
    ''' </summary>
    Private _toggleSettings As Boolean = True
    Private _settingsAreDirtyApplication As Boolean
    ''' <summary>
    ''' Request to restart an active measurement; RenewMeasurement reads it and always resets it,
    ''' even when no measurement is running, so a pending request is dropped in that case.
    ''' </summary>
    Private _measurementHasToBeRenewed As Boolean

    ''' <summary>
    ''' Holds the editor opened most recently; each add, duplicate or edit action replaces it with a
    ''' new window.
    ''' </summary>
    Private _EditProfileWindow As EditDisplayProfileWindow

    Public ReadOnly Property Measurement As Measurement
        Get
            Return _measurement
        End Get
    End Property

    ''' <summary>
    ''' Builds only the XAML tree; the Measurement constructor chains to it before wiring anything.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Order matters here: _measurement must be set before Profiles is read, because the Profiles
    ''' getter reads it, and AddApplicationSettings must run before InitTextToSpeech so every key it
    ''' reads already exists. LoadLicenses throws when no measurement was passed, so construction
    ''' fails in that case.
    ''' </summary>
    Public Sub New(ByVal measurement As Measurement)
        Me.New()

        TabControlSetup.DataContext = Me   'needed for implicit Data-Binding with Xaml
        _measurement = measurement
        ' Profiles is Nothing when the measurement has no connector or profile list; the list then
        ' stays unbound, and Setup_Loaded tries the binding again.
        If Not Profiles Is Nothing Then
            ListBoxProfiles.ItemsSource = Profiles  'explicit Binding
        End If

        ' Creates any missing setting keys with their defaults and ends by calling
        ' ButtonSave_Click, so conversions, autostart and speech settings are applied and stored
        ' each time the window is built.
        AddApplicationSettings()

        ' Content is typed as Object, so ItemsSource is resolved late-bound at run time and fails
        ' there if the content is not an ItemsControl.
        SetupItemMeasure_UseUnitConversion.Content.ItemsSource = [Enum].GetNames(GetType(MeasurementFormat.ConversionUnits))

        ' Keys 100, 150 and 1000 are the same integers the tree's sample-rate combo box offers and
        ' stores; the strings are only the display text.
        Dim sampleRates = New Dictionary(Of Integer, String)
        sampleRates.Add(100, "10kHz - recommended for high-end laptops")
        sampleRates.Add(150, "6.7kHz - recommended for mobile use")
        sampleRates.Add(1000, "1kHz - only for slow processors, resolution will be reduced to 10 ms")
        SetupItemMeasure_SampleRate.Content.ItemsSource = sampleRates
        ' Any selection change counts as a new rate, so the running measurement is flagged to
        ' restart at the next Save.
        AddHandler DirectCast(SetupItemMeasure_SampleRate.Content, ComboBox).SelectionChanged, AddressOf SampleRateChanged

        ' Keyed by the enum name, the same string form that is stored as the
        ' Measure_TriggerSensitivity default.
        Dim triggerSensitivities = New Dictionary(Of String, String)
        triggerSensitivities.Add(TriggerSensitivity.Normal.ToString, "Normal")
        triggerSensitivities.Add(TriggerSensitivity.Low.ToString, "Low - for low dose measurements")
        SetupItemMeasure_TriggerSensitivity.Content.ItemsSource = triggerSensitivities
        AddHandler DirectCast(SetupItemMeasure_TriggerSensitivity.Content, ComboBox).SelectionChanged, AddressOf TriggerSensitivityChanged

        SetupItemMeasure_TimeBase.Content.ItemsSource = System.Enum.GetNames(GetType(MeasurementItemFormat.TimeBases))

        'EventHandlers for binding:
        ' A change of the invert option alone is applied too when the Detector tab is left.
        AddHandler CheckBoxInvertDoseRatio.Click, Sub(s, e) _settingsAreDirtySensors = True

        'Load Licenses:
        LoadLicenses()

        'Load Detector Infos:
        ShowSensorInfos()

        'TextToSpeech:
        InitTextToSpeech()
    End Sub

    ''' <summary>
    ''' Builds a new TextToSpeech object on every call while speech is enabled; when it is disabled,
    ''' any existing speech object is left untouched. All errors are swallowed, so a missing speech
    ''' engine never stops setup.
    ''' </summary>
    Private Sub InitTextToSpeech()
        'TextToSpeech:
        If Measurement Is Nothing Then Exit Sub

        ' Value is an Object, so this comparison is late-bound; a missing or non-Boolean value
        ' raises a conversion error outside the Try.
        If My.Settings.ApplicationSettings("Program_TextToSpeechUse").Value = True Then
            Try
                Measurement.TextToSpeech = New TextToSpeech()
                Measurement.TextToSpeech.Volume = My.Settings.ApplicationSettings("Program_TextToSpeechVolume").Value
                ' A stored voice that is no longer installed is cleared. The next check then skips
                ' the index lookup and keeps the engine's default voice. The same happens when no
                ' voice was ever chosen.
                If Not TextToSpeech.Voices.Contains(My.Settings.ApplicationSettings("Program_TextToSpeechVoice").Value) Then My.Settings.ApplicationSettings("Program_TextToSpeechVoice").Value = Nothing
                If Not String.IsNullOrEmpty(My.Settings.ApplicationSettings("Program_TextToSpeechVoice").Value) Then
                    Measurement.TextToSpeech.VoiceIndex =
                        TextToSpeech.Voices.IndexOf(My.Settings.ApplicationSettings("Program_TextToSpeechVoice").Value)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Repeats the explicit binding once the window is loaded, in case the profile list only became
    ''' available after construction.
    ''' </summary>
    Private Sub Setup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If Not Profiles Is Nothing Then
            ListBoxProfiles.ItemsSource = Profiles  'explicit Binding
        End If
    End Sub

    ''' <summary>
    ''' Hiding the tab control counts as leaving the current tab, so its edits are committed without
    ''' a tab switch.
    ''' </summary>
    Private Sub TabControlSetup_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles TabControlSetup.IsVisibleChanged
        If e.NewValue = False Then
            Save(TabControlSetup.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' SelectionChanged bubbles up from combo and list boxes inside the tabs; both checks keep only
    ''' changes raised by the tab control itself.
    ''' </summary>
    Private Sub TabControlSetup_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControlSetup.SelectionChanged
        If sender Is TabControlSetup And e.OriginalSource Is TabControlSetup Then
            If e.RemovedItems.Count <> 0 Then
                ' The tab being left is saved before the new one is shown.
                Save(e.RemovedItems.Item(0))
                ' Stops this tab change from bubbling further up the element tree.
                e.Handled = True
            End If
            If e.AddedItems.Count > 0 Then
                If e.AddedItems.Item(0) Is TabItemDetectors Then
                    ' Entering the Detectors tab rebuilds the sensor list from the connector's
                    ' current state.
                    Call ButtonReadSensors_Click(Nothing, Nothing)
                End If
            End If


        End If

    End Sub


    ''' <summary>
    ''' Dispatches on the tab being left. Detectors commits only when a sensor or calibration choice
    ''' is pending. Application and Measurement both run the full settings save. Every other tab
    ''' only reaches RenewMeasurement, which runs for each tab.
    ''' </summary>
    Private Sub Save(TabItemToSave As TabItem)
        ' Shows the wait cursor because committing may stop, disconnect and restart the detector.
        Mouse.OverrideCursor = Input.Cursors.Wait

        If TabItemToSave Is TabItemDetectors Then
            If _settingsAreDirtySensors Then
                ButtonMarkSensorAsActive_Click(Nothing, Nothing)
            End If
        ElseIf TabItemToSave Is TabItemApplication Then
            ButtonSave_Click(Nothing, Nothing)
        ElseIf TabItemToSave Is TabItemMeasurement Then
            ButtonSave_Click(Nothing, Nothing)
        End If

        RenewMeasurement()
        Mouse.OverrideCursor = Input.Cursors.Arrow
    End Sub

    Private Sub Setup_PreviewKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
        ' Modifiers must equal exactly Ctrl+Alt; holding Shift as well makes the comparison fail.
        If Keyboard.Modifiers = (ModifierKeys.Alt Or ModifierKeys.Control) And e.Key = Key.S Then
            If _toggleSettings Then
                TabItemSettings.IsEnabled = True
                TabItemSettings.Visibility = Visibility.Visible
                _toggleSettings = False
            Else
                TabItemSettings.IsEnabled = False
                TabItemSettings.Visibility = Visibility.Collapsed
                _toggleSettings = True
            End If
        End If

        If Keyboard.Modifiers = (ModifierKeys.Alt Or ModifierKeys.Control) And e.Key = Key.E Then
            ' Throws on purpose so the application's unhandled-exception path can be triggered
            ' from the keyboard.
            Throw New Exception("Exception thrown by user demand (Don't press CRTL+E in Setup if you don't want to see it).")
        End If
    End Sub

    ''' <summary>
    ''' Builds five groups of setting rows in the Application tree. Each AddSAS call makes sure its
    ''' key exists, using the given default only when the key is new, and binds a control to it. The
    ''' order of rows is the order shown.
    ''' </summary>
    Private Sub AddApplicationSettings()

        Dim settingsGroup As TreeViewItem
        Dim groupItems As ItemCollection


        settingsGroup = New TreeViewItem()
        settingsGroup.Header = "Screenshots"

        groupItems = settingsGroup.Items

        groupItems.Add(AddSAS("Send screenshots to standard printer: ", _
                         "Screenshots_toPrinter", New CheckBox(), False))
        groupItems.Add(AddSAS("Save screenshots as file: ", _
                        "Screenshots_toFile", New CheckBox(), False))
        ' The default path comes from GetScreenshotPath, which falls back to other folders when
        ' Documents is unavailable.
        groupItems.Add(AddSAS("Path for screenshot files: ", "Screenshots_FilePath", New TextBox(), GetScreenshotPath()))

        TreeViewApplication.Items.Add(settingsGroup)

        settingsGroup = New TreeViewItem()
        settingsGroup.Header = "Program Options"

        groupItems = settingsGroup.Items

        groupItems.Add(AddSAS("Start Rapidose at logon:", _
                          "Program_Autostart", New CheckBox(), False))
        groupItems.Add(AddSAS("Restore Rapidose window position at startup:", _
                          "Program_RestoreWindow", New CheckBox(), True))
        groupItems.Add(AddSAS("Use log file (needs restart):", _
                         "Program_UseLogfile", New CheckBox(), True))
        ' Used only as the default for a new key; a stored path is never overwritten here.
        groupItems.Add(AddSAS("Log file Path:", _
                         "Program_LogFilePath", New TextBox(), My.Computer.FileSystem.SpecialDirectories.MyDocuments))
        groupItems.Add(AddSAS("Confirm Message after Screenshot:", _
                           "Program_ConfirmScreenshot", New CheckBox(), True))
        groupItems.Add(AddSAS("Autosave Measurements:", _
                          "Program_AutoSave", New CheckBox(), False))
        groupItems.Add(AddSAS("Use TextToSpeech:", _
                         "Program_TextToSpeechUse", New CheckBox(), False))
        groupItems.Add(AddSAS("TextToSpeech Volume:", _
                         "Program_TextToSpeechVolume", New TextBox(), 85))
        ' No default is given, so a new key holds Nothing and InitTextToSpeech then keeps the
        ' engine's default voice.
        groupItems.Add(AddSAS("TextToSpeech Voice:", _
                         "Program_TextToSpeechVoice", New ComboBox() With {.ItemsSource = TextToSpeech.Voices, .IsEditable = False, .IsReadOnly = False}))

        TreeViewApplication.Items.Add(settingsGroup)

        settingsGroup = New TreeViewItem()
        settingsGroup.Header = "Measure Options"

        ' Plain integers, so SelectedValue is the item itself and 100 selects the first entry.
        Dim sampleRates As Integer() = New Integer(2) {100, 150, 1000}
        groupItems = settingsGroup.Items
        groupItems.Add(AddSAS("Sample Rate (100=10kHz, 150=6.7kHz, 1000=1kHz; Measurement has to be restarted):", _
                          "Measure_SampleRate", New ComboBox() With {.ItemsSource = sampleRates, .IsEditable = False, .IsReadOnly = False}, 100))
        groupItems.Add(AddSAS("Trigger Sensitivity (low for low dose measurements); Measurement has to be restarted):", _
                          "Measure_TriggerSensitivity", _
                          New ComboBox() With {.ItemsSource = System.Enum.GetNames(GetType(TriggerSensitivity)), .IsEditable = False, .IsReadOnly = False}, TriggerSensitivity.Normal.ToString))
        groupItems.Add(AddSAS("Hide wave in measure view if window is small", _
                          "Measure_HideWave", New CheckBox(), False))
        groupItems.Add(AddSAS("Use Unit Conversion:", _
                           "Measure_UseUnitConversion", _
                           New ComboBox() With {.ItemsSource = System.Enum.GetNames(GetType(MeasurementFormat.ConversionUnits)), .IsEditable = False, .IsReadOnly = False}, "Gray"))
        groupItems.Add(AddSAS("Time Base for Values:", _
                            "Measure_TimeBase", _
                            New ComboBox() With {.ItemsSource = System.Enum.GetNames(GetType(MeasurementItemFormat.TimeBases)), .IsEditable = False, .IsReadOnly = False}, "Second"))
        groupItems.Add(AddSAS("Auto Big View while measuring: ", _
                           "Measure_AutoBigView", New CheckBox(), False))
        groupItems.Add(AddSAS("Use Sound for Measurement Start and Stop Notification: ", _
                           "Measure_UseSound", New CheckBox(), True))
        groupItems.Add(AddSAS("Save Raw Data: ", _
                           "Measurement_SaveRawData", New CheckBox(), False))
        groupItems.Add(AddSAS("Raw Data Path: ", _
                           "Measurement_RawDataPath", New TextBox(), IO.Path.GetTempPath))

        TreeViewApplication.Items.Add(settingsGroup)

        settingsGroup = New TreeViewItem()
        settingsGroup.Header = "Lists"

        groupItems = settingsGroup.Items
        groupItems.Add(AddSAS("Mark user set data as default values for new measurements: ", _
                           "List_UserSetDataIsDefaultForNew", New CheckBox(), False))
        groupItems.Add(AddSAS("Always copy user set data from last measurement in list (exept there is some data marked as default): ", _
                           "List_UserSetDataCopieFromLast", New CheckBox(), False))
        groupItems.Add(AddSAS("Use Tablet PC Input Panel for text input: ", _
                           "List_UseTabletPCInputPanel", New CheckBox(), True))

        TreeViewApplication.Items.Add(settingsGroup)


        settingsGroup = New TreeViewItem()
        settingsGroup.Header = "Wave"

        groupItems = settingsGroup.Items
        groupItems.Add(AddSAS("Decrease sensibility for zoom rectangle (p.e. for touch systems): ", _
                          "Wave_DecreaseSensitivity", New CheckBox(), False))


        TreeViewApplication.Items.Add(settingsGroup)

        ' Applies and stores the settings at once, so defaults created above are persisted.
        ButtonSave_Click(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Tries Documents first. If that folder is missing it uses the temp path, and if that also
    ''' fails it uses the Desktop.
    ''' </summary>
    Private Function GetScreenshotPath() As String
        Try
            Return My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Catch ex As System.IO.DirectoryNotFoundException
            Try
                Return System.IO.Path.GetTempPath
            Catch ex2 As Exception
                Return My.Computer.FileSystem.SpecialDirectories.Desktop
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Add settings item for ApplicationSettings with default value
    ''' </summary>
    ''' <param name="labelText">Label or Heading for the setting</param>
    ''' <param name="settingsKey">Key in My.Settings.ApplicationSettings</param>
    ''' <param name="settingControl">Control for the bounded setting</param>
    ''' <param name="defaultvalue">Default Value for the setting</param>
    Private Function AddSAS(ByVal labelText As String, ByVal settingsKey As String, ByVal settingControl As FrameworkElement, Optional ByVal defaultvalue As Object = Nothing) As UIElement
        ' Returns a horizontal panel holding a label and the bound control. The control's Tag
        ' carries the settings key. The binding source is the SingleSetting object itself, so
        ' Cancel can change values in place and the controls follow.
        Dim settingBinding As Binding

        ' If the collection is missing, or reading it throws, a new empty collection replaces it,
        ' and every key then starts again from its default.
        Try
            If My.Settings.ApplicationSettings Is Nothing Then My.Settings.ApplicationSettings = New ApplicationSettings()
        Catch ex As Exception
            My.Settings.ApplicationSettings = New ApplicationSettings()
        End Try

        ' Keys that already exist keep their stored value; the default only seeds keys seen for
        ' the first time.
        If Not My.Settings.ApplicationSettings.ContainsKey(settingsKey) Then
            My.Settings.ApplicationSettings.Add(New SingleSetting(settingsKey, defaultvalue))
        End If

        'Configure Layout
        Dim settingPanel As StackPanel = New StackPanel()
        settingPanel.Orientation = Orientation.Horizontal

        settingPanel.Children.Add(New Label() With {.Content = New TextBlock() With {.Text = labelText}})

        'Configure Data Binding for Control
        settingBinding = New Binding("Value") With {.Source = My.Settings.ApplicationSettings(settingsKey)}

        ' The type must match exactly; a subclass of one of these controls reaches the final Else
        ' and throws.
        If settingControl.GetType Is GetType(CheckBox) Then
            ' IsChecked, Text and SelectedValue bind two-way by default in WPF, so user edits flow
            ' back into the setting's Value.
            settingControl.SetBinding(CheckBox.IsCheckedProperty, settingBinding)
        ElseIf settingControl.GetType Is GetType(TextBox) Then
            settingControl.SetBinding(TextBox.TextProperty, settingBinding)
        ElseIf settingControl.GetType Is GetType(SetupSettingsPathChooser) Then
            settingControl.SetBinding(SetupSettingsPathChooser.PathProperty, settingBinding)
        ElseIf settingControl.GetType Is GetType(ComboBox) Then
            settingControl.SetBinding(ComboBox.SelectedValueProperty, settingBinding)
        Else
            Throw New Exception("Type for binding not implemented!")
        End If

        'Add the control
        settingControl.Tag = settingsKey
        settingPanel.Children.Add(settingControl)
        'return the stackPanel
        Return settingPanel
    End Function

    ''' <summary>
    ''' Reloads the stored settings and copies each stored value into the SingleSetting objects
    ''' already shown. Swapping in the reloaded collection would leave the controls bound to the old
    ''' objects.
    ''' </summary>
    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonCancel.Click
        ' The controls stay bound to the shown SingleSetting objects, so the stored values are
        ' copied back into them.
        Dim shownSettings As ApplicationSettings = My.Settings.ApplicationSettings
        My.Settings.Reload()
        For Each storedSetting As SingleSetting In My.Settings.ApplicationSettings
            shownSettings(storedSetting.Key).Value = storedSetting.Value
        Next
        My.Settings.ApplicationSettings = shownSettings
        ' If another tab was open, switching to the first tab raises SelectionChanged, so the tab
        ' being left is saved with the restored values.
        TabControlSetup.SelectedIndex = 0

    End Sub


    ''' <summary>
    ''' Also called directly from AddApplicationSettings and Save. It updates autostart, converts
    ''' dose units and then the time base on the live format, re-formats the session after each
    ''' conversion, handles restart and speech, and saves settings last.
    ''' </summary>
    Private Sub ButtonSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonSave.Click

        CheckAutostart()
        ' Runs only when a unit name is stored and a measurement exists. A name that Enum.Parse
        ' rejects is swallowed by the inner Catch, leaving the current unit in place.
        If Not My.Settings.ApplicationSettings("Measure_UseUnitConversion").Value.ToString.Trim = "" And Not _measurement Is Nothing Then
            If Not _measurement Is Nothing AndAlso _
               Not _measurement.MeasurementConnector Is Nothing AndAlso _
               Not _measurement.MeasurementConnector.MeasurementFormat Is Nothing Then
                Try
                    _measurement.MeasurementConnector.MeasurementFormat. _
                          DoseUnitConversion(System.Enum.Parse(GetType(MeasurementFormat.ConversionUnits), My.Settings.ApplicationSettings("Measure_UseUnitConversion").Value.ToString.Trim))
                    ' The session is re-formatted so values already shown are re-rendered in the
                    ' new unit.
                    _measurement.MeasurementConnector.ReformatSession()
                Catch ex As Exception
                End Try
            End If
        End If

        ' While raw-data saving is on, every settings save asks for an active measurement to
        ' restart.
        If My.Settings.ApplicationSettings("Measurement_SaveRawData").Value Then
            _measurementHasToBeRenewed = True
        End If

        If Not My.Settings.ApplicationSettings("Measure_TimeBase").Value.ToString.Trim = "" Then
            If Not _measurement Is Nothing AndAlso _
              Not _measurement.MeasurementConnector Is Nothing AndAlso _
              Not _measurement.MeasurementConnector.MeasurementFormat Is Nothing Then
                Try
                    ' Same pattern as the dose unit: parse the stored name, convert, re-format,
                    ' and ignore any failure.
                    _measurement.MeasurementConnector.MeasurementFormat. _
                        TimeUnitConversion(System.Enum.Parse(GetType(MeasurementItemFormat.TimeBases), My.Settings.ApplicationSettings("Measure_TimeBase").Value.ToString.Trim))
                    _measurement.MeasurementConnector.ReformatSession()
                Catch ex As Exception
                End Try
            End If
        End If

        RenewMeasurement()
        InitTextToSpeech()

        ' Saving comes last, so every change made above, including a cleared voice name, is
        ' stored.
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Builds register and remove command lines for a helper executable and starts that helper
    ''' minimised. It does so only when the current autostart registration differs from the
    ''' checkbox, so repeated saves do not start the helper again. Failures are reported in message
    ''' boxes and never thrown.
    ''' </summary>
    Private Sub CheckAutostart()
        'Handle with autostart
        Try
            Dim appAssemblie As String = RapiDoseAdmin.Application.ApplicationFullPath
            Dim appName As String = My.Application.Info.AssemblyName
            Dim specificProgramName As String = System.Reflection.Assembly.GetAssembly(GetType(UAHelper)).Location
            ' Command line has the form "<register command> <assembly name> "<program path>"". The
            ' path is quoted so a folder with spaces stays one argument.
            Dim registerArguments As String = RapiDoseAdmin.Application.RegisterAutostartCommand & " " & appName & " """ & specificProgramName & """"
            Dim removeArguments As String = RapiDoseAdmin.Application.RemoveAutostartCommand & " " & appName

            Dim startinfo As New ProcessStartInfo(appAssemblie)
            startinfo.WindowStyle = ProcessWindowStyle.Minimized

            ' This Value is read late-bound as a Boolean; Nothing counts as False and leads to the
            ' remove branch.
            If My.Settings.ApplicationSettings("Program_Autostart").Value Then
                'run as admin, no other way
                Try
                    If Not RapiDoseAdmin.Startup.CheckAutostart(appName, specificProgramName) Then
                        'Not already registered
                        startinfo.Arguments = registerArguments
                        System.Diagnostics.Process.Start(startinfo)
                    End If
                Catch ex As Exception
                    MsgBox("Error while registering at autostart: " & ex.Message & vbNewLine & "App Name: " & appAssemblie &
                             vbNewLine & "Args: " & registerArguments)
                End Try
            Else
                'remove from start
                Try
                    If RapiDoseAdmin.Startup.CheckAutostart(appName, specificProgramName) Then
                        'Already registered
                        startinfo.Arguments = removeArguments
                        System.Diagnostics.Process.Start(startinfo)
                    End If
                Catch ex As Exception
                    MsgBox("Error while removing from autostart: " & ex.Message & vbNewLine & "App Name: " & appAssemblie & _
                            vbNewLine & "Args: " & removeArguments)
                End Try

            End If
        Catch ex As Exception
            MsgBox("Error while handling with autostart: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Any trigger-sensitivity selection change flags the measurement for a restart at the next
    ''' Save.
    ''' </summary>
    Private Sub TriggerSensitivityChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        _measurementHasToBeRenewed = True
    End Sub

    Private Sub SampleRateChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        _measurementHasToBeRenewed = True
    End Sub

    ''' <summary>
    ''' Restarts only when a measurement is active and a restart was requested. It stops,
    ''' disconnects, then starts detector initialisation again without waiting for it. The flag is
    ''' cleared in all cases.
    ''' </summary>
    Private Sub RenewMeasurement()
        If Measurement IsNot Nothing AndAlso Measurement.MeasurementConnector IsNot Nothing AndAlso _
           Measurement.MeasurementConnector.Engine.MeasurementIsActive Then
            If _measurementHasToBeRenewed Then
                Measurement.MeasurementConnector.Engine.StopMeasurement()
                Measurement.MeasurementConnector.Engine.Disconnect()

                ' BeginInvoke starts the initialisation without waiting for it, so the setup
                ' window stays responsive while the detector reconnects.
                Measurement.MultiMeterInitHandler.BeginInvoke(Nothing, Nothing)

            End If
        End If
        _measurementHasToBeRenewed = False

    End Sub

#Region "DisplayProfiles"

    ''' <summary>
    ''' The getter returns Nothing whenever the connector or its list is missing. The setter has no
    ''' such check and needs a connector.
    ''' </summary>
    Public Property Profiles As RapiDoseFoundation.DisplayProfileList

        Get
            If _measurement IsNot Nothing AndAlso _
                _measurement.MeasurementConnector IsNot Nothing AndAlso _
                _measurement.MeasurementConnector.DisplayProfileList IsNot Nothing Then

                Return _measurement.MeasurementConnector.DisplayProfileList
            End If
            Return Nothing
        End Get

        Set(ByVal value As RapiDoseFoundation.DisplayProfileList)
            _measurement.MeasurementConnector.DisplayProfileList = value
        End Set

    End Property


    ''' <summary>
    ''' Creates a 2×2 profile named "New Profile" and adds it only when the editor returns True. A
    ''' Nothing or False dialog result discards it.
    ''' </summary>
    Private Sub ButtonAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dispprof As New DisplayProfile()
        dispprof.Name = "New Profile"
        dispprof.RowCount = 2
        dispprof.ColumnCount = 2

        _EditProfileWindow = New EditDisplayProfileWindow(dispprof)

        If _EditProfileWindow.ShowDialog Then
            _measurement.MeasurementConnector.DisplayProfileList.Add(_EditProfileWindow.DisplayProfile)
            ' Every accepted change is written at once to the default profile file.
            SaveProfiles()
        End If
    End Sub

    ''' <summary>
    ''' The editor works on a clone, so cancelling leaves the original untouched. The clone's name
    ''' gets " (Cloned)" appended before editing, e.g. "Main" becomes "Main (Cloned)".
    ''' </summary>
    Private Sub ButtonDuplicate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If ListBoxProfiles.SelectedItem Is Nothing Then Exit Sub

        _EditProfileWindow = New EditDisplayProfileWindow(CType(CType(ListBoxProfiles.SelectedItem, RapiDoseFoundation.DisplayProfile).Clone, DisplayProfile))

        With _EditProfileWindow.DisplayProfile
            .Name = .Name & " (Cloned)" 'we should add a new name
        End With
        If _EditProfileWindow.ShowDialog Then
            _measurement.MeasurementConnector.DisplayProfileList.Add(_EditProfileWindow.DisplayProfile)
            SaveProfiles()
        End If
    End Sub

    ''' <summary>
    ''' Writes the whole list to the default file. A failure is shown in a message box and not
    ''' rethrown, so the change stays in memory only.
    ''' </summary>
    Private Sub SaveProfiles()
        Try 'saves profiles
            _measurement.MeasurementConnector.DisplayProfileList.Serialize(DisplayProfileList.GetDefaultFilename)
        Catch ex As Exception
            MsgBox("The DisplayProfiles couldn't be saved: " & ex.Message)
        End Try
    End Sub

    Private Sub ListBoxProfiles_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ListBoxProfiles.MouseDoubleClick
        If ListBoxProfiles.SelectedItem Is Nothing Then Exit Sub
        EditProfile(ListBoxProfiles.SelectedItem)
    End Sub

    Private Sub ButtonEdit_Click(ByVal sender As Object, _
                                   ByVal e As RoutedEventArgs)
        If ListBoxProfiles.SelectedItem Is Nothing Then Exit Sub
        EditProfile(ListBoxProfiles.SelectedItem)
    End Sub

    ''' <summary>
    ''' Predefined profiles are refused. After the editor is accepted, its profile replaces the
    ''' original at the same index, and the DefaultProfile flag is carried over so editing never
    ''' drops the start profile.
    ''' </summary>
    Private Sub EditProfile(displayProfile As DisplayProfile)
        If displayProfile.Predefined Then
            MsgBox("Predefined Display Profiles cannot be edited.")
            Exit Sub
        End If

        _EditProfileWindow = New EditDisplayProfileWindow(displayProfile)

        If _EditProfileWindow.ShowDialog Then
            ' The index is taken before the replacement, while the original object is still in the
            ' list.
            Dim index As Integer = _measurement.MeasurementConnector.DisplayProfileList.IndexOf(displayProfile)
            If _measurement.MeasurementConnector.DisplayProfileList(index).DefaultProfile = True Then
                _EditProfileWindow.DisplayProfile.DefaultProfile = True
            End If

            _measurement.MeasurementConnector.DisplayProfileList.RemoveAt(index)
            _measurement.MeasurementConnector.DisplayProfileList.Insert(index, _EditProfileWindow.DisplayProfile)
            ListBoxProfiles.SelectedItem = _EditProfileWindow.DisplayProfile
            SaveProfiles()
        End If
    End Sub

    ''' <summary>
    ''' Makes the selected profile the only default: it gets True and every other profile gets
    ''' False.
    ''' </summary>
    Private Sub ButtonSetStart_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If ListBoxProfiles.SelectedItem IsNot Nothing Then
            For Each profile As RapiDoseFoundation.DisplayProfile In _measurement.MeasurementConnector.DisplayProfileList
                If profile Is ListBoxProfiles.SelectedItem Then
                    profile.DefaultProfile = True
                Else
                    profile.DefaultProfile = False
                End If
            Next
            SaveProfiles()
            ' Refresh redraws the entries so the changed default marker shows.
            ListBoxProfiles.Items.Refresh()
        End If
    End Sub

    Private Sub ButtonMoveUp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If ListBoxProfiles.SelectedItem Is Nothing Then Exit Sub
        Dim i As Integer = _measurement.MeasurementConnector.DisplayProfileList.IndexOf(CType(ListBoxProfiles.SelectedItem, RapiDoseFoundation.DisplayProfile))
        ' At index 0 nothing moves, so the first profile stays first.
        If i - 1 >= 0 Then
            _measurement.MeasurementConnector.DisplayProfileList.Move(i, i - 1)
            SaveProfiles()
        End If
    End Sub

    Private Sub ButtonMoveDown_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If ListBoxProfiles.SelectedItem Is Nothing Then Exit Sub
        Dim i As Integer = _measurement.MeasurementConnector.DisplayProfileList.IndexOf(CType(ListBoxProfiles.SelectedItem, RapiDoseFoundation.DisplayProfile))
        ' The last profile cannot move further down; e.g. with 4 profiles, index 3 is left in
        ' place.
        If i + 1 < _measurement.MeasurementConnector.DisplayProfileList.Count Then
            _measurement.MeasurementConnector.DisplayProfileList.Move(i, i + 1)
            SaveProfiles()
        End If
    End Sub

    ''' <summary>
    ''' Predefined profiles cannot be removed. Any other selected profile is removed and the list is
    ''' saved at once.
    ''' </summary>
    Private Sub ButtonDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If ListBoxProfiles.SelectedItem Is Nothing Then Exit Sub
        If CType(ListBoxProfiles.SelectedItem, RapiDoseFoundation.DisplayProfile).Predefined Then
            MsgBox("Predefined Profiles cannot be deleted.")
            Exit Sub
        End If

        _measurement.MeasurementConnector.DisplayProfileList.Remove(CType(ListBoxProfiles.SelectedItem, RapiDoseFoundation.DisplayProfile))
        SaveProfiles()
    End Sub

    ''' <summary>
    ''' Opens in the last used folder, or in Personal when none is stored. With a profile extension
    ''' of ".xml" the filter reads "DisplayProfile XML File (*.xml) |*.xml|All Files|*.*". The
    ''' chosen folder is remembered.
    ''' </summary>
    Private Sub ButtonExport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim Save As New SaveFileDialog()

        If My.Settings.ProgramSettings_SavePath.Trim = "" Then
            Save.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            Save.InitialDirectory = My.Settings.ProgramSettings_SavePath.Trim
        End If

        Save.Filter = "DisplayProfile XML File (*" & My.Settings.ProgramSettings_ExtensionProfile & ") |*" & My.Settings.ProgramSettings_ExtensionProfile & "|All Files|*.*"
        Save.FileName = "DisplayProfiles" & My.Settings.ProgramSettings_ExtensionProfile
        If Save.ShowDialog = True Then
            _measurement.MeasurementConnector.DisplayProfileList.Serialize(Save.FileName)
            My.Settings.ProgramSettings_SavePath = IO.Path.GetDirectoryName(Save.FileName)
            My.Settings.Save()
        End If
    End Sub

    ''' <summary>
    ''' Adds each profile from the chosen file unless the list's Contains already reports it.
    ''' Imported profiles lose their Predefined mark, so they can be edited and deleted.
    ''' </summary>
    Private Sub ButtonImport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim open As New OpenFileDialog()

        If My.Settings.ProgramSettings_SavePath.Trim = "" Then
            open.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            open.InitialDirectory = My.Settings.ProgramSettings_SavePath.Trim
        End If

        open.Filter = "DisplayProfile XML File (*" & My.Settings.ProgramSettings_ExtensionProfile & ") |*" & My.Settings.ProgramSettings_ExtensionProfile & "|All Files|*.*"

        Dim duplicates As Integer = 0
        Dim sucessfulIN As Integer = 0

        If open.ShowDialog = True Then
            For Each profil As DisplayProfile In DisplayProfileList.Deserialize(open.FileName)
                ' Clearing Predefined lets the user edit and delete imported copies.
                If profil.Predefined Then profil.Predefined = False
                If Not _measurement.MeasurementConnector.DisplayProfileList.Contains(profil) Then
                    _measurement.MeasurementConnector.DisplayProfileList.Add(profil)
                    sucessfulIN = sucessfulIN + 1
                Else
                    duplicates = duplicates + 1
                End If
            Next
            ' The report appears only when duplicates were found. E.g. 5 profiles with 2
            ' duplicates shows "3 of 5 display profiles successful imported." followed by "2 were
            ' duplicates of existing profiles."
            If duplicates > 0 Then MsgBox(sucessfulIN & " of " & duplicates + sucessfulIN & " display profiles successful imported." & vbNewLine & duplicates & " were duplicates of existing profiles.")

            ' The file is written only when something was added, but the folder is remembered even
            ' when every profile was a duplicate.
            If sucessfulIN > 0 Then SaveProfiles()
            My.Settings.ProgramSettings_SavePath = IO.Path.GetDirectoryName(open.FileName)
            My.Settings.Save()
        End If
    End Sub

#End Region

#Region "Licenses"

    ''' <summary>
    ''' After a license is added, an active measurement is stopped and the detector is initialised
    ''' again in either case, so the new license takes effect. The list is refreshed whether or not
    ''' the import worked.
    ''' </summary>
    Private Sub ButtonAddLicense_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonAddLicense.Click
        If LicenseSaveDialog() Then 'A new license was successful added
            If Measurement.MeasurementConnector.Engine.MeasurementIsActive Then
                Measurement.MeasurementConnector.Engine.StopMeasurement()
                Measurement.MultiMeterInitHandler.BeginInvoke(Nothing, Nothing)
            Else
                'no measurement is actual running
                Measurement.MultiMeterInitHandler.BeginInvoke(Nothing, Nothing)
            End If
        End If
        ShowLicenseInfos(Not CheckBoxSuppressLicenses.IsChecked)
    End Sub

    ''' <summary>
    ''' Copies the selected license file(s) into the license folder and reloads all licenses.
    ''' Returns True only when both steps succeed; each failure is reported in a message box and
    ''' returns False.
    ''' </summary>
    Public Function LicenseSaveDialog() As Boolean
        Dim open As New OpenFileDialog()

        open.Filter = "Rapidose License File (*.rdlicense) |*.rdlicense|All Files|*.*"

        If open.ShowDialog = True Then
            Try
                Licenses.CopyLicenseFileToLicensePath(open.FileNames.ToList)
                LoadLicenses()
                Return True

            Catch ex As IO.DirectoryNotFoundException
                MsgBox(ex.Message)
            Catch ex As IO.FileNotFoundException
                MsgBox(ex.Message)
            Catch ex As XmlSignatureIsNotValidException
                MsgBox("The License file was not signed correctly: " & ex.Message)
            Catch ex As Exception
                MsgBox("An error occoured while importing license files: " & ex.Message)
            End Try
        End If
        Return False

    End Function

    ''' <summary>
    ''' Loads licenses from the license folder, hands over the deleted-license IDs and old-format
    ''' serials kept in settings, then clears those settings and saves. The hand-over therefore
    ''' happens only once. Any failure closes the splash screen, shows the error and throws, so the
    ''' constructor fails.
    ''' </summary>
    Private Sub LoadLicenses()
        'Load Licenses:
        If _measurement Is Nothing Then Throw New Exception("An error occoured while checking the license.")
        Try
            Measurement.License = Licensing.Licenses.Load(Licenses.GetLicensePath)
            'add deleted licenses knowns to license object and empty the settings
            Measurement.License.AddDeletedLicensesGUIDs(My.Settings.ProgramSettings_Setup_DeletedLicensesGuid)
            My.Settings.ProgramSettings_Setup_DeletedLicensesGuid = Nothing
            'add encrypted serials transfered to serial to settings
            Measurement.License.AddEncryptedMultimeterSerialsOfVersion1(My.Settings.LicenseSettings_KnownSerials)
            'empty the settings
            My.Settings.LicenseSettings_KnownSerials = ""
            'save the settings
            My.Settings.Save()
        Catch ex As Exception
            Splash.Destroy()
            MsgBox("An error occoured while checking the license: " & vbNewLine & ex.Message)
            Throw New Exception("An error occoured while checking the license.")
        End Try
    End Sub

    ''' <summary>
    ''' One row of the license list view. Every shown field is a display string, and License keeps
    ''' the source object so delete can find it.
    ''' </summary>
    Private Class LicenseInfos
        Public Property Type As String
        Public Property Serial As String
        Public Property AvailableForMultimeter As String
        Public Property ValidUntil As String
        Public Property Licensee As String
        Public Property IsValid As String
        Public Property Message As String
        Public Property Issued As String
        Public Property License As AbstractLicense
    End Class

    ''' <summary>
    ''' Good licenses are always listed. Bad ones are added only when not suppressed and their
    ''' InternalID is not among the good ones, so a license that is both good and bad appears once.
    ''' </summary>
    Private Sub ShowLicenseInfos(onlyGoodLicenses As Boolean)
        ListViewLicenses.Items.Clear()

        Dim knownIDs As New List(Of Guid)

        For Each l As AbstractLicense In Measurement.License.GoodLicenses
            ListViewLicenses.Items.Add(GenerateLicenseInfo(l, True))
            knownIDs.Add(l.InternalID)
        Next
        ' These two IDs are dropped from the known list, so bad licenses with either ID are still
        ' listed even when a good license has the same ID.
        knownIDs.Remove(New Guid("744f1ce7-01be-43f5-b451-3cfc578ac0a0"))
        knownIDs.Remove(New Guid("bf55a577-78a1-41d4-ade5-83f3a30a989c"))

        If Not onlyGoodLicenses Then
            For Each l As AbstractLicense In Measurement.License.BadLicenses
                If Not knownIDs.Contains(l.InternalID) Then
                    ListViewLicenses.Items.Add(GenerateLicenseInfo(l, False))
                End If
            Next
        End If

        ' Update ListViewLicenses
        ListViewLicenses.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Builds the display row for one license. Valid is taken from the caller and not checked again
    ''' here.
    ''' </summary>
    Private Function GenerateLicenseInfo(l As AbstractLicense, valid As Boolean) As Setup.LicenseInfos
        Dim li As Setup.LicenseInfos = New Setup.LicenseInfos() With {.Serial = l.Serial}

        With li
            .License = l

            ' Shown as "Name, Organisation"; with no licensee the field stays Nothing.
            If l.Licensee IsNot Nothing Then .Licensee = l.Licensee.Name + ", " + l.Licensee.Organisation

            ' DateTime.MaxValue is treated as no expiry and shown as "-".
            If Not System.DateTime.Equals(l.LicenseExpiration, DateTime.MaxValue) Then
                .ValidUntil = l.LicenseExpiration.ToShortDateString
            Else
                .ValidUntil = "-"
            End If
            .Issued = l.LicenseIssued.ToShortDateString

            If valid Then
                .IsValid = "Yes"
            Else
                .IsValid = "No"
            End If

            ' Serials are joined with ", " and the trailing separator is cut off, e.g. A1 and B2
            ' give "A1, B2". With no meters the field stays Nothing.
            If l.GetType.IsSubclassOf(GetType(AbstractLicenseBasedOnMultimeter)) Then
                For Each multiMeter In DirectCast(l, AbstractLicenseBasedOnMultimeter).AvailableForMultiMeter
                    .AvailableForMultimeter += multiMeter.Serial & ", "
                Next
                If .AvailableForMultimeter IsNot Nothing AndAlso .AvailableForMultimeter.Length > 2 Then .AvailableForMultimeter = .AvailableForMultimeter.Substring(0, .AvailableForMultimeter.Length - 2)
            Else
                .AvailableForMultimeter = "-"
            End If

            ' Known license classes get fixed labels. Otherwise the first non-Nothing of
            ' Identifier, Label and Description is used, and the type name comes last.
            If l.GetType Is GetType(Licensing.MultiMeterLicense) Or l.GetType Is GetType(Licensing.SuperWildCardMultiMeterLicense) Then
                .Type = "USB Detector License"
            ElseIf l.GetType Is GetType(Licensing.SoftwareLicense) Then
                .Type = "Software License"
            ElseIf l.GetType Is GetType(Licensing.DetectorLicense) Then
                .Type = "Sensor License"
            ElseIf l.GetType Is GetType(Licensing.FeatureLicense) Then
                .Type = "Feature License"
            ElseIf l.GetType Is GetType(Licensing.LicenseErroneous) Then
                .Type = "Error"
            ElseIf l.Identifier IsNot Nothing Then
                .Type = l.Identifier
            ElseIf l.Label IsNot Nothing Then
                .Type = l.Label
            ElseIf Not l.Description Is Nothing Then
                .Type = l.Description
            Else
                .Type = l.GetType.ToString
            End If

            .Message = l.SignaturCheckMessage

        End With

        Return li
    End Function

    ''' <summary>
    ''' Rebuilds the license list each time the tab becomes visible.
    ''' </summary>
    Private Sub TabItemLicense_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles TabItemLicense.IsVisibleChanged
        If e.NewValue = True Then
            ShowLicenseInfos(Not CheckBoxSuppressLicenses.IsChecked)
        End If
    End Sub

    ''' <summary>
    ''' Changing the suppress option rebuilds the list only while the window is visible; the tab's
    ''' IsVisibleChanged handler covers the first showing.
    ''' </summary>
    Private Sub CheckBoxSuppressLicenses_Checked(sender As Object, e As RoutedEventArgs)
        If Me.IsVisible Then ShowLicenseInfos(Not CheckBoxSuppressLicenses.IsChecked)
    End Sub

    Private Sub CheckBoxSuppressLicenses_Unchecked(sender As Object, e As RoutedEventArgs)
        If Me.IsVisible Then ShowLicenseInfos(Not CheckBoxSuppressLicenses.IsChecked)
    End Sub

    ''' <summary>
    ''' Deletes the selected license after a Yes answer and rebuilds the list. Any error is shown in
    ''' a message box.
    ''' </summary>
    Private Sub ButtonDeleteLicense_Click(sender As Object, e As RoutedEventArgs) Handles ButtonDeleteLicense.Click
        Try
            If ListViewLicenses.SelectedItem Is Nothing Then
                MsgBox("No license selected.")
                Exit Sub
            Else
                If MsgBox("Do you really want to delete this license?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    Exit Sub
                End If

                Measurement.License.DeleteLicense(CType(ListViewLicenses.SelectedItem, LicenseInfos).License)
                ShowLicenseInfos(Not CheckBoxSuppressLicenses.IsChecked)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region "Sensors"

    ''' <summary>
    ''' Sensor chosen in the list, not yet committed; ButtonMarkSensorAsActive_Click makes it the
    ''' connector's current sensor.
    ''' </summary>
    Private _selectedSensor As Sensor
    ''' <summary>
    ''' Calibration chosen for _selectedSensor, not yet committed.
    ''' </summary>
    Private _selectedCalibration As Sensor.Calibration
    ''' <summary>
    ''' True while the sensor tab holds a choice that Save must commit when the tab is left.
    ''' </summary>
    Private _settingsAreDirtySensors As Boolean


    ''' <summary>
    ''' Rebuilds the sensor radio buttons from the connector and clears any pending choice.
    ''' Placeholders are shown when there is no connector or no sensor. Sensors already current are
    ''' pre-checked, and the IR warning shows when any current sensor is of IR type.
    ''' </summary>
    Private Sub ShowSensorInfos()
        ListBoxSensors.Children.Clear()

        ListBoxSensorCalibrations.Children.Clear()
        _selectedCalibration = Nothing
        _selectedSensor = Nothing

        If _measurement.MeasurementConnector Is Nothing Then
            ListBoxSensors.Children.Add(New TextBlock() With {.Text = "No sensor info is available, please connect a detector.", .FontStyle = FontStyles.Italic})
            ListBoxSensorCalibrations.Children.Add(New TextBlock() With {.Text = "Please select a sensor in the sensor list.", .FontStyle = FontStyles.Italic})
            LabelSensorsWarningMessage.Visibility = Windows.Visibility.Collapsed
            Exit Sub
        ElseIf _measurement.MeasurementConnector.SensorInfoExternalChannels.Count = 0 Then
            ListBoxSensors.Children.Add(New TextBlock() With {.Text = "No sensor infos available. Probably no detector is connected or no external sensor data is available.", .FontStyle = FontStyles.Italic})
            ListBoxSensorCalibrations.Children.Add(New TextBlock() With {.Text = "Please select a sensor in the sensor list.", .FontStyle = FontStyles.Italic})
            LabelSensorsWarningMessage.Visibility = Windows.Visibility.Collapsed
            Exit Sub
        End If

        ListBoxSensorCalibrations.Children.Add(New TextBlock() With {.Text = "Please select a sensor in the sensor list.", .FontStyle = FontStyles.Italic})


        For Each sensor As Sensor In _measurement.MeasurementConnector.SensorInfoExternalChannels
            Dim sensorButton As RadioButton = New RadioButton() With {.Content = sensor.Name, .Tag = sensor}

            ' The null sensor is shown by name only; every other sensor also shows its serial.
            If sensor IsNot Sensor.GetNullSensor Then sensorButton.Content &= ", Serial: " & sensor.Serial

            ' The handler is attached before IsChecked is set, so pre-checking a current sensor
            ' selects it and fills its calibrations.
            AddHandler sensorButton.Checked, AddressOf SensorListRadioButtonEventHandler
            ListBoxSensors.Children.Add(sensorButton)
            If _measurement.MeasurementConnector.SensorListContains(_measurement.MeasurementConnector.SensorInfoCurrentSensors, sensor) Then sensorButton.IsChecked = True
        Next
        LabelSensorsWarningMessage.Visibility = Windows.Visibility.Collapsed
        For Each sensor As Sensor In _measurement.MeasurementConnector.SensorInfoCurrentSensors
            If sensor.SensorType = CyriVan.Sensor.SensorTypes.SensorTypeIR Then LabelSensorsWarningMessage.Visibility = Windows.Visibility.Visible
        Next
        ' Reset last, because pre-checking raises SensorsChanged, which marks the tab dirty
        ' although nothing was changed by the user.
        _settingsAreDirtySensors = False
    End Sub

    Private Sub CheckIsDirtySensor()

    End Sub

    ''' <summary>
    ''' Records the checked sensor and always rebuilds the calibration list, so an unchecked button
    ''' also refreshes it.
    ''' </summary>
    Private Sub SensorListRadioButtonEventHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Recover Object
        Dim rb As RadioButton = TryCast(sender, RadioButton)
        Dim sensor As MultiMeterConnector.Sensor

        ' sender is an Object, so Tag is read late-bound; TryCast gives Nothing for a non-sensor
        ' tag.
        sensor = TryCast(sender.tag, MultiMeterConnector.Sensor)

        If If(sender Is Nothing, False, rb.IsChecked) AndAlso Not sensor Is Nothing Then
            _selectedSensor = sensor
            _settingsAreDirtyApplication = True
        End If
        SensorsChanged(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Records the checked calibration and marks the sensor tab dirty. A pre-check done by
    ''' SensorsChanged also comes through here.
    ''' </summary>
    Private Sub CalibrationListRadioButtonEventHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Recover Object
        Dim calibration As MultiMeterConnector.Sensor.Calibration
        Dim rb As RadioButton = TryCast(sender, RadioButton)

        calibration = TryCast(sender.tag, MultiMeterConnector.Sensor.Calibration)

        If If(sender Is Nothing, False, rb.IsChecked) AndAlso Not calibration Is Nothing Then
            _selectedCalibration = calibration
            _settingsAreDirtySensors = True
        End If
    End Sub

    Private Sub ButtonReadSensors_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowSensorInfos()
    End Sub

    ''' <summary>
    ''' Shows the calibrations of the selected sensor, or the placeholder when none is selected. A
    ''' calibration already mapped to the sensor's serial is pre-checked. The list is enabled only
    ''' when there is at least one calibration.
    ''' </summary>
    Private Sub SensorsChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ListBoxSensorCalibrations.Children.Clear()
        _selectedCalibration = Nothing
        ListBoxSensorCalibrations.Children.Add(New TextBlock() With {.Text = "Please select a sensor in the sensor list.", .FontStyle = FontStyles.Italic})
        If Not _selectedSensor Is Nothing Then
            ListBoxSensorCalibrations.Children.Clear()
            ListBoxSensorCalibrations.IsEnabled = False
            If _selectedSensor.Calibrations.Count = 0 Then
                ListBoxSensorCalibrations.Children.Add(New TextBlock() With {.Text = "No Calibrations available", .FontStyle = FontStyles.Italic})
            Else
                For Each cal As Sensor.Calibration In _selectedSensor.Calibrations
                    Dim calibrationButton As RadioButton = New RadioButton() With {.Content = cal.Name, .Tag = cal}
                    ListBoxSensorCalibrations.Children.Add(calibrationButton)
                    AddHandler calibrationButton.Checked, AddressOf CalibrationListRadioButtonEventHandler

                    ' précocher s'il y en a déjà une calibration existante
                    If _measurement.MeasurementConnector.SensorInfoExternalChannelCalibrations.ContainsKey(_selectedSensor.Serial) AndAlso
                        cal Is _measurement.MeasurementConnector.SensorInfoExternalChannelCalibrations(_selectedSensor.Serial) Then
                        calibrationButton.IsChecked = True
                    End If

                    ListBoxSensorCalibrations.IsEnabled = True
                Next
            End If
            ' Inverting the dose ratio is offered only for a real sensor, not for the null sensor.
            If _selectedSensor Is Sensor.GetNullSensor Then
                CheckBoxInvertDoseRatio.IsEnabled = False
            Else
                CheckBoxInvertDoseRatio.IsEnabled = True
            End If
            _settingsAreDirtySensors = True
        End If
    End Sub

    ''' <summary>
    ''' Commits the pending choice. Current sensors are replaced by the selected one, or left empty
    ''' if there is none. The calibration is stored under the sensor's serial, and the invert option
    ''' is copied. The lists are then rebuilt from the committed state and a restart is requested.
    ''' </summary>
    Private Sub ButtonMarkSensorAsActive_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        _measurement.MeasurementConnector.SensorInfoCurrentSensors.Clear()
        If Not _selectedCalibration Is Nothing AndAlso Not _selectedSensor Is Nothing Then
            _measurement.MeasurementConnector.SensorInfoExternalChannelCalibrations(_selectedSensor.Serial) = _selectedCalibration
        End If
        If Not _selectedSensor Is Nothing Then
            _measurement.MeasurementConnector.SensorInfoCurrentSensors.Add(_selectedSensor)
        End If
        _measurement.MeasurementConnector.SensorInfoInvertDoseRatio = CheckBoxInvertDoseRatio.IsChecked
        ShowSensorInfos()   ' efface la calibration choisie
        ' Rebuilds the calibration list for the sensor that ShowSensorInfos pre-checked again.
        SensorsChanged(Nothing, Nothing)
        _measurementHasToBeRenewed = True
        ' Cleared after the rebuild, because SensorsChanged marks the tab dirty again whenever a
        ' sensor is selected.
        _settingsAreDirtySensors = False
    End Sub

    ''' <summary>
    ''' GotFocus bubbles from controls inside the tab; only focus landing on a TabItem triggers a
    ''' rebuild.
    ''' </summary>
    Private Sub TabItemDetectors_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TabItemDetectors.GotFocus
        If e.OriginalSource.GetType Is GetType(TabItem) Then
            ShowSensorInfos()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the sensor list each time the Detectors tab becomes visible.
    ''' </summary>
    Private Sub TabItemDetectors_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles TabItemDetectors.IsVisibleChanged
        If e.NewValue = True Then
            ShowSensorInfos()
        End If
    End Sub

    ''' <summary>
    ''' Throws away the pending choice by rebuilding the lists from the connector's committed state.
    ''' </summary>
    Private Sub ButtonCancelSensor_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowSensorInfos()   ' efface la calibration choisie
    End Sub

#End Region

End Class
