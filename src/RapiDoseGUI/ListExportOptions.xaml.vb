' Shows a window where the user picks what to export from a measurement session and how to format
' it, then writes the result to the clipboard or to a CSV file. The constructor restores the
' control states from My.Settings, builds two fixed item profiles and only then sets _isLoaded.
' Both export buttons go through Export, which checks the input, builds an adjusted
' MeasurementFormat in GetExportFormat and hands it to ExportToClipboard or ExportToFile. Both of
' those call BuildExportString, which drives a MeasurementExporter section by section.
' SetWarnImage keeps the wave check box in step with the export-all choice and flags waves longer
' than 64500 samples.
Imports RapiDoseFoundation

Public Class ListExportOptions

#Region " Enumerations "

    ''' <summary>
    ''' Selects the destination in Export; any value other than these two makes Export throw
    ''' NotSupportedException, which its own Catch turns into a message box.
    ''' </summary>
    Private Enum ExportTarget
        csvFile
        clipboard
    End Enum

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Supplies the session, the current measurement and the base MeasurementFormat. Export checks
    ''' it for Nothing before anything else, but SetWarnImage and GetExportFormat read it directly.
    ''' </summary>
    Private _engine As EngineConnector
    ''' <summary>
    ''' The profile passed in by the caller. It is given to every MeasurementExporter, and it is the
    ''' item list when the current-profile option is chosen or when no item option is checked.
    ''' </summary>
    Private _profile As DisplayProfile
    ''' <summary>
    ''' Built by CreateExportProfile. It is always paired with _internalProfileLastItems, first then
    ''' last, in one DisplayProfileList for the export-profile and all-items options.
    ''' </summary>
    Private _internalProfileFirstItems As DisplayProfile
    Private _internalProfileLastItems As DisplayProfile
    ''' <summary>
    ''' It stays False while the constructor loads the saved settings, so the Checked events fired
    ''' then don't pop up the wave warning box.
    ''' </summary>
    Private _isLoaded As Boolean = False

#End Region

#Region " Constructors "

    ''' <summary>
    ''' InitializeComponent must run before SetSavedSettings because that method sets the controls
    ''' it creates. _engine must be assigned before it too, because setting the check boxes raises
    ''' Checked events that run SetWarnImage, which reads _engine. _isLoaded is set only at the end
    ''' so those events show no message box.
    ''' </summary>
    Public Sub New(ByVal EngineConnector As EngineConnector, ByVal Profile As DisplayProfile)

        MyBase.New()
        Me.InitializeComponent()

        Me._engine = EngineConnector
        Me._profile = Profile

        Me.SetSavedSettings()

        Me.CreateExportProfile()

        Me._isLoaded = True

    End Sub

#End Region

