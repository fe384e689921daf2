Imports RapiDoseFoundation
Imports Microsoft.Win32

''' <summary>
''' The measuring page: hosts the profile, wave and list views with their menu buttons, owns the
''' engine connector, starts and stops the meter, and handles the session files (save, open,
''' append, auto-save) and the per-measurement extras (user set data, sounds, speech).
''' </summary>
Public Class Measurement

    ''' <summary>
    ''' Numbering starts at 1, so the default value 0 matches no view, and the View setter ignores
    ''' it.
    ''' </summary>
    Public Enum ViewsEnum
        ProfileView = 1
        WaveView = 2
        ListView = 3
    End Enum

    Public Event ViewChanged(ByVal sender As Object, ByVal view As ViewsEnum)

    ''' <summary>
    ''' WithEvents is what lets the MeasurementNew and MeasurementFinished handlers below bind
    ''' through their Handles clauses.
    ''' </summary>
    Private WithEvents _measurementConnector As EngineConnector
    Private ReadOnly _parentWindow As Window
    ''' <summary>
    ''' Each view is created once and kept. Switching back shows the same instance with its state.
    ''' </summary>
    Private ReadOnly _views As New Dictionary(Of ViewsEnum, Measurement_AbstractView)
    Private ReadOnly _multiMeterInitHandler As Action
    Private _view As ViewsEnum
    ''' <summary>
    ''' Is True from OpenSession until the session's opened event or error event arrives. While it
    ''' is True, incoming files are queued instead of loaded.
    ''' </summary>
    Private _sessionIsOpening As Boolean
    ''' <summary>
    ''' Stays True once the log settings have been applied to a meter, so they are not applied again
    ''' on later starts.
    ''' </summary>
    Private _logFileIsSet As Boolean
    Private ReadOnly _filesToAppendAfterOpen As New List(Of String)
    ''' <summary>
    ''' Maps each session to the files in the auto-save folder that belong to it. Entry 0 is the
    ''' file AutoSave overwrites.
    ''' </summary>
    Private ReadOnly _autoSaveFiles As New Dictionary(Of MeasurementSession, List(Of String))

    ''' <summary>
    ''' Shared across pages. When it is Nothing, meter registration and licensed kV sets are
    ''' skipped.
    ''' </summary>
    Public Shared Property License As Licensing.Licenses
    Public Property TextToSpeech As TextToSpeech
    Public Property ManualMeasurementStopPerformed As Boolean

    Public Sub New(ByVal view As ViewsEnum, ByVal window As Window)
        InitializeComponent()
        _parentWindow = window
        ' The delegate is created once, so every caller of MultiMeterInitHandler gets the same
        ' instance.
        _multiMeterInitHandler = AddressOf MultiMeterInit
        ' The engine gets this page's Dispatcher.
        _measurementConnector = New EngineConnector(New MultiMeterEngine(Dispatcher))

        _views.Add(ViewsEnum.ProfileView, New Measurement_ProfilView(Me))
        _views.Add(ViewsEnum.WaveView, New Measurement_WaveView(Me))
        _views.Add(ViewsEnum.ListView, New Measurement_ListView(Me))

        With window.CommandBindings
            ' Binding on the window makes the commands work from anywhere in it. The three
            ' commands that use HasMeasurement_CanExecute are disabled while there is no current
            ' measurement. Save, Load and Screenshot have no CanExecute and stay enabled.
            .Add(New CommandBinding(RapidoseCommands.SwitchCurrentMeasurementNext, Sub(s, e) SwitchMeasurement(1), AddressOf HasMeasurement_CanExecute))
            .Add(New CommandBinding(RapidoseCommands.SwitchCurrentMeasurementPrevious, Sub(s, e) SwitchMeasurement(-1), AddressOf HasMeasurement_CanExecute))
            .Add(New CommandBinding(RapidoseCommands.DeleteCurrentMeasurement, AddressOf DeleteCurrentMeasurement_Executed, AddressOf HasMeasurement_CanExecute))
            .Add(New CommandBinding(RapidoseCommands.SessionSave, Sub(s, e) SaveSession(False)))
            .Add(New CommandBinding(RapidoseCommands.SessionLoad, AddressOf SessionLoad_Executed))
            ' The screenshot command reuses the views' shared screen-capture button by raising its
            ' Click event.
            .Add(New CommandBinding(RapidoseCommands.MeasurementScreenshot, Sub(s, e) Measurement_AbstractView.SubMenuButtonScreenCapture.Button.RaiseEvent(New RoutedEventArgs(Primitives.ButtonBase.ClickEvent))))
        End With

        AddHandler MeasurementSession.NewMeasurementSessionOpened, AddressOf MeasurementSession_NewMeasurementSessionOpened
        AddHandler MeasurementSession.ErrorOccoured, AddressOf MeasurementSession_ErrorOccoured

        ' Goes through the property so the menus are filled and ViewChanged is raised. This must
        ' come after _views is filled, because the setter ignores keys it does not have.
        Me.View = view
    End Sub

