Imports System.Text
Imports System.Threading
Imports System.Collections.ObjectModel

''' <summary>
''' This class implements the export of measruement values to a CSV string
''' </summary>
''' <remarks>
''' The export is implement the same as the display in the Table (Measurement review screen)
''' 1. Each formatted item is converted to a string
''' 2. Newline characters are replaced by spaces
''' 3. Strings are appended to a CSV string
''' </remarks>
Public Class MeasurementExporter
    ''' <summary>
    ''' List of all item typs, which are NOT copied to the Clipoard
    ''' </summary>
    ''' <remarks>
    ''' for Rapidose special rows and nonValue etc.
    ''' </remarks>
    Public Shared DontExportItemTypes() As Measurement.ItemTypes = {Measurement.ItemTypes.LineBreak, _
                                                                   Measurement.ItemTypes.UserEditButton, _
                                                                   Measurement.ItemTypes.None, _
                                                                   Measurement.ItemTypes.PulseIndex, _
                                                                   Measurement.ItemTypes.PulseSection, _
                                                                   Measurement.ItemTypes.InternalDoseChannelPulseDose, _
                                                                   Measurement.ItemTypes.InternalDoseChannelPulseDoseRate, _
                                                                   Measurement.ItemTypes.ExternalDoseChannelPulseDose, _
                                                                   Measurement.ItemTypes.ExternalDoseChannelPulseDoseRate, _
                                                                   Measurement.ItemTypes.TimeTrigger, _
                                                                   Measurement.ItemTypes.InternalDoseChannelOnlineRate, _
                                                                   Measurement.ItemTypes.ExternalDoseChannelOnlineRate, _
                                                                   Measurement.ItemTypes.PulseDuration, _
                                                                   Measurement.ItemTypes.PulseIsTypical}

    ''' <summary>
    ''' List of all wavesm which WILL BE copied to the clipboard
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared WaveExportItemTypes() As Measurement.ItemTypes = {Measurement.ItemTypes.InternalDoseRateWave, Measurement.ItemTypes.InternalkVWave, Measurement.ItemTypes.ExternalDoseRateWave, Measurement.ItemTypes.ExternalkVWave, Measurement.ItemTypes.ScopeWave}

#Region "PropertyDelegates"

    ''' <summary>
    ''' Holds cached formatted items for display profiles, so that the formatting is not redone for each item
    ''' when it is called multiple times (what is the case)! 
    ''' </summary>
    ''' <remarks></remarks>
    Private _formatedMeasurementCache As New Dictionary(Of DisplayProfileList, Dictionary(Of Measurement, FormattedMeasurementItemList))
    Private _exportFormat As MeasurementFormat

    ''' <summary>
    ''' Get and set the data format used and used for the 
    '''    exported data
    ''' </summary>
    ''' <remarks>The Export format defines which items are shown and
    ''' with what styles, it can define multiline or singleline strings as well possible</remarks>
    Public Property ExportFormat As MeasurementFormat
        Get
            ' Falls back to a new default MeasurementFormat when none was given, so formatting
            ' never receives Nothing from here; that default is kept for later reads.
            If _exportFormat Is Nothing Then
                _exportFormat = New MeasurementFormat
            End If
            Return _exportFormat
        End Get
        Set(ByVal value As MeasurementFormat)
            ' Dropping the cache makes FormatMeasurements rebuild it, so items formatted with
            ' the previous format are never reused. The constructor also sets the format
            ' through here, so the cache starts as Nothing.
            _formatedMeasurementCache = Nothing
            ' AdjustExportFormat hands the value back unchanged, so a Nothing value stays
            ' Nothing and the getter then supplies the default.
            _exportFormat = AdjustExportFormat(value)
        End Set
    End Property

    ''' <summary>
    ''' Written between every cell of the tables, and also between label and value in the page
    ''' header rows.
    ''' </summary>
    Private _separator As String = vbTab

    Private _displayProfile As DisplayProfile
    Private _measurementSession As MeasurementSession
    Private _currentMeasurement As Measurement

    Private _measurementsToExport As ReadOnlyCollection(Of Measurement)
    ''' <summary>
    ''' Shared by every exporter instance and built once by WaveItemsDisplayProfile.
    ''' </summary>
    Private Shared _waveItemDisplayProfile As DisplayProfile
    Private _exportOrientation As ExportOrientation = RapiDoseFoundation.ExportOrientation.mixed

    Public Shared ReadOnly Property WaveItemsDisplayProfile As DisplayProfile
        Get
            'Create an new Display Profile with the Wave Items to export and cache them in a shared _waveItemDisplayProfile field
            If _waveItemDisplayProfile Is Nothing Then
                ' Fields follow the order of WaveExportItemTypes. The profile is built on
                ' first access only, so later changes to that array are not picked up.
                Dim waveProfile As New DisplayProfile
                For Each ItemType In WaveExportItemTypes
                    waveProfile.Fields.Add(New DisplayProfileItem With {.ItemType = ItemType})
                Next
                _waveItemDisplayProfile = waveProfile
            End If
            Return _waveItemDisplayProfile
        End Get
    End Property

    ''' <summary>
    ''' Returns an enhanced display profile list, consisting of the original one and one where all possible items are used that for the export. 
    ''' all items, that are already in th original list are NOT present twice!!! The all items profile is inserted after the second to last spaceholder 
    ''' and before the last standardprofiles!
    ''' </summary>
    ''' <param name="currentList">Existing Display profile list, which contains spaceholders followed by the standard profiles</param>
    ''' <returns>extended list</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDisplayProfileListWithAllItems(ByVal currentList As DisplayProfileList) As DisplayProfileList
        'Add every item type that is exported and not already in a profile
        Dim ExportAllProfile As New DisplayProfile With {.Name = "All Values"}
        ' Every ItemTypes value that is neither excluded from export nor already in a profile
        ' of currentList goes into the extra profile, so no column appears twice.
        For Each itemType In System.Enum.GetValues(GetType(Measurement.ItemTypes))
            'None (nothing) is removed, because all empty profiles in the middle of the list will lead to empty spaces in the table!
            If Not DontExportItemTypes.Contains(itemType) AndAlso Not currentList.AllContainingItemTypes.Contains(itemType) Then
                ExportAllProfile.Fields.Add(New DisplayProfileItem With {.ItemType = itemType})
            End If
        Next
        'Build the new DisplauProfileList
        Dim NewList As New DisplayProfileList
        ' Copies all profiles but the last. Example: [A, B, C] becomes [A, B, All Values, C],
        ' and a single profile [A] becomes [All Values, A].
        For i = 0 To currentList.Count - 2
            NewList.Add(currentList.Item(i))
        Next
        NewList.Add(ExportAllProfile)
        NewList.Add(currentList.Last)
        Return NewList
    End Function


    Public ReadOnly Property ExportOrientation As ExportOrientation
        Get
            Return _exportOrientation
        End Get
    End Property

    ''' <summary>
    ''' The parameter wins over the DisplayProfile property. The property's single profile is
    ''' wrapped into a one-entry list. Throws ArgumentNullException when neither is set.
    ''' </summary>
    Private Function CheckDisplayProfile(ByVal displayProfileFromParameter As DisplayProfileList) As DisplayProfileList
        'one of both must be valid data
        If displayProfileFromParameter Is Nothing And Me.DisplayProfile Is Nothing Then
            Throw New ArgumentNullException("displayProfiles", "Either a display profile must be defined in the constructor, the property or the export function!")
        End If
        'use the one from parameter if given else from the property if given
        If displayProfileFromParameter Is Nothing = False Then
            Return displayProfileFromParameter
        Else
            ' Each call without a parameter builds a new list instance, and that instance is
            ' the key FormatMeasurements caches under.
            Return New DisplayProfileList(Me.DisplayProfile)
        End If
    End Function

    ''' <summary>
    ''' Defines the separator used for CSV export (not in the Header)
    ''' But in teh table!
    ''' </summary>
    Public Property Separator() As String
        Get
            Return _separator
        End Get
        Set(ByVal value As String)
            _separator = value
        End Set
    End Property

    ''' <summary>
    ''' default DisplayProfile to use for export
    ''' </summary>
    Public Property DisplayProfile() As DisplayProfile
        Get
            Return _displayProfile
        End Get
        Set(ByVal value As DisplayProfile)
            _displayProfile = value
        End Set
    End Property

    ''' <summary>
    ''' All Measuremnts to export, ready made for testing
    ''' </summary>
    Public ReadOnly Property MeasurementsToExport() As ReadOnlyCollection(Of Measurement)
        Get
            ' The collection is built once and then reused, so items added to the session
            ' afterwards are not exported by this instance.
            If _measurementsToExport Is Nothing = False Then
                Return _measurementsToExport
            End If

            ' Each public constructor fills only one of the two sources below.
            Dim collection As New Collection(Of Measurement)

            'this is always only one measurement
            If _currentMeasurement Is Nothing = False Then
                collection.Add(_currentMeasurement)
            End If

            'this are alls of one session
            If _measurementSession Is Nothing = False Then
                For Each measurement As Measurement In _measurementSession.Items
                    collection.Add(measurement)
                Next
            End If

            _measurementsToExport = New ReadOnlyCollection(Of Measurement)(collection)
            Return _measurementsToExport
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Construct a new Export class to export a 
    '''    single measurement
    ''' </summary>
    ''' <param name="currentMeasurement">   Values to display </param>
    ''' <param name="separator">            CSV separator </param>
    ''' <param name="currentDisplayProfile">Display profile to use maybe nothing</param>
    ''' <param name="exportFormat">         Format to use for the export maybe nothing</param>
    ''' <exception cref="ArgumentNullException"> Measurement is Nothing </exception>
    Public Sub New(ByVal currentMeasurement As Measurement, _
                   ByVal separator As String, _
                   Optional ByVal currentDisplayProfile As DisplayProfile = Nothing, _
                   Optional ByVal exportFormat As MeasurementFormat = Nothing)
        ' The private constructor runs first, so a Nothing separator is reported before a
        ' Nothing measurement.
        Me.New(separator, currentDisplayProfile, exportFormat)
        If currentMeasurement Is Nothing Then
            Throw New ArgumentNullException("currentMeasurement")
        End If
        _currentMeasurement = currentMeasurement
    End Sub

    ''' <summary>
    ''' Construct a new Export class to export a 
    '''    list of measurements
    ''' </summary>
    ''' <param name="measurements">     Measurements to display </param>
    ''' <param name="separator">        CSV separator </param>
    ''' <param name="currentDisplayProfile">Display profile to use maybe nothing</param>
    ''' <param name="exportFormat">         Format to use for the export maybe nothing</param>
    ''' <exception cref="ArgumentNullException"> Measurement is Nothing </exception>
    Public Sub New(ByVal measurements As MeasurementSession, _
                   ByVal separator As String, _
                   Optional ByVal currentDisplayProfile As DisplayProfile = Nothing, _
                   Optional ByVal exportFormat As MeasurementFormat = Nothing)
        Me.New(separator, currentDisplayProfile, exportFormat)
        If measurements Is Nothing Then
            Throw New ArgumentNullException("measurements")
        End If
        _measurementSession = measurements
    End Sub


    ''' <summary>
    ''' Construct a new Export class to export a single
    '''    measurement or the given measurements to a 
    '''    CSV string!
    ''' </summary>
    ''' <param name="separator">                Separator to use </param>
    ''' <param name="currentDisplayProfile">    Display profile to use maybe nothing</param>
    ''' <param name="exportFormat">             Format to use for the export maybe nothing</param>
    Private Sub New(ByVal separator As String, _
                    ByVal currentDisplayProfile As DisplayProfile, _
                    ByVal exportFormat As MeasurementFormat)
        If separator Is Nothing Then
            Throw New ArgumentNullException("seperator")
        End If
        Me.Separator = separator
        ' Set through the property so the cache is reset. A Nothing format is resolved lazily
        ' by the getter.
        Me.ExportFormat = exportFormat
        Me._displayProfile = currentDisplayProfile
    End Sub
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Writes one cell without a trailing separator; the caller adds it. Formatted data is
    ''' tried first, in this order: inactive gives n.a., invalid gives n.v., then a non-blank
    ''' ScaledValue, then a non-blank Result tagged (Result). A type the formatter did not
    ''' produce falls back to the raw item. There every outcome, n.a. and n.v. included, gets
    ''' the (unform) suffix, e.g. "n.a. (unform)". With no raw item either, the literal
    ''' undefinded is written.
    ''' </summary>
    Private Sub OutputItem(ByVal buffer As StringBuilder, ByVal itemType As Measurement.ItemTypes, ByVal measurement As System.Collections.Generic.KeyValuePair(Of Measurement, FormattedMeasurementItemList))
        If measurement.Value.GetByItemType(itemType) IsNot Nothing Then
            If measurement.Value.GetByItemType(itemType).IsActive = False Then
                buffer.Append("n.a.")
            ElseIf measurement.Value.GetByItemType(itemType).IsValid = False Then
                buffer.Append("n.v.")
            ElseIf measurement.Value.GetByItemType(itemType).ScaledValue IsNot Nothing AndAlso measurement.Value.GetByItemType(itemType).ScaledValue.Trim <> "" Then
                AppendAndTrim(buffer, measurement.Value.GetByItemType(itemType).ScaledValue)
            ElseIf measurement.Value.GetByItemType(itemType).Result IsNot Nothing AndAlso measurement.Value.GetByItemType(itemType).Result.Trim <> "" Then
                AppendAndTrim(buffer, measurement.Value.GetByItemType(itemType).Result)
                buffer.Append(" (Result)")
            Else
                buffer.Append("NoValueFormatted")
            End If
        Else 'if nothing, try unformatted
            If measurement.Key.Item(itemType) IsNot Nothing AndAlso measurement.Key.Item(itemType) IsNot Nothing Then
                If measurement.Key.Item(itemType).IsActive = False Then
                    buffer.Append("n.a.")
                ElseIf measurement.Key.Item(itemType).IsValid = False Then
                    buffer.Append("n.v.")
                ElseIf measurement.Key.Item(itemType).Value IsNot Nothing Then
                    AppendAndTrim(buffer, measurement.Key.Item(itemType).Value.ToString)
                Else
                    buffer.Append("NoValueUnformatted")
                End If
                buffer.Append(" (unform)")
            Else
                buffer.Append("undefinded")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps one value inside one cell. Line breaks are removed without a space, tabs become
    ''' three spaces, and both ';' and ',' become '.', so a tab, semicolon or comma separator
    ''' cannot split the value. Example: " 1,5" + CRLF + "mGy " becomes "1.5mGy", and a grouped
    ''' "1,000" becomes "1.000".
    ''' </summary>
    Private Sub AppendAndTrim(ByVal buffer As StringBuilder, ByVal value As String)
        value = value.Trim
        value = value.Replace(vbCrLf, "")
        value = value.Replace(vbCr, "")
        value = value.Replace(vbLf, "")
        value = value.Replace(vbTab, "   ")
        value = value.Replace(";", ".")
        value = value.Replace(",", ".")
        buffer.Append(value)
    End Sub

    ''' <summary>
    ''' Formats all Measurement items (only active ones!)
    ''' The string ready to copy 
    ''' </summary>
    ''' <param name="displayProfileList">Profile to use for name of items only (all required must be used (like scopeWave for valid function))</param>
    ''' <returns>string, used internally</returns>
    ''' <remarks></remarks>
    Private Function FormatMeasurements(ByVal displayProfileList As DisplayProfileList) As Dictionary(Of Measurement, FormattedMeasurementItemList)

        'if the list is not already in the cache
        If _formatedMeasurementCache Is Nothing Then _formatedMeasurementCache = New Dictionary(Of DisplayProfileList, Dictionary(Of Measurement, FormattedMeasurementItemList))
        ' A hit skips formatting entirely. The cache is only cleared by setting ExportFormat.
        If _formatedMeasurementCache.ContainsKey(displayProfileList) = True Then
            Return _formatedMeasurementCache(displayProfileList)
        End If

        Dim formatedMeasurements As New Dictionary(Of Measurement, FormattedMeasurementItemList)
        For Each measurement In Me.MeasurementsToExport

            ' One flat list per measurement, holding the formatted items of all profiles in
            ' list order.
            Dim formattedItems As New FormattedMeasurementItemList
            'Create a list of formatted mesaurement values before
            For Each displayProfile As DisplayProfile In displayProfileList
                formattedItems.AddRange(MeasurementFormatter.Format(measurement, Me.ExportFormat, displayProfile))
            Next
            ' Dictionary.Add throws ArgumentException if the same measurement occurs twice in
            ' MeasurementsToExport, so each may occur only once.
            formatedMeasurements.Add(measurement, formattedItems)
        Next

        'Add the new dictionary to the cache
        _formatedMeasurementCache.Add(displayProfileList, formatedMeasurements)
        'Return the dictonary to use
        Return formatedMeasurements

    End Function

    ''' <summary>
    ''' Adjusts the export to what ever is correct to export (line breaks for export 
    ''' or not are removed if the line breaks are cutsom (if custom line breaks have been used in export (for example EDITED renames)
    ''' </summary>
    ''' <param name="format">       Format to clean</param>
    ''' <returns>cleaned format</returns>
    Private Function AdjustExportFormat(ByVal format As MeasurementFormat) As MeasurementFormat
        ' Returns its argument unchanged, Nothing included.
        Return format
    End Function


    ''' <summary>
    ''' Returns true if the measurement if all waves in the measurement (if any at all) have the same timebase
    ''' </summary>
    ''' <param name="measurement"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CommonTimebaseForWavesIsAvailable(ByVal measurement As Measurement, ByRef maxLength As Integer, ByRef sampleInterval As Double) As Boolean
        ' maxLength is only initialised here and never raised; the caller raises it from the
        ' exported waves and clamps it to 0. sampleInterval comes back as the first
        ' non-Nothing wave's interval, or -1 when there are no waves.
        maxLength = Int32.MinValue
        'init function result as true
        Dim functionResult As Boolean = True
        'Get the current timebase and length of the arbitraruly table
        Dim currentLength As Integer = -1
        Dim currentStartTime As Double = -1
        sampleInterval = -1

        ' The first non-Nothing wave is the reference. Every other wave must match its sample
        ' count, start time and sample interval exactly, using plain Double equality. No
        ' waves, or a single one, give True. All waves of the measurement count, including
        ' those not in the exported profile, so one non-matching wave switches the table to a
        ' sample index column.
        For Each wave In measurement.Waves
            'if a wave [must not be Nothing]
            If wave IsNot Nothing Then
                'remember lenght if not yet initialized
                'data is fixed length arry an not filled to the left or right so just saving the length of one table is enought
                If currentLength = -1 Then
                    currentLength = wave.Samples.Count
                End If

                'so the first actory valid and init wave stante is a referemce and can not be Nothing by compare

                If currentStartTime = -1 Then
                    currentStartTime = wave.StartTime
                End If
                If sampleInterval = -1 Then
                    sampleInterval = wave.SampleInterval
                End If

                'check if length starttime and samplinterval are the same and so shows the commontimebase
                If wave.Samples.Count <> currentLength Or _
                   wave.StartTime <> currentStartTime Or _
                   wave.SampleInterval <> sampleInterval Then
                    ' Stops at the first mismatch. sampleInterval keeps the reference value,
                    ' but the caller uses it only when True comes back.
                    functionResult = False
                    Exit For
                End If

            End If
        Next

        Return functionResult

    End Function

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Exports all items With all defined values and ItemTypes...
    ''' </summary>
    ''' <param name="buffer">           Where to write the data to </param>
    ''' <param name="displayProfiles">  Profile(s) used to export Values</param>
    ''' <remarks></remarks>
    Public Sub ExportWaves(ByVal buffer As StringBuilder, Optional ByVal displayProfiles As DisplayProfileList = Nothing)

        'Check preconditions if an
        If buffer Is Nothing Then Return
        'returns the Measurement items profile if null else it returns what is expected!
        Dim itemProfile As DisplayProfileList = New DisplayProfileList(Me.CheckDisplayProfile(displayProfiles).ToArray)
        'clone the first profile
        itemProfile(0) = itemProfile(0).Clone
        'Now add PulseIndex and StartTime to the list if missing!
        'if not already in the list, add index and time as first items

        If itemProfile(0).FieldsContainItemType(Measurement.ItemTypes.index) = False Then itemProfile(0).Fields.Add(New DisplayProfileItem With {.ItemType = Measurement.ItemTypes.index})
        ' Before this, the first profile was replaced by its clone in a copy of the list; index
        ' and StartTime are then appended after its existing fields. A list passed in stays as
        ' it was. index is read back below for the heading of each measurement.
        If itemProfile(0).FieldsContainItemType(Measurement.ItemTypes.StartTime) = False Then itemProfile(0).Fields.Add(New DisplayProfileItem With {.ItemType = Measurement.ItemTypes.StartTime})

        Dim formattedMeasurementItems As Dictionary(Of Measurement, FormattedMeasurementItemList) = FormatMeasurements(itemProfile)
        ' With exactly one measurement the table is written without a heading row. With
        ' several, each table starts with a Wave for Measurement Index row holding that
        ' measurement's index Result, or n.a. when it has none.
        Dim singleMeasurement As Boolean = False
        'A single measurement is written without a heading row
        If formattedMeasurementItems.Count = 1 Then
            singleMeasurement = True
        End If


        For Each formattedMeasurementItem In formattedMeasurementItems

            'Several measurements: a heading row names each one's index
            If singleMeasurement = False Then
                buffer.Append("Wave for Measurement Index" & Separator)
                If formattedMeasurementItem.Value.GetByItemType(Measurement.ItemTypes.index) IsNot Nothing Then
                    buffer.AppendLine(formattedMeasurementItem.Value.GetByItemType(Measurement.ItemTypes.index).Result & Separator)
                Else
                    buffer.AppendLine("n.a." & Separator)
                End If

            End If

            'Get all the waves
            Dim maxSampleCount As Integer
            Dim sampleInterval As Double
            ' maxSampleCount comes back as Int32.MinValue and is raised below to the length of
            ' the longest exported wave.
            Dim commonTimeBase As Boolean = Me.CommonTimebaseForWavesIsAvailable(formattedMeasurementItem.Key, maxSampleCount, sampleInterval)

            Dim waveItemsToShow As New Dictionary(Of Measurement.ItemTypes, Wave)
            ' A column is made only for a type that is both in the profiles and in
            ' WaveExportItemTypes, and whose wave has samples. The first wave in Waves with
            ' that SourceItemType is taken.
            For Each itemType In itemProfile.AllContainingItemTypes
                'only if wave
                If WaveExportItemTypes.Contains(itemType) Then
                    'get "the best" wave of this type (there should only be one!)
                    Dim fittingWave As Wave = Nothing
                    For Each aWave In formattedMeasurementItem.Key.Waves
                        If aWave.SourceItemType = itemType Then
                            fittingWave = aWave
                            Exit For
                        End If
                    Next
                    'if item type is not known, than add it and check for max sample count
                    If waveItemsToShow.ContainsKey(itemType) = False AndAlso fittingWave IsNot Nothing AndAlso fittingWave.Samples IsNot Nothing AndAlso fittingWave.Samples.Count > 0 Then
                        waveItemsToShow.Add(itemType, fittingWave)
                    End If
                End If
            Next

            'First empty line
            buffer.Append(vbCrLf)

            'get the max sample count
            For Each itemType In waveItemsToShow.Keys
                ' Shorter waves leave empty cells after their last sample. With no exported
                ' wave, the MinValue is clamped to 0 below, so only the caption and unit rows
                ' are written.
                If waveItemsToShow.Item(itemType) IsNot Nothing AndAlso maxSampleCount < waveItemsToShow.Item(itemType).Samples.Count Then
                    maxSampleCount = waveItemsToShow.Item(itemType).Samples.Count
                End If
            Next
            'no waves at all: no sample rows
            If maxSampleCount < 0 Then maxSampleCount = 0


            'Now export the table
            If commonTimeBase = True Then
                ' The first column holds times only when all waves share one time base;
                ' otherwise it is a plain sample index.
                buffer.Append("Time" & Separator)
            Else
                buffer.Append("Sample Index" & Separator)
            End If

            For Each itemType In waveItemsToShow.Keys
                buffer.Append(MeasurementFormatter.LabelShort(itemType) & Separator)
            Next
            buffer.Append(vbCrLf) 'end of caption

            If commonTimeBase = True Then
                buffer.Append("s" & Separator)
            Else
                buffer.Append("-" & Separator)
            End If
            For Each itemType In waveItemsToShow.Keys
                If waveItemsToShow.Item(itemType) IsNot Nothing Then
                    ' A zero-valued item is formatted only to get the unit text, using the
                    ' same format entry and base unit as the samples below, so unit and values
                    ' agree.
                    buffer.Append(MeasurementFormatter.Format(New MeasurementItem(itemType, 0, waveItemsToShow.Item(itemType).SourceBaseUnit), Me.ExportFormat.Items(itemType), formattedMeasurementItem.Key).Unit)
                Else
                    buffer.Append("-")
                End If
                buffer.Append(Separator)
            Next
            buffer.Append(vbCrLf) 'end of units

            'content!
            For sampleIndex As Integer = 0 To maxSampleCount - 1 'count is exlusive physicaly but inclusive logically
                ' Time is sampleIndex * sampleInterval, relative to the shared start time,
                ' which is not added. Example: interval 0.001 and index 250 give 0.25.
                ' Append(Double) formats with the current culture, so the decimal mark can be
                ' a comma here; the page header records that culture.
                If commonTimeBase = True Then
                    buffer.Append(sampleIndex * sampleInterval)
                Else
                    buffer.Append(sampleIndex)
                End If
                buffer.Append(Separator)
                Dim significantDigitCount As Integer = 4
                For Each itemType In waveItemsToShow.Keys
                    If waveItemsToShow.Item(itemType) IsNot Nothing Then
                        ' Past the end of a shorter wave an empty cell is written, and a NaN
                        ' sample becomes a single space. The separator after each cell still
                        ' follows, so every row has the same number of cells.
                        If waveItemsToShow.Item(itemType).Samples.Count - 1 >= sampleIndex Then
                            If Double.IsNaN(waveItemsToShow.Item(itemType).Samples(sampleIndex)) Then
                                buffer.Append(" ")
                            Else
                                ' ScaledValue goes in as returned, without AppendAndTrim.
                                buffer.Append(MeasurementFormatter.Format(New MeasurementItem(itemType, waveItemsToShow.Item(itemType).Samples(sampleIndex), waveItemsToShow.Item(itemType).SourceBaseUnit, significantDigitCount), Me.ExportFormat.Items(itemType), formattedMeasurementItem.Key).ScaledValue)
                            End If
                        Else
                            buffer.Append("")
                        End If
                    Else
                        buffer.Append("")
                    End If
                    ' Every row, caption and unit rows included, ends with a separator, which
                    ' gives an empty last cell.
                    buffer.Append(Separator)
                Next
                buffer.Append(vbCrLf) 'end of line
            Next
            ' Blank lines separate this measurement's table from the next one.
            buffer.AppendLine("")
            buffer.AppendLine("")
            buffer.AppendLine("")
            buffer.AppendLine("")

        Next

    End Sub

    ''' <summary>
    ''' Writes one row per measurement; a Nothing buffer writes nothing. The column choice must
    ''' stay identical to ExportListHeader so that values line up under the captions and units.
    ''' </summary>
    Public Sub ExportMeasurements(ByVal buffer As StringBuilder, Optional ByVal displayProfiles As DisplayProfileList = Nothing)
        If buffer Is Nothing Then
            Return
        End If

        'returns the Measurement profile if null else it returns what is expected!
        Dim itemProfile As DisplayProfileList = Me.CheckDisplayProfile(displayProfiles)

        'Check which items are in the waves in all given Display profiles (flat list)
        'Remove "DontExport" items (such as pulseIndex, Splitbutton ...)
        'Remove all waves that are already in the waves list from the startmayment (this are usefull, because also OEMWaves 
        'are containing stardart waves which are measured only once and given in the startmeasurment

        'Format all items
        Dim FormattedMeasurementItems As Dictionary(Of Measurement, FormattedMeasurementItemList) = FormatMeasurements(itemProfile)

        'Output the item type
        For Each formattedMeasurementItem In FormattedMeasurementItems

            For Each ItemType In itemProfile.AllContainingItemTypes
                ' Same filter as in ExportListHeader: excluded types and waves are skipped.
                If DontExportItemTypes.Contains(ItemType) = False And WaveExportItemTypes.Contains(ItemType) = False Then
                    OutputItem(buffer, ItemType, formattedMeasurementItem)
                    buffer.Append(Separator)
                End If
            Next
            buffer.Append(vbCrLf)
        Next
    End Sub

    ''' <summary>
    ''' Exports the export informations into the export file
    ''' </summary>
    ''' <param name="buffer">Buffer where to write to
    ''' </param>
    Public Sub ExportPageHeader(ByVal buffer As StringBuilder, ByVal displayProfiles As DisplayProfileList, ByVal Assembly As System.Reflection.Assembly)
        ' Wraps a single assembly in a list; Nothing stays Nothing.
        Dim Assemblys As List(Of System.Reflection.Assembly) = Nothing
        If Assembly IsNot Nothing Then
            Assemblys = New List(Of System.Reflection.Assembly)
            Assemblys.Add(Assembly)
        End If
        ExportPageHeader(buffer, displayProfiles, Assemblys)
    End Sub

    ''' <summary>
    ''' Exports the export informations into the export file
    ''' </summary>
    ''' <param name="buffer">Buffer where to write to
    ''' </param>
    Public Sub ExportPageHeader(ByVal buffer As StringBuilder, ByVal Assemblys As List(Of System.Reflection.Assembly))
        ' Passes no profiles, so the header uses the DisplayProfile property and throws
        ' ArgumentNullException when that is not set either.
        If buffer Is Nothing Then
            Return
        End If
        ExportPageHeader(buffer, Nothing, Assemblys)
    End Sub

    ''' <summary>
    ''' Exports the export informations into the export file
    ''' </summary>
    ''' <param name="buffer">Buffer where to write to
    ''' </param>
    Public Sub ExportPageHeader(ByVal buffer As StringBuilder, Optional ByVal displayProfiles As DisplayProfileList = Nothing, Optional ByVal Assemblys As List(Of System.Reflection.Assembly) = Nothing)
        If buffer Is Nothing Then
            Return
        End If

        'returns the Measurement profile if null else it returns what is expected!
        Dim itemProfile As DisplayProfileList = Me.CheckDisplayProfile(displayProfiles)


        Dim first As Boolean
        buffer.AppendLine("Rapidose by Talbelia")
        buffer.AppendLine()
        buffer.AppendLine("PARAMETERS")
        ' All profile names go into one cell, joined with ", ", and are not passed through
        ' AppendAndTrim.
        buffer.Append("Profile Name" + Separator)
        first = True
        For Each profile In itemProfile
            If first = False Then
                buffer.Append(", ")
            End If
            buffer.Append(profile.Name)
            first = False
        Next
        buffer.Append(vbCrLf)
        ' Date, time and culture are written in the current culture's formats. The culture
        ' name tells a reader how to read these and any culture-formatted numbers below.
        buffer.AppendLine("Export Date" + Separator + Now.ToShortDateString)
        buffer.AppendLine("Export Time" + Separator + Now.ToString("T"))
        buffer.AppendLine("Export Culture" + Separator + Thread.CurrentThread.CurrentCulture.ToString)
        buffer.AppendLine()
    End Sub

    ''' <summary>
    ''' Exports the caption row and the unit row of the measurement list
    '''    in CSV format
    ''' </summary>
    ''' <param name="buffer">           StringBuilder where to export the data to </param>
    ''' <param name="displayProfiles">  Profile for the measurement (may be nothing)</param>
    ''' <exception cref="ArgumentNullException">   if parameters are out of regulae </exception>
    ''' <remarks></remarks>
    Public Function ExportListHeader(ByVal buffer As StringBuilder, _
                                   Optional ByVal displayProfiles As DisplayProfileList = Nothing) As Boolean

        'gets the formatted measurements and adds the captions and units to the buffer
        If buffer Is Nothing Then
        Else

            'returns the Measurement profile if null else it returns what is expected!
            Dim itemProfile As DisplayProfileList = Me.CheckDisplayProfile(displayProfiles)

            'Check which items are in the waves in all given Display profiles (flat list)
            'Remove "DontExport" items (such as pulseIndex, Splitbutton ...)
            'Remove all waves that are already in the waves list from the startmayment (this are usefull, because also OEMWaves 
            'are containing stardart waves which are measured only once and given in the startmeasurment

            'Output the caption row
            For Each ItemType In itemProfile.AllContainingItemTypes
                ' Same filter as ExportMeasurements, so each caption sits above its values.
                ' Captions are trimmed but not passed through AppendAndTrim.
                If DontExportItemTypes.Contains(ItemType) = False And WaveExportItemTypes.Contains(ItemType) = False Then
                    buffer.Append(MeasurementFormatter.LabelShort(ItemType).Trim & Separator)
                End If
            Next
            buffer.Append(vbCrLf)

            'Format all items
            Dim formattedMeasurementItems As Dictionary(Of Measurement, FormattedMeasurementItemList) = FormatMeasurements(itemProfile)
            'Output the item unitss
            For Each ItemType In itemProfile.AllContainingItemTypes
                ' Formatting is needed only for the unit row. It fills the cache that
                ' ExportMeasurements reuses when given the same list instance.
                If DontExportItemTypes.Contains(ItemType) = False And WaveExportItemTypes.Contains(ItemType) = False Then
                    Dim foundUnit As Boolean = False
                    ' One unit per column: the first measurement whose formatted item has a
                    ' non-empty unit supplies it. When none does, "-" is written.
                    For Each formattedMeasurementItem In formattedMeasurementItems
                        'Try to get a inizalizised Format
                        If formattedMeasurementItem.Value.GetByItemType(ItemType) IsNot Nothing AndAlso formattedMeasurementItem.Value.GetByItemType(ItemType).Unit IsNot Nothing AndAlso formattedMeasurementItem.Value.GetByItemType(ItemType).Unit <> "" Then
                            buffer.Append(formattedMeasurementItem.Value.GetByItemType(ItemType).Unit & Separator)
                            foundUnit = True
                            Exit For
                        End If
                    Next
                    If foundUnit = False Then
                        buffer.Append("-" & Separator)
                    End If
                End If
            Next
            buffer.Append(vbCrLf)
        End If

        Return False
    End Function

#End Region

End Class