#Region " Exporting "

    ''' <summary>
    ''' Builds two predefined profiles with zero rows and columns. The order of the Add calls is the
    ''' order of each profile's Fields list, so moving a block here reorders the items passed on by
    ''' GetItemsToExport.
    ''' </summary>
    Private Sub CreateExportProfile()

        Dim MyProfile As DisplayProfile
        Dim MyProfileItem As DisplayProfileItem

        MyProfile = New DisplayProfile
        With MyProfile

            .ColumnCount = 0
            .RowCount = 0
            .Name = "Export 1"
            .Predefined = True

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.Label
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.StartTime
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseOUT_uGy
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DAP_nGyM2
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseIN_uGy
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DetectorSerial
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PSDSerial
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.ModalityType
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.KermaRateMax_IN_ugy_s
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.KermaRateMax_OUT_ugy_s
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.XRayTubuCurrent
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.XRAYMAC
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.XRAY_UI
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.XRAYMAS
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.kVp
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_IN_mGycm2
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DoseArea_OUT_mGycm2
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.Duration
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseAllCount
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseTypicalAveragePulseRate
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PULSE_WIDTH_0001
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseAllMaxWidthWidth
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseAllMinWidthWidth
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseAllAverageWidth
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PULSE_WIDTH_SD
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PULSE_Period_Avg
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PULSE_Period_SD
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulsePeriodMin
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulsePeriodMax
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.MeasurementType
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.key
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.MEAS_TIME_SEK
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.HeadModel
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.HeadSerial
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.Tosca
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.ToscaSerial
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.SensorTemp
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.[CType]
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.MSerial
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.MCalDat
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.MCalBy
            .Fields.Add(MyProfileItem)

        End With
        ' Stored before MyProfile is reused for the second profile. Storing it afterwards would
        ' leave both fields pointing at the same object.
        Me._internalProfileFirstItems = MyProfile

        MyProfile = New DisplayProfile
        With MyProfile

            .ColumnCount = 0
            .RowCount = 0
            .Name = "Export 2"
            .Predefined = True

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.LabelID
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DataStart
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DataEnd
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.DataCount
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.SYNCMODE
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PulseSyncPulse
            .Fields.Add(MyProfileItem)

            MyProfileItem = New DisplayProfileItem
            MyProfileItem.ItemType = RapiDoseFoundation.Measurement.ItemTypes.PROTOCOL_VSN
            .Fields.Add(MyProfileItem)

        End With
        ' Holds the second profile, which GetItemsToExport always places after the first.
        Me._internalProfileLastItems = MyProfile

    End Sub

    Private Sub SetSavedSettings()

        With My.Settings
            Me.RadioButtonExportAll.IsChecked = .MeasurementExport_ExportAll
            Me.CheckBoxExportData.IsChecked = .MeasurementExport_ExportData
            Me.CheckBoxExportHeader.IsChecked = .MeasurementExport_ExportHeader
            Me.RadioButtonExportSelected.IsChecked = .MeasurementExport_ExportSelected
            Me.CheckBoxExportWave.IsChecked = .MeasurementExport_ExportWave

            Me.RadioButtonFormatCurrent.IsChecked = .MeasurementExport_ExportFormatCurrent
            Me.RadioButtonFormatEng.IsChecked = .MeasurementExport_ExportFormatEng
            Me.RadioButtonExportItemsAll.IsChecked = .MeasurementExport_ItemsAll
            Me.RadioButtonExportExportProfile.IsChecked = .MeasurementExport_ItemsView
            Me.RadioButtonExportCurrentProfile.IsChecked = .MeasurementExport_ItemsCurrent
            Me.RadioButtonFormatScaleKilo.IsChecked = .MeasurementExport_FormatScaleKilo
            Me.RadioButtonFormatScaleMicro.IsChecked = .MeasurementExport_FormatScaleMicro
            Me.RadioButtonFormatScaleMilli.IsChecked = .MeasurementExport_FormatScaleMilli
            Me.RadioButtonFormatScaleNone.IsChecked = .MeasurementExport_FormatScaleNone
            Me.RadioButtonFormatTimeHour.IsChecked = .MeasurementExport_FormatTimeHour
            Me.RadioButtonFormatTimeMillisecond.IsChecked = .MeasurementExport_FormatTimeMillisecond
            Me.RadioButtonFormatTimeSecond.IsChecked = .MeasurementExport_FormatTimeSecond
            Me.RadioButtonFormatUnitGray.IsChecked = .MeasurementExport_FormatUnitGray
            Me.RadioButtonFormatUnitRoentgen.IsChecked = .MeasurementExport_FormatUnitRoentgen
        End With

    End Sub

    ''' <summary>
    ''' The setting names mirror SetSavedSettings one to one, so a new option has to be added in
    ''' both methods. Save writes the values to the user settings store at once.
    ''' </summary>
    Private Sub SaveSettings()

        With My.Settings
            .MeasurementExport_ExportAll = Me.RadioButtonExportAll.IsChecked
            .MeasurementExport_ExportData = Me.CheckBoxExportData.IsChecked
            .MeasurementExport_ExportHeader = Me.CheckBoxExportHeader.IsChecked
            .MeasurementExport_ExportSelected = Me.RadioButtonExportSelected.IsChecked
            .MeasurementExport_ExportWave = Me.CheckBoxExportWave.IsChecked

            .MeasurementExport_ExportFormatCurrent = Me.RadioButtonFormatCurrent.IsChecked
            .MeasurementExport_ExportFormatEng = Me.RadioButtonFormatEng.IsChecked
            .MeasurementExport_ItemsAll = Me.RadioButtonExportItemsAll.IsChecked
            .MeasurementExport_ItemsView = Me.RadioButtonExportExportProfile.IsChecked
            .MeasurementExport_ItemsCurrent = Me.RadioButtonExportCurrentProfile.IsChecked
            .MeasurementExport_FormatScaleKilo = Me.RadioButtonFormatScaleKilo.IsChecked
            .MeasurementExport_FormatScaleMicro = Me.RadioButtonFormatScaleMicro.IsChecked
            .MeasurementExport_FormatScaleMilli = Me.RadioButtonFormatScaleMilli.IsChecked
            .MeasurementExport_FormatScaleNone = Me.RadioButtonFormatScaleNone.IsChecked
            .MeasurementExport_FormatTimeHour = Me.RadioButtonFormatTimeHour.IsChecked
            .MeasurementExport_FormatTimeMillisecond = Me.RadioButtonFormatTimeMillisecond.IsChecked
            .MeasurementExport_FormatTimeSecond = Me.RadioButtonFormatTimeSecond.IsChecked
            .MeasurementExport_FormatUnitGray = Me.RadioButtonFormatUnitGray.IsChecked
            .MeasurementExport_FormatUnitRoentgen = Me.RadioButtonFormatUnitRoentgen.IsChecked
            .Save()
        End With

    End Sub

    ''' <summary>
    ''' Called by both button handlers. The early Returns still pass through Finally, so the current
    ''' choices are saved even when nothing is exported or an error occurs.
    ''' </summary>
    Private Sub Export(ByVal target As ExportTarget)

        Try

            ' OrElse short-circuits, so each later part of the test only runs after the objects it
            ' dereferences have been found non-Nothing.
            If Me._engine Is Nothing OrElse Me._engine.MyMeasurementSession Is Nothing OrElse Me._engine.MyMeasurementSession.Items.Count = 0 OrElse Me._engine.CurrentMeasurement Is Nothing Then
                MsgBox("No data for export available.")
                Return
            End If

            ' Export stops only when data, header and wave are all unchecked. Header alone is
            ' accepted and produces just the page header in BuildExportString.
            If (Not Me.CheckBoxExportData.IsChecked AndAlso Not Me.CheckBoxExportHeader.IsChecked) AndAlso (Not Me.CheckBoxExportWave.IsChecked) Then
                MsgBox("No parts to export are choosen. Nothing will be done.")
                Return
            End If

            ' Built once here so the clipboard and the file path receive the same adjusted format.
            Dim Format As MeasurementFormat = Me.GetExportFormat

            Select Case target
                Case ExportTarget.clipboard
                    Me.ExportToClipboard(Format)
                Case ExportTarget.csvFile
                    Me.ExportToFile(Format)
                Case Else
                    Throw New System.NotSupportedException
            End Select

        Catch ex As Exception
            ' Catches errors from building the format, building the string and the clipboard. File
            ' write errors are caught in ExportToFile instead.
            MsgBox("Error while exporting: " & ex.Message)
        Finally
            Me.SaveSettings()
        End Try

    End Sub

    ''' <summary>
    ''' Works on the result of Clone rather than on the engine's own MeasurementFormat. If no
    ''' dose-unit button is checked, no dose conversion is applied. Time falls back to seconds and
    ''' scaling falls back to None.
    ''' </summary>
    Private Function GetExportFormat() As MeasurementFormat

        Dim Format As MeasurementFormat = Me._engine.MeasurementFormat.Clone

        'dose unit
        If Me.RadioButtonFormatUnitGray.IsChecked Then
            Format.DoseUnitConversion(MeasurementFormat.ConversionUnits.Gray)
        ElseIf Me.RadioButtonFormatUnitRoentgen.IsChecked Then
            Format.DoseUnitConversion(MeasurementFormat.ConversionUnits.Röntgen)
        End If

        'time unit
        If Me.RadioButtonFormatTimeHour.IsChecked Then
            Format.TimeUnitConversion(MeasurementItemFormat.TimeBases.Hour)
        ElseIf Me.RadioButtonFormatTimeMillisecond.IsChecked Then
            Format.TimeUnitConversion(MeasurementItemFormat.TimeBases.Millisecond)
        Else
            Format.TimeUnitConversion(MeasurementItemFormat.TimeBases.Second)
        End If

        'Scaling
        Dim Scaling As MeasurementItemFormat.FixScalings
        ' Only the scaling value is chosen here. The loop below decides which items receive it.
        If Me.RadioButtonFormatScaleKilo.IsChecked Then
            Scaling = RapiDoseFoundation.MeasurementItemFormat.FixScalings.Kilo
        ElseIf Me.RadioButtonFormatScaleMicro.IsChecked Then
            Scaling = RapiDoseFoundation.MeasurementItemFormat.FixScalings.Micro
        ElseIf Me.RadioButtonFormatScaleMilli.IsChecked Then
            Scaling = RapiDoseFoundation.MeasurementItemFormat.FixScalings.Milli
        Else
            Scaling = RapiDoseFoundation.MeasurementItemFormat.FixScalings.None
        End If

        'fix scale all dose values
        For Each item As KeyValuePair(Of RapiDoseFoundation.Measurement.ItemTypes, MeasurementItemFormat) In Format.Items
            If MeasurementFormat.DoseValueTypesList.Contains(item.Key) Then
                item.Value.ScalingType = MeasurementItemFormat.ScalingTypes.Fix
                item.Value.FixScalingFactor = Scaling
            End If
            ' Both maximum kerma rate items always end with Milli, whatever scaling the user
            ' picked.
            If (item.Key = RapiDoseFoundation.Measurement.ItemTypes.KermaRateMax_OUT_ugy_s) Or (item.Key = RapiDoseFoundation.Measurement.ItemTypes.KermaRateMax_IN_ugy_s) Then
                item.Value.ScalingType = MeasurementItemFormat.ScalingTypes.Fix
                item.Value.FixScalingFactor = MeasurementItemFormat.FixScalings.Milli
            End If
            If (item.Key = RapiDoseFoundation.Measurement.ItemTypes.DAP_nGyM2) Or (item.Key = RapiDoseFoundation.Measurement.ItemTypes.DoseOUT_uGy) Or (item.Key = RapiDoseFoundation.Measurement.ItemTypes.DoseIN_uGy) Or (item.Key = RapiDoseFoundation.Measurement.ItemTypes.KERMA_RATE_IN_mGy) Or (item.Key = RapiDoseFoundation.Measurement.ItemTypes.KERMA_RATE_OUT_mGy) Then
                item.Value.ScalingType = MeasurementItemFormat.ScalingTypes.Fix
                item.Value.FixScalingFactor = MeasurementItemFormat.FixScalings.Kilo
            End If
            ' Only the start time gets a date format. Other date items keep the format taken from
            ' the engine.
            If item.Key = RapiDoseFoundation.Measurement.ItemTypes.StartTime Then
                item.Value.MyDateFormat = MeasurementItemFormat.DateFormats.ShortDateTime
            End If

            ' Text-pair values are written as the fixed words False and True instead of whatever
            ' texts the format held.
            If item.Value.ValueType = MeasurementItemFormat.ValueTypes.TextPair Then
                item.Value.FalseText = "False"
                item.Value.TrueText = "True"
            End If

            ' Applied to every item, so every item ends with Fix scaling. Items not matched above
            ' keep the FixScalingFactor they already had.
            item.Value.ScalingType = MeasurementItemFormat.ScalingTypes.Fix
            ' Set for every item, overriding any digit count carried over from the engine format.
            item.Value.DecimalDigitCount = Integer.MaxValue
        Next

        'update fields
        Format.ItemsToFields()

        ' ItemsToFields has already run on the adjusted Items, so the returned format reflects
        ' every change made in the loop.
        Return Format

    End Function

    ''' <summary>
    ''' The sections are appended in a fixed order: page header, list header, measurements, then
    ''' waves. The list header is written only when both header and data are checked. The culture
    ''' swap covers every exporter call, and Finally restores the old culture even if one of them
    ''' throws.
    ''' </summary>
    Private Function BuildExportString(ByVal fieldSeperator As String, ByVal format As MeasurementFormat) As System.Text.StringBuilder

        Dim result As New System.Text.StringBuilder

        Dim oldCult As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Try
            'eng number format?
            If Me.RadioButtonFormatEng.IsChecked Then
                ' Switching the thread culture affects all culture-dependent formatting on this
                ' thread until Finally. GetStandardFieldSeperator makes the same Eng check, so the
                ' separator and the decimal point stay distinct.
                System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
            End If

            Dim MyExport As MeasurementExporter
            ' The selected option exports only the current measurement. Otherwise the whole
            ' session is passed to the exporter.
            If Me.RadioButtonExportSelected.IsChecked Then
                MyExport = New MeasurementExporter(Me._engine.CurrentMeasurement, fieldSeperator, Me._profile, format)
            Else
                MyExport = New MeasurementExporter(Me._engine.MyMeasurementSession, fieldSeperator, Me._profile, format)
            End If

            'Compile list of Itemtypes to export
            Dim MyList As DisplayProfileList = Me.GetItemsToExport

            'Export Page Header
            If Me.CheckBoxExportHeader.IsChecked Then
                ' Passes this assembly and the one containing RapiDoseAdmin.Startup to
                ' ExportPageHeader.
                Dim AssemblyList As New System.Collections.Generic.List(Of System.Reflection.Assembly)
                AssemblyList.Add(System.Reflection.Assembly.GetAssembly(GetType(ListExportOptions)))
                AssemblyList.Add(System.Reflection.Assembly.GetAssembly(GetType(RapiDoseAdmin.Startup)))

                MyExport.ExportPageHeader(result, MyList, AssemblyList)
            End If

            If Me.CheckBoxExportData.IsChecked Then

                If Me.CheckBoxExportHeader.IsChecked Then MyExport.ExportListHeader(result, MyList)
                MyExport.ExportMeasurements(result, MyList)
            End If


            'Export waves
            If Me.CheckBoxExportWave.IsChecked Then
                ' Waves always use the exporter's own WaveItemsDisplayProfile, not the item list
                ' chosen by the user.
                MyExport.ExportWaves(result, New DisplayProfileList(MeasurementExporter.WaveItemsDisplayProfile))
            End If

        Finally
            System.Threading.Thread.CurrentThread.CurrentCulture = oldCult
        End Try

        Return result

    End Function

    ''' <summary>
    ''' The three options map to these three branches. The Else branch also catches the case where
    ''' no item option is checked, which falls back to the caller's profile.
    ''' </summary>
    Private Function GetItemsToExport() As DisplayProfileList

        Dim MyList As DisplayProfileList
        If Me.RadioButtonExportItemsAll.IsChecked Then
            MyList = MeasurementExporter.GetDisplayProfileListWithAllItems(New DisplayProfileList(Me._internalProfileFirstItems, Me._internalProfileLastItems))
        ElseIf Me.RadioButtonExportExportProfile.IsChecked Then
            MyList = New DisplayProfileList(Me._internalProfileFirstItems, Me._internalProfileLastItems)
        Else
            MyList = New DisplayProfileList(Me._profile)
        End If

        Return MyList

    End Function

    ''' <summary>
    ''' Picks a field separator that cannot clash with the decimal separator: "." gives ",", and
    ''' anything else gives ";". Example: with Eng checked, the invariant "." gives ","; under a
    ''' culture whose decimal separator is ",", the result is ";". Only these two strings are ever
    ''' returned.
    ''' </summary>
    Private Function GetStandardFieldSeperator() As String

        Dim tmpString As String

        If Me.RadioButtonFormatEng.IsChecked Then
            tmpString = System.Globalization.CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator
        Else
            tmpString = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
        End If

        If (tmpString = ".") Then
            Return ","
        End If

        Return ";"

    End Function