#Region " Properties "

    Public ReadOnly Property MeasurementConnector As EngineConnector
        Get
            Return _measurementConnector
        End Get
    End Property

    Public ReadOnly Property ParentWindow As Window
        Get
            Return _parentWindow
        End Get
    End Property

    ''' <summary>
    ''' Connects the meter if needed and starts measuring, or stops an active measurement and takes
    ''' the meter offline (the start button then starts it again). Called with BeginInvoke, so it
    ''' runs on a pool thread.
    ''' </summary>
    Public ReadOnly Property MultiMeterInitHandler As Action
        Get
            Return _multiMeterInitHandler
        End Get
    End Property

    ''' <summary>
    ''' Shows the view with its menu buttons. The shared buttons of the views move with it.
    ''' </summary>
    Public Property View As ViewsEnum
        Get
            Return _view
        End Get
        Set(ByVal value As ViewsEnum)
            If Not _views.ContainsKey(value) Then Exit Property
            _view = value
            Dim current As Measurement_AbstractView = _views(value)
            ' The panels are emptied first, because the shared buttons are re-added to the same
            ' panels, and a WPF element already in a panel cannot be added a second time.
            For Each panel As Panel In {MenuLeftTop, MenuLeftBottom, MenuRightTop, MenuRightBottom}
                panel.Children.Clear()
            Next
            For Each item As UIElement In current.MenuItemsLeftTop : MenuLeftTop.Children.Add(item) : Next
            For Each item As UIElement In current.MenuItemsLeftBottom : MenuLeftBottom.Children.Add(item) : Next
            For Each item As UIElement In current.MenuItemsRightTop : MenuRightTop.Children.Add(item) : Next
            For Each item As UIElement In current.MenuItemsRightBottom : MenuRightBottom.Children.Add(item) : Next
            ViewHost.Content = current
            RaiseEvent ViewChanged(Me, value)
        End Set
    End Property

#End Region

#Region " Meter "

    Private Sub MultiMeterInit()
        Dim engine As IRapiDoseEngine = _measurementConnector.Engine
        Try
            ' Acts as a toggle: when a measurement is active, this call only disconnects and
            ' returns.
            If engine.MeasurementIsActive Then
                engine.Disconnect()
                Exit Sub
            End If
            Dim meterEngine As IMultiMeterEngine = TryCast(engine, IMultiMeterEngine)
            ' Applies the settings at the first call where a meter exists. Calls without a meter
            ' leave the flag unset and try again next time.
            If Not _logFileIsSet AndAlso meterEngine IsNot Nothing AndAlso meterEngine.MultiMeter IsNot Nothing Then
                ' Program_UseLogfile takes effect once per program run.
                _logFileIsSet = True
                With My.Settings.ApplicationSettings
                    meterEngine.MultiMeter.LogEnabled = CBool(.Item("Program_UseLogfile").Value)
                    If CBool(.Item("Program_UseLogfile").Value) Then meterEngine.MultiMeter.SetLogFile(IO.Path.Combine(CStr(.Item("Program_LogFilePath").Value), "MultiMeter.log"))
                End With
            End If
            ' Connects only when not online. A failed Connect returns without a message.
            If engine.GetStates().OnlineState <> MultiMeterConnector.State.OnlineStates.Online Then
                If Not engine.Connect() Then Exit Sub
            End If

            If meterEngine IsNot Nothing AndAlso meterEngine.MultiMeter IsNot Nothing Then
                Dim meter As MultiMeterConnector.MultiMeter = meterEngine.MultiMeter
                Dim serial As String = meter.Configuration.Detector.Serial
                If License IsNot Nothing Then
                    ' The connected meter becomes known, and its licensed kV sets go to the detector.
                    License.AddMultimeterToKnownList(serial)
                    ' Converts each licensed set for this serial from the licence record to engine
                    ' parameters to a coefficient set, on every start.
                    meter.Configuration.SetExternalCoefficientSets(
                        From l In License.KVCoefficientLicenses(serial) Select New kVLicenseData.KVSync(l.KVSyncSet).ToKVCoefficientSet())
                End If
                meter.Measure.SampleInterval = CInt(My.Settings.ApplicationSettings("Measure_SampleRate").Value)
            End If

            ' External sensors are configured from the connector before either start path runs.
            engine.ConfigureExternalSensors(_measurementConnector.SensorInfoCurrentSensors, _measurementConnector.SensorInfoExternalChannelCalibrations, _measurementConnector.SensorInfoInvertDoseRatio)
            With My.Settings.ApplicationSettings
                ' The raw file name carries the time only to the second, so two starts within one
                ' second get the same name.
                If meterEngine IsNot Nothing AndAlso CBool(.Item("Measurement_SaveRawData").Value) Then
                    ' The meter records its raw data into the raw data folder, one file a start.
                    meterEngine.MultiMeter.Measure.Start(True, IO.Path.Combine(CStr(.Item("Measurement_RawDataPath").Value), "RawData_" & Now.ToString("yyyyMMdd_HHmmss") & ".txt"))
                Else
                    engine.StartMeasurement()
                End If
                ' The trigger sensitivity can only be set while the meter measures.
                If meterEngine IsNot Nothing AndAlso engine.MeasurementIsActive Then
                    ' Enum.Parse throws ArgumentException for a setting text that names no
                    ' TriggerSensitivity member. The Catch below shows it.
                    meterEngine.MultiMeter.Measure.TriggerSensitivity = CType([Enum].Parse(GetType(MultiMeterConnector.TriggerSensitivity), .Item("Measure_TriggerSensitivity").Value.ToString), MultiMeterConnector.TriggerSensitivity)
                End If
            End With
        Catch ex As Exception
            Dispatcher.BeginInvoke(New Action(Sub() ErrorMessage.Show(ex, "The meter could not be started or stopped: " & ex.Message)))
        End Try
    End Sub

#End Region