#Region " Exporting to ... "

    ''' <summary>
    ''' The clipboard always gets tab-separated text, whatever the culture or Eng setting. Clipboard
    ''' errors propagate to Export's Catch.
    ''' </summary>
    Private Sub ExportToClipboard(ByVal format As MeasurementFormat)

        Dim result As System.Text.StringBuilder
        Dim fieldSeperator As String = ControlChars.Tab

        result = Me.BuildExportString(fieldSeperator, format)

        System.Windows.Clipboard.SetText(result.ToString)

    End Sub

    ''' <summary>
    ''' The first filter offers the culture-based separator and the second offers tab.
    ''' GetStandardFieldSeperator returns only ";" or ",", so one of the first two branches is
    ''' always taken.
    ''' </summary>
    Private Sub ExportToFile(ByVal format As MeasurementFormat)

        Dim result As System.Text.StringBuilder
        Dim fieldSeperator As String = GetStandardFieldSeperator()

        Dim MyFilter As New Microsoft.Win32.SaveFileDialog
        If fieldSeperator = ";" Then
            MyFilter.Filter = "Semicolon Separated Values (*.csv)|*.csv|Tab Separated Values (*.csv)|*.csv"
        ElseIf fieldSeperator = "," Then
            MyFilter.Filter = "Comma Separated Values (*.csv)|*.csv|Tab Separated Values (*.csv)|*.csv"
        Else : Throw New System.NotSupportedException("That was unexpected...")
        End If

        MyFilter.DefaultExt = "csv"
        ' ShowDialog returns a nullable Boolean. Cancel or Nothing skips the export, yet Export
        ' still saves the settings and the caller still closes the window.
        If MyFilter.ShowDialog() Then
            Dim MyPath As String = MyFilter.FileName
            ' FilterIndex is 1-based: 1 keeps the separator computed above, and 2 switches to tab
            ' before the string is built.
            Select Case MyFilter.FilterIndex
                Case 0 : Throw New System.NotSupportedException("Filter not defined.")
                Case 1
                Case 2 : fieldSeperator = ControlChars.Tab
                Case 3
                Case Else : Throw New System.NotSupportedException("Filter not defined.")
            End Select

            ' Built only after the dialog, because the chosen filter can change the separator.
            ' Errors here go to Export's Catch, not to the Try below.
            result = Me.BuildExportString(fieldSeperator, format)

            Try
                ' The StreamWriter path constructor overwrites an existing file and writes UTF-8.
                ' A failure here shows its own message and does not reach Export's handler.
                Dim sw As New System.IO.StreamWriter(MyPath)
                sw.Write(result.ToString)
                sw.Close()
                sw.Dispose()
            Catch ex As Exception
                MsgBox("Error while exporting to file: " & ex.Message)
            End Try
        End If

    End Sub

#End Region

#End Region

#Region " Eventhandlers "

    ''' <summary>
    ''' Close runs after Export however it ended, including the no-data and nothing-chosen messages.
    ''' </summary>
    Private Sub ButtonClipboard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonExportToClipboard.Click
        Me.Export(ExportTarget.clipboard)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Same flow as the clipboard button. Cancelling the file dialog still closes the window.
    ''' </summary>
    Private Sub ButtonFile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonExportToFile.Click
        Me.Export(ExportTarget.csvFile)
        Me.Close()
    End Sub

    Private Sub SetWarnImage() Handles RadioButtonExportAll.Unchecked, RadioButtonExportAll.Checked, CheckBoxExportWave.Unchecked, CheckBoxExportWave.Checked
        If Me.RadioButtonExportAll.IsChecked Then
            Me.CheckBoxExportWave.IsChecked = False
            Me.CheckBoxExportWave.IsEnabled = False
        Else
            Me.CheckBoxExportWave.IsEnabled = True
        End If

        If CheckBoxExportWave.IsChecked Then
            ' Starts at Integer.MinValue, so with no waves the value stays below the threshold and
            ' the warning stays hidden.
            Dim longestWave As Integer = Integer.MinValue

            If Me.RadioButtonExportAll.IsChecked Then
                'look for biggest wave
                For Each measurement As RapiDoseFoundation.Measurement In Me._engine.MyMeasurementSession.Items
                    For Each Wave As Wave In measurement.Waves
                        If Wave.Samples.Length > longestWave Then longestWave = Wave.Samples.Length
                    Next
                Next

            Else
                ' When no measurement is current, no wave is examined and the warning is hidden.
                If Me._engine.CurrentMeasurement IsNot Nothing Then
                    For Each Wave As Wave In Me._engine.CurrentMeasurement.Waves
                        If Wave.Samples.Length > longestWave Then longestWave = Wave.Samples.Length
                    Next
                End If

            End If
            'check for biggest wave
            If longestWave > 64500 Then
                Me.ImageWaveWarning.Visibility = Windows.Visibility.Visible
                ' _isLoaded stops this box from appearing while the constructor restores the saved
                ' check states.
                If Me._isLoaded Then MsgBox(Me.ImageWaveWarning.ToolTip, vbExclamation Or vbOKOnly, "Warning")
            Else
                Me.ImageWaveWarning.Visibility = Windows.Visibility.Hidden
            End If
        Else
            Me.ImageWaveWarning.Visibility = Windows.Visibility.Hidden
        End If


    End Sub

    ''' <summary>
    ''' Shows the tooltip text of the clicked element, the warning image, in a message box.
    ''' </summary>
    Private Sub ImageWaveWarning_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ImageWaveWarning.MouseUp
        MsgBox(CType(sender, System.Windows.FrameworkElement).ToolTip)
    End Sub

#End Region

End Class