#Region " Measurement events "

    Private Sub _measurementConnector_MeasurementNew(ByVal newMeasurement As RapiDoseFoundation.Measurement) Handles _measurementConnector.MeasurementNew
        ' User set data is applied first, before the flag reset and the start beep.
        ApplyUserSetData(newMeasurement)
        ManualMeasurementStopPerformed = False
        If CBool(My.Settings.ApplicationSettings("Measure_UseSound").Value) Then Beep(400)
    End Sub

    Private Sub _measurementConnector_MeasurementFinished(ByVal finishedMeasurement As RapiDoseFoundation.Measurement) Handles _measurementConnector.MeasurementFinished
        If CBool(My.Settings.ApplicationSettings("Measure_UseSound").Value) Then Beep(1200)
        ' Speaks only when there is a formatted current measurement: the kVp result, then the
        ' internal dose result.
        If TextToSpeech IsNot Nothing AndAlso _measurementConnector.CurrentFormattedMeasurement IsNot Nothing Then
            With _measurementConnector.CurrentFormattedMeasurement
                TextToSpeech.Speak(.kVp.Result & ", " & .InternalDose.Result)
            End With
        End If
        ' Auto-save runs after every finished measurement, so the auto-save file always holds the
        ' whole session up to the last measurement.
        If CBool(My.Settings.ApplicationSettings("Program_AutoSave").Value) Then AutoSave()
    End Sub

    ''' <summary>
    ''' Two short beeps off the UI thread: low for a start, high for a stop.
    ''' </summary>
    Private Shared Sub Beep(ByVal frequency As Integer)
        ' Task.Run keeps the two 120 ms beeps, about a quarter second in all, from blocking the
        ' caller.
        Task.Run(Sub()
                     Console.Beep(frequency, 120)
                     Console.Beep(frequency, 120)
                 End Sub)
    End Sub

    ''' <summary>
    ''' A new measurement gets the user set data marked as default in ChangeUserSetData, or else,
    ''' when set up, the data of the measurement before it.
    ''' </summary>
    Private Sub ApplyUserSetData(ByVal target As RapiDoseFoundation.Measurement)
        Dim items = _measurementConnector.MyMeasurementSession.Items
        ' The default set wins over copying. Copying needs the target to have a predecessor:
        ' IndexOf is 0 for the first item and -1 when the target is not in the session, and both
        ' skip copying.
        If CBool(My.Settings.ApplicationSettings("List_UserSetDataIsDefaultForNew").Value) Then
            With My.Settings
                SetUserSetData(target, .UserSetData_kV, .UserSetData_mA, .UserSetData_mAs, .UserSetData_Time, .UserSetData_SSD, .UserSetData_Location, .UserSetData_Comment)
            End With
        ElseIf CBool(My.Settings.ApplicationSettings("List_UserSetDataCopieFromLast").Value) AndAlso items.IndexOf(target) > 0 Then
            ' Picks the predecessor by list position, not by time.
            With items(items.IndexOf(target) - 1)
                SetUserSetData(target, .UserSetkV.Value, .UserSetmA.Value, .UserSetmAs.Value, .UserSetTime.Value, .UserSetSSD.Value, .UserLocation.Value, .UserComment.Value)
            End With
        End If
    End Sub

    ''' <summary>
    ''' The values are positional, in the order kV, mA, mAs, Time, SSD, Location, Comment, matching
    ''' the targets array. Extra values are ignored; fewer than seven throw
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared Sub SetUserSetData(ByVal target As RapiDoseFoundation.Measurement, ByVal ParamArray values() As Object)
        Dim targets() As MeasurementItem = {target.UserSetkV, target.UserSetmA, target.UserSetmAs, target.UserSetTime, target.UserSetSSD, target.UserLocation, target.UserComment}
        For i As Integer = 0 To targets.Length - 1
            ' Nothing or blank values are skipped, so that target keeps its value and activity. If
            ' only kV "80" and a comment are given, only those two become active.
            If values(i) IsNot Nothing AndAlso values(i).ToString.Trim <> "" Then
                targets(i).Value = values(i)
                targets(i).IsActive = True
            End If
        Next
    End Sub

#End Region

#Region " Commands "

    Private Sub HasMeasurement_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = _measurementConnector.CurrentMeasurement IsNot Nothing
    End Sub

    Private Sub SwitchMeasurement(ByVal offset As Integer)
        Dim items = _measurementConnector.MyMeasurementSession.Items
        ' IndexOf gives -1 when the current measurement is not in the session. Next then moves to
        ' item 0, and Previous gives -2, so nothing changes.
        Dim i As Integer = items.IndexOf(_measurementConnector.CurrentMeasurement) + offset
        ' Nothing changes at either end of the list; it does not wrap around.
        If i >= 0 AndAlso i < items.Count Then _measurementConnector.CurrentMeasurement = items(i)
    End Sub

    Private Sub DeleteCurrentMeasurement_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If MsgBox("Do you really want to delete this measurement?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Deletion Warning") = MsgBoxResult.Ok Then
            _measurementConnector.MyMeasurementSession.Items.Remove(_measurementConnector.CurrentMeasurement)
        End If
    End Sub

    Private Sub MenuItemUserSetData_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MenuItemUserSetData.Click
        If _measurementConnector.CurrentMeasurement Is Nothing Then Exit Sub
        Dim dialog As New ChangeUserSetData(_measurementConnector.CurrentMeasurement) With {.Owner = _parentWindow}
        dialog.ShowDialog()
        ' Refreshes whatever the dialog returned, so the views show any change to the user set
        ' data.
        _measurementConnector.Refresh()
    End Sub

#End Region

#Region " Session files "

    Private Function SessionFilter() As String
        Dim extension As String = My.Settings.ProgramSettings_ExtensionSession
        ' The filter pairs a description with a pattern. For an extension X it gives one entry for
        ' *X and one for all files.
        Return "Measurement Session (*" & extension & ")|*" & extension & "|All Files|*.*"
    End Function

    Private Sub SaveSession(ByVal saveAs As Boolean)
        Dim session As MeasurementSession = _measurementConnector.MyMeasurementSession
        Try
            ' A session without a file name goes through the dialog even for a plain save.
            If saveAs OrElse session.FileName = "" Then
                Dim dialog As New SaveFileDialog() With {.Filter = SessionFilter(), .DefaultExt = My.Settings.ProgramSettings_ExtensionSession}
                If My.Settings.ProgramSettings_SavePath.Trim <> "" Then dialog.InitialDirectory = My.Settings.ProgramSettings_SavePath.Trim
                If dialog.ShowDialog(_parentWindow) <> True Then Exit Sub
                session.SaveAs(dialog.FileName)
                ' The folder is remembered only after the save has succeeded.
                My.Settings.ProgramSettings_SavePath = IO.Path.GetDirectoryName(dialog.FileName)
            Else
                session.Save()
            End If
            ' Auto-save files are removed only when the save succeeded; an exception skips this.
            DeleteAutoSavedMeasurements(session)
        Catch ex As Exception
            ErrorMessage.Show(ex, "The measurement session could not be saved: " & ex.Message)
        End Try
    End Sub

    Private Sub MenuItemSaveAs_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MenuItemSaveAs.Click
        SaveSession(True)
    End Sub

    Private Function AskForSessionFiles(ByVal multiselect As Boolean) As String()
        Dim dialog As New OpenFileDialog() With {.Filter = SessionFilter(), .Multiselect = multiselect}
        If My.Settings.ProgramSettings_SavePath.Trim <> "" Then dialog.InitialDirectory = My.Settings.ProgramSettings_SavePath.Trim
        ' Cancelling gives an empty array, so the callers' loops run zero times.
        If dialog.ShowDialog(_parentWindow) <> True Then Return New String() {}
        ' FileName is the first selected file, and its folder becomes the next start folder.
        My.Settings.ProgramSettings_SavePath = IO.Path.GetDirectoryName(dialog.FileName)
        Return dialog.FileNames
    End Function

    Private Sub SessionLoad_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim session As MeasurementSession = _measurementConnector.MyMeasurementSession
        ' Asks only when there is something unsaved. An empty or saved session is replaced without
        ' a question.
        If Not session.SessionIsSaved AndAlso session.Items.Count > 0 AndAlso
            MsgBox("Your measurement session has not been saved. Do you want to open another one anyway?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Not Saved") <> MsgBoxResult.Yes Then Exit Sub
        For Each fileName As String In AskForSessionFiles(False)
            OpenSession(fileName)
        Next
    End Sub

    Private Sub MenuItemAppend_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MenuItemAppend.Click
        For Each fileName As String In AskForSessionFiles(True)
            _measurementConnector.MyMeasurementSession.AddFileToAppend(fileName, Dispatcher)
        Next
    End Sub

    ''' <summary>
    ''' Loads a session file: into the empty session it is opened, otherwise appended. Files that
    ''' come while a session is being opened are appended to it once it is there.
    ''' </summary>
    Public Sub LoadMeasurementSession(ByVal fileName As String)
        If String.IsNullOrEmpty(fileName) Then Exit Sub
        ' While a session is opening, the file is queued and appended once the new session is in
        ' place.
        If _sessionIsOpening Then
            _filesToAppendAfterOpen.Add(fileName)
        ElseIf _measurementConnector.MyMeasurementSession.Items.Count = 0 Then
            OpenSession(fileName)
        Else
            _measurementConnector.MyMeasurementSession.AddFileToAppend(fileName, Dispatcher)
            ' An appended file from the auto-save folder is tied to the current session, so saving
            ' that session deletes it.
            RememberAutoSaveFile(_measurementConnector.MyMeasurementSession, fileName)
        End If
    End Sub

    Private Sub OpenSession(ByVal fileName As String)
        ' The flag is set before Open, because the opened or error event arrives later and clears
        ' it.
        _sessionIsOpening = True
        MeasurementSession.Open(IO.Path.GetFullPath(fileName), Dispatcher)
    End Sub

    Private Sub MeasurementSession_NewMeasurementSessionOpened(ByVal sender As Object, ByVal e As SessionOpenedEventArgs)
        _sessionIsOpening = False
        ' An empty FileName on the opened session marks an open that failed.
        If e.Session.FileName = "" Then
            ' The file failed to open (its error is shown): the session stays, the queued files load anew.
            Dim queued As New List(Of String)(_filesToAppendAfterOpen)
            _filesToAppendAfterOpen.Clear()
            For Each fileName As String In queued : LoadMeasurementSession(fileName) : Next
            Exit Sub
        End If
        ' A session opened from the auto-save folder loses its file name. A plain save then asks
        ' for a name instead of overwriting the auto-save file, and that file is deleted after the
        ' save.
        If RememberAutoSaveFile(e.Session, e.Session.FileName) Then e.Session.FileName = ""
        _measurementConnector.MyMeasurementSession = e.Session
        ' Queued files are appended in the order they arrived, each recorded when it comes from
        ' the auto-save folder.
        For Each fileName As String In _filesToAppendAfterOpen
            e.Session.AddFileToAppend(fileName, Dispatcher)
            RememberAutoSaveFile(e.Session, fileName)
        Next
        _filesToAppendAfterOpen.Clear()
    End Sub

    Private Sub MeasurementSession_ErrorOccoured(ByVal sender As Object, ByVal e As IO.ErrorEventArgs)
        ' The queue is not cleared here, so files waiting on the failed open are appended at the
        ' next successful open.
        _sessionIsOpening = False
        ErrorMessage.Show(e.GetException, "The measurement session could not be loaded: " & e.GetException.Message)
    End Sub

#End Region

#Region " Auto-save "

    Private Shared Function AutoSavePath() As String
        ' The auto-save folder is the subfolder named in the settings, under the user's local
        ' application data.
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), My.Settings.ProgramSettings_PathAutoSave)
    End Function

    ''' <summary>
    ''' A loaded file from the auto-save folder belongs to the session it went into, so saving
    ''' that session removes it. Returns True for such a file.
    ''' </summary>
    Private Function RememberAutoSaveFile(ByVal session As MeasurementSession, ByVal fileName As String) As Boolean
        ' Compares the file's folder with the auto-save folder as full paths, with trailing
        ' separators trimmed and case ignored. So "…\Local\Sub\" and "…\local\sub" count as the
        ' same folder.
        If Not String.Equals(IO.Path.GetDirectoryName(IO.Path.GetFullPath(fileName)).TrimEnd("\"c, "/"c), AutoSavePath().TrimEnd("\"c, "/"c), StringComparison.OrdinalIgnoreCase) Then Return False
        ' Duplicate names are not checked, so the same file can be listed twice.
        If Not _autoSaveFiles.ContainsKey(session) Then _autoSaveFiles.Add(session, New List(Of String))
        _autoSaveFiles(session).Add(fileName)
        Return True
    End Function

    ''' <summary>
    ''' Writes a copy of the session to its file in the auto-save folder; the session keeps its
    ''' own file name and saved state.
    ''' </summary>
    Private Sub AutoSave()
        Dim session As MeasurementSession = _measurementConnector.MyMeasurementSession
        Try
            IO.Directory.CreateDirectory(AutoSavePath())
            ' The first auto-save of a session names a new file with a millisecond timestamp.
            ' Later auto-saves overwrite entry 0, which is the loaded auto-save file when the
            ' session came from one.
            If Not _autoSaveFiles.ContainsKey(session) Then
                RememberAutoSaveFile(session, IO.Path.Combine(AutoSavePath(), "AutoSave_" & Now.ToString("yyyyMMdd_HHmmss_fff") & My.Settings.ProgramSettings_ExtensionSession))
            End If
            ' SaveAs is called on a clone so that it cannot change the live session.
            CType(session.Clone(), MeasurementSession).SaveAs(_autoSaveFiles(session)(0))
        Catch ex As Exception
            ErrorMessage.Show(ex, "The measurements could not be saved automatically: " & ex.Message)
        End Try
    End Sub

    Public Sub DeleteAutoSavedMeasurements(ByVal session As MeasurementSession)
        If session Is Nothing OrElse Not _autoSaveFiles.ContainsKey(session) Then Exit Sub
        ' Delete failures are ignored, and the list is dropped anyway, so a file that could not be
        ' deleted is no longer tracked.
        For Each fileName As String In _autoSaveFiles(session)
            Try
                IO.File.Delete(fileName)
            Catch ex As Exception
            End Try
        Next
        _autoSaveFiles.Remove(session)
    End Sub

#End Region

End Class
