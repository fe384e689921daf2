' Builds one scaling model for plotting measurement series in WPF and turns it into path figures.
' Items are grouped by base unit, and each group gets its value extremes, a display-unit
' conversion and rounded scale limits; the global time range and grid steps are computed
' alongside. A main view window in chief-unit display values is what Pan and the zoom methods
' edit. Each change to the data or the chief unit reruns GeneralTransform, which rebuilds the
' groups and resets that window. Rendering first maps the main window proportionally onto every
' group, then asks each item for frozen figures, either synchronously or on a worker thread whose
' events are raised through a dispatcher. Shared helpers place the figures on a canvas as clipped
' Path shapes, with colors read from resources.
Imports System.Windows
Imports System.Windows.Media

Public Class GraphRenderer

    Public Event PreviewRenderingFinished As EventHandler(Of RenderedData)
    Public Event RenderingFinished As EventHandler(Of RenderedData)
    Public Event RenderingCanceled As EventHandler

    ''' <summary>
    ''' Holds the same list object the constructor receives. Each change made through this class is
    ''' followed by GeneralTransform, so the groups, extremes and window are rebuilt from it.
    ''' </summary>
    Private _renderData As List(Of IGraphRenderable)
    ''' <summary>
    ''' Base unit whose group sets the main view window, the horizontal grid lines and the pan
    ''' limits. GeneralTransform guarantees that a group exists under this key.
    ''' </summary>
    Private _chiefUnit As MeasurementItem.BaseUnits
    ''' <summary>
    ''' Optional display conversion per base unit. Units without an entry are shown in base units
    ''' with factor 1.
    ''' </summary>
    Private _unitConversions As Dictionary(Of MeasurementItem.BaseUnits, UnitConversion)
    Private _unitGroups As Dictionary(Of MeasurementItem.BaseUnits, UnitGroup)
    ''' <summary>
    ''' The global time extremes start at opposite infinities, so the first item's MinTime and
    ''' MaxTime always replace them. After an offline transform the maximum is rounded up to a whole
    ''' time grid step.
    ''' </summary>
    Private _globalMaxTime As Double = Double.NegativeInfinity
    Private _globalMinTime As Double = Double.PositiveInfinity
    ''' <summary>
    ''' _scaleInterval is the chief group's grid step, taken from its positive scale calculation.
    ''' _timeInterval is the vertical grid step and is computed only in offline transforms.
    ''' </summary>
    Private _scaleInterval As Double
    Private _timeInterval As Double
    ''' <summary>
    ''' Main window in chief display units and seconds. Pan, ZoomInFix and ZoomOutFix change its
    ''' fields in place, while ResetWindow replaces the object.
    ''' </summary>
    Private _viewWindow As ViewWindow
    ''' <summary>
    ''' Pixels per second. PrepareRendering sets it, and both the item renders and the vertical grid
    ''' lines use it.
    ''' </summary>
    Private _timeFactor As Double = 1

    ''' <summary>
    ''' Worker of the most recent RenderDataAsync call; a new request aborts it before starting
    ''' another.
    ''' </summary>
    Private renderThread As System.Threading.Thread

    Public ReadOnly Property MaxTime As Double
        Get
            Return _globalMaxTime
        End Get
    End Property

    Public ReadOnly Property MinTime As Double
        Get
            Return _globalMinTime
        End Get
    End Property

    ''' <summary>
    ''' Replacing an item runs a full GeneralTransform, which also resets the view window and drops
    ''' any zoom or pan.
    ''' </summary>
    Default Public Property Data(ByVal index As Integer) As IGraphRenderable
        Get
            Return _renderData(index)
        End Get
        Set(ByVal value As IGraphRenderable)
            _renderData(index) = value
            GeneralTransform()
        End Set
    End Property

    Public ReadOnly Property DataIndexOf(ByVal item As IGraphRenderable) As Integer
        Get
            Return _renderData.IndexOf(item)
        End Get
    End Property

    Public ReadOnly Property DataOfItemType(ByVal ItemType As Measurement.ItemTypes) As List(Of IGraphRenderable)
        Get
            Return _renderData.Where(Function(p) p.ItemType = ItemType).ToList
        End Get
    End Property

    ''' <summary>
    ''' Only items whose immediate base type is AbstractRenderable pass the check. Classes derived
    ''' from a subclass of it are left out, even though the cast would work for them.
    ''' </summary>
    Public ReadOnly Property DataOfItemTypeSortable(ByVal ItemType As Measurement.ItemTypes) As List(Of AbstractRenderable)
        Get
            Dim SortableList As New List(Of AbstractRenderable)
            For Each Data As IGraphRenderable In DataOfItemType(ItemType)
                If Data.GetType.BaseType Is GetType(AbstractRenderable) Then
                    SortableList.Add(DirectCast(Data, AbstractRenderable))
                End If
            Next
            Return SortableList
        End Get
    End Property

    ''' <summary>
    ''' Joins the formatted upper scale limit of every group, each followed by three spaces. Groups
    ''' without a view window are skipped, and PrepareRendering is what sets those windows, so
    ''' before the first render the result is empty.
    ''' </summary>
    Public ReadOnly Property ScaleMaxLabel(Optional ByVal Format As MeasurementFormat = Nothing) As String
        Get
            Dim NewFormats As Dictionary(Of MeasurementItem.BaseUnits, MeasurementItemFormat)
            NewFormats = AdjustFormats(Format)
            Dim ScaleLabel As String = ""
            For Each ScaleNumber In ScaleMaxLabels(NewFormats)
                ScaleLabel &= ScaleNumber.Result & "   "
            Next
            Return ScaleLabel
        End Get
    End Property

    ''' <summary>
    ''' Reads each group's ViewWindow.ValueMin, which PrepareRendering sets to 0 for every group
    ''' when StartViewWindowFromZero is on.
    ''' </summary>
    Public ReadOnly Property ScaleMinLabel(Optional ByVal Format As MeasurementFormat = Nothing) As String
        Get
            Dim NewFormats As Dictionary(Of MeasurementItem.BaseUnits, MeasurementItemFormat)
            NewFormats = AdjustFormats(Format)
            Dim ScaleLabel As String = ""
            For Each ScaleNumber In ScaleMinLabels(NewFormats)
                ScaleLabel &= ScaleNumber.Result & "   "
            Next
            Return ScaleLabel
        End Get
    End Property

    ''' <summary>
    ''' Formats the main window's end time as a value in seconds. Without a format, it uses fixed
    ''' milli scaling with one decimal. Any exception, including one from a view window that is not
    ''' set yet, yields a placeholder whose result and scaled value are "-".
    ''' </summary>
    Public ReadOnly Property MaxTimeLabel(Optional ByVal Format As MeasurementItemFormat = Nothing) As FormattedMeasurementItem
        Get
            If Format Is Nothing Then
                Format = New MeasurementItemFormat
                Format.DecimalDigitCount = 1
                Format.FixScalingFactor = MeasurementItemFormat.FixScalings.milli
                Format.ScalingType = MeasurementItemFormat.ScalingTypes.Fix
            End If
            Try
                Return MeasurementFormatter.Format(New MeasurementItem(Measurement.ItemTypes.None, _viewWindow.EndTime, MeasurementItem.BaseUnits.Second, 0, False, True, True), Format)
            Catch ex As Exception
                Dim localresult As New FormattedMeasurementItem
                localresult.ItemType = Measurement.ItemTypes.None
                localresult.Result = "-"
                localresult.ScaledValue = "-"
                Return localresult
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Start-time counterpart of MaxTimeLabel, with the same default format and the same "-"
    ''' fallback.
    ''' </summary>
    Public ReadOnly Property MinTimeLabel(Optional ByVal Format As MeasurementItemFormat = Nothing) As FormattedMeasurementItem
        Get
            If Format Is Nothing Then
                Format = New MeasurementItemFormat
                Format.DecimalDigitCount = 1
                Format.FixScalingFactor = MeasurementItemFormat.FixScalings.milli
                Format.ScalingType = MeasurementItemFormat.ScalingTypes.Fix
            End If
            Try
                Return MeasurementFormatter.Format(New MeasurementItem(Measurement.ItemTypes.None, _viewWindow.StartTime, MeasurementItem.BaseUnits.Second, 0, False, True, True), Format)
            Catch ex As Exception
                Dim localresult As New FormattedMeasurementItem
                localresult.ItemType = Measurement.ItemTypes.None
                localresult.Result = "-"
                localresult.ScaledValue = "-"
                Return localresult
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps each item type present to a base unit. When several items share a type, the first of
    ''' them in the data list decides the unit.
    ''' </summary>
    Public ReadOnly Property RenderItems As Dictionary(Of Measurement.ItemTypes, MeasurementItem.BaseUnits)
        Get
            Dim localresult As New Dictionary(Of Measurement.ItemTypes, MeasurementItem.BaseUnits)
            For Each Data As IGraphRenderable In _renderData
                If localresult.ContainsKey(Data.ItemType) = False Then
                    localresult.Add(Data.ItemType, Data.BaseUnit)
                End If
            Next
            Return localresult
        End Get
    End Property

    ''' <summary>
    ''' Builds one label format per unit group, keyed by base unit as ScaleMaxLabels and
    ''' ScaleMinLabels expect. The group's first item type picks the template from Format, and a
    ''' missing entry falls back to a new default format. Either way the result is set to ItemType
    ''' None with one decimal digit, so a caller's digit count never reaches the scale labels.
    ''' </summary>
    Private Function AdjustFormats(Optional ByVal Format As MeasurementFormat = Nothing) As Dictionary(Of MeasurementItem.BaseUnits, MeasurementItemFormat)
        Dim LabelFormats As New Dictionary(Of MeasurementItem.BaseUnits, MeasurementItemFormat)
        For Each GroupKVP As KeyValuePair(Of MeasurementItem.BaseUnits, UnitGroup) In _unitGroups
            Dim usedFormat As MeasurementItemFormat
            If Format IsNot Nothing AndAlso Format.GetItemByType(GroupKVP.Value.Items.First.ItemType) IsNot Nothing Then
                usedFormat = DirectCast(Format.GetItemByType(GroupKVP.Value.Items.First.ItemType).Clone, MeasurementItemFormat)
            Else
                usedFormat = New MeasurementItemFormat
            End If
            usedFormat.ItemType = Measurement.ItemTypes.None
            usedFormat.DecimalDigitCount = 1
            LabelFormats.Add(GroupKVP.Key, usedFormat)
        Next
        Return LabelFormats
    End Function

    ''' <summary>
    ''' FormatsForUnitGroups must hold a key for every group that has a view window, otherwise the
    ''' indexer throws KeyNotFoundException. AdjustFormats builds such a dictionary from the current
    ''' groups.
    ''' </summary>
    Public Function ScaleMaxLabels(ByVal FormatsForUnitGroups As Dictionary(Of MeasurementItem.BaseUnits, MeasurementItemFormat)) As FormattedMeasurementItemList
        Dim scaleLabels As New FormattedMeasurementItemList
        For Each GroupKVP As KeyValuePair(Of MeasurementItem.BaseUnits, UnitGroup) In _unitGroups
            If GroupKVP.Value IsNot Nothing Then
                If GroupKVP.Value.ViewWindow IsNot Nothing Then
                    scaleLabels.Add(MeasurementFormatter.Format(New MeasurementItem(Measurement.ItemTypes.None, GroupKVP.Value.ViewWindow.ValueMax, GroupKVP.Value.BaseUnit, 0, False, True, True), FormatsForUnitGroups(GroupKVP.Key)))
                End If
            End If
        Next
        Return scaleLabels
    End Function

    Public Function ScaleMinLabels(ByVal FormatsForUnitGroups As Dictionary(Of MeasurementItem.BaseUnits, MeasurementItemFormat)) As FormattedMeasurementItemList
        Dim scaleLabels As New FormattedMeasurementItemList
        For Each GroupKVP As KeyValuePair(Of MeasurementItem.BaseUnits, UnitGroup) In _unitGroups
            If GroupKVP.Value IsNot Nothing Then
                If GroupKVP.Value.ViewWindow IsNot Nothing Then
                    scaleLabels.Add(MeasurementFormatter.Format(New MeasurementItem(Measurement.ItemTypes.None, GroupKVP.Value.ViewWindow.ValueMin, GroupKVP.Value.BaseUnit, 0, False, True, True), FormatsForUnitGroups(GroupKVP.Key)))
                End If
            End If
        Next
        Return scaleLabels
    End Function

    ''' <summary>
    ''' Collects formatted values at the given time for each item flagged ShowValueInInfoWindow. It
    ''' walks group by group, so the labels come out grouped by base unit rather than in data-list
    ''' order.
    ''' </summary>
    Public Function CursorLabels(ByVal Time As Double, Optional ByVal Format As MeasurementFormat = Nothing) As FormattedMeasurementItemList
        Dim Labels As New FormattedMeasurementItemList
        ' One list instance is handed to GetValueByTime for every item and then read back, so it
        ' carries whatever that call leaves in it.
        Dim Measurements As New List(Of MeasurementItem)
        If Format Is Nothing Then Format = New MeasurementFormat
        For Each GroupKVP As KeyValuePair(Of MeasurementItem.BaseUnits, UnitGroup) In _unitGroups
            Dim usedFormat As MeasurementItemFormat
            For Each Data As IGraphRenderable In GroupKVP.Value.Items
                ' Every item reached here must derive from AbstractRenderable, otherwise
                ' DirectCast throws InvalidCastException.
                If DirectCast(Data, AbstractRenderable).ShowValueInInfoWindow Then
                    Data.GetValueByTime(Time, Measurements)
                    If Measurements IsNot Nothing Then
                        For Each MeasuredItem As MeasurementItem In Measurements
                            ' A format for the measured item's own type wins. Otherwise the format
                            ' registered for the rendering item's type is used, and that may still
                            ' be Nothing.
                            usedFormat = Format.GetItemByType(MeasuredItem.ItemType)
                            If usedFormat Is Nothing Then usedFormat = Format.GetItemByType(Data.ItemType)
                            ' Values that are Double or Single and NaN are dropped. Values of any
                            ' other type are always kept.
                            If Not ((MeasuredItem.Value.GetType Is GetType(Double) Or MeasuredItem.Value.GetType Is GetType(Single))) OrElse Not Double.IsNaN(CDbl(MeasuredItem.Value)) Then
                                Labels.Add(MeasurementFormatter.Format(MeasuredItem, usedFormat))
                            End If
                        Next
                    End If
                End If
            Next
        Next
        Return Labels
    End Function
#Region "Init"
    ''' <summary>
    ''' Stores the given list itself, so later edits made directly through that list reach the
    ''' renderer without a new transform. If no item carries ChiefUnit, the first item's base unit
    ''' becomes the chief. With an empty list, the requested unit stays chief and GeneralTransform
    ''' gives it a placeholder group.
    ''' </summary>
    Public Sub New(ByVal RenderData As List(Of IGraphRenderable), ByVal ChiefUnit As MeasurementItem.BaseUnits, Optional ByVal UnitConversions As Dictionary(Of MeasurementItem.BaseUnits, UnitConversion) = Nothing)
        If RenderData Is Nothing Then RenderData = New List(Of IGraphRenderable)
        If UnitConversions Is Nothing Then UnitConversions = New Dictionary(Of MeasurementItem.BaseUnits, UnitConversion)
        _renderData = RenderData
        _chiefUnit = ChiefUnit
        _unitConversions = UnitConversions
        Dim ChiefFound As Boolean = False
        For Each Data As IGraphRenderable In RenderData
            If Data.BaseUnit = _chiefUnit Then
                ChiefFound = True
                Exit For
            End If
        Next
        If ChiefFound = False And RenderData.Count > 0 Then
            _chiefUnit = _renderData(0).BaseUnit
        End If
        ' Must run last, because it reads _renderData, _chiefUnit and _unitConversions and ends by
        ' creating the view window.
        GeneralTransform()
    End Sub

    Public Property Window() As ViewWindow
        Get
            Return _viewWindow
        End Get
        Set(ByVal value As ViewWindow)
            _viewWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the main window to the full global time range and the chief group's rounded scale
    ''' limits. It throws if those limits are still NaN, their starting value before
    ''' CalculateGroupScale assigns them.
    ''' </summary>
    Public Sub ResetWindow()
        Dim group As UnitGroup
        group = _unitGroups(_chiefUnit)
        If Double.IsNaN(group.DisplayUnitScaleMin) Or Double.IsNaN(group.DisplayUnitScaleMax) Then
            Throw New Exception("Window cannot be set, ChiefUnit values are not present.")
        End If
        _viewWindow = New ViewWindow(_globalMinTime, _globalMaxTime, group.DisplayUnitScaleMin, group.DisplayUnitScaleMax)
        group = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds everything derived from the data: the groups by base unit, per-group and global
    ''' extremes, display-unit values and rounded scale limits. In offline mode it also computes the
    ''' time grid, and it always ends by resetting the window. Online mode skips the Gray minimum
    ''' and the time rounding. It leaves _timeInterval as the last offline run set it and
    ''' _globalMaxTime unrounded.
    ''' </summary>
    Private Sub GeneralTransform(Optional ByVal Online As Boolean = False)
        'Init
        _globalMaxTime = Double.NegativeInfinity
        _globalMinTime = Double.PositiveInfinity

        ' Unit groups
        ' Items with same baseunit are posted in the same Unit Group. Each grouped item with it's UnitGroup forms a rendering block.
        ' Each Unitgroup can have lines in different color.
        ' If an item has no data, it's UnitGroup becomes just an empty border, which will be used for padding of views for example.
        _unitGroups = New Dictionary(Of MeasurementItem.BaseUnits, UnitGroup)
        For Each RenderedObject As IGraphRenderable In _renderData
            Dim group As UnitGroup
            Try
                If _unitGroups.ContainsKey(RenderedObject.BaseUnit) = False Then
                    group = New UnitGroup With {.BaseUnit = RenderedObject.BaseUnit}
                    _unitGroups.Add(RenderedObject.BaseUnit, group)
                Else
                    group = _unitGroups(RenderedObject.BaseUnit)
                End If
                group.Items.Add(RenderedObject)
            Catch ex As ArgumentNullException

            End Try
        Next
        ' Guarantees a group for the chief unit even when no item uses it. The
        ' _unitGroups(_chiefUnit) lookups in ResetWindow, PrepareRendering, the axis methods and
        ' Pan therefore always find it. The placeholder item is built with value 1.
        If _unitGroups.ContainsKey(_chiefUnit) = False Then
            Dim group = New UnitGroup With {.BaseUnit = _chiefUnit}
            group.Items.Add(New FormattedMeasurementItemRenderable(New FormattedMeasurementItem With {.BaseItem = New MeasurementItem With {.Value = 1}}, 0, 0))
            _unitGroups.Add(_chiefUnit, group)
        End If

        ' Each group's extremes start at opposite infinities so its first item always replaces
        ' them.
        For Each group As KeyValuePair(Of MeasurementItem.BaseUnits, UnitGroup) In _unitGroups
            'Init:
            group.Value.MaxTime = Double.NegativeInfinity
            group.Value.MinTime = Double.PositiveInfinity
            group.Value.BaseUnitMaxValue = Double.NegativeInfinity
            group.Value.BaseUnitMinValue = Double.PositiveInfinity
            ' Searching for Minimum and Maximum Items in the UnitGroup
            For Each RenderedObject In group.Value.Items
                ' Maximum Item
                If RenderedObject.MaxTime > group.Value.MaxTime Then
                    group.Value.MaxTime = RenderedObject.MaxTime
                End If
                ' Minimum Item
                If RenderedObject.MinTime < group.Value.MinTime Then
                    group.Value.MinTime = RenderedObject.MinTime
                End If
                ' Maximum Time
                If RenderedObject.MaxTime > _globalMaxTime Then
                    _globalMaxTime = RenderedObject.MaxTime
                End If
                ' Minimum Time
                If RenderedObject.MinTime < _globalMinTime Then
                    _globalMinTime = RenderedObject.MinTime
                End If
                ' Maximum Value
                If RenderedObject.MaxValue > group.Value.BaseUnitMaxValue Then
                    group.Value.BaseUnitMaxValue = RenderedObject.MaxValue
                End If
                ' Minimum Value
                If RenderedObject.MinValue < group.Value.BaseUnitMinValue Then
                    group.Value.BaseUnitMinValue = RenderedObject.MinValue
                End If
            Next
        Next

        ' Adds DisplayUnits to the Unitgroups, introducing the concept of UnitConversion,
        ' e. g. integer values are more readable than with BaseUnits.
        For Each group As KeyValuePair(Of MeasurementItem.BaseUnits, UnitGroup) In _unitGroups
            ' Example: a factor of 1000000 turns a base maximum of 0.00002 into a display maximum
            ' of 20. The scale limits below are computed from these display values.
            If _unitConversions.ContainsKey(group.Key) Then
                With group.Value
                    .DisplayUnit = _unitConversions(group.Key).DisplayUnit
                    .DisplayUnitFactor = _unitConversions(group.Key).Factor
                    .DisplayUnitMaxValue = .BaseUnitMaxValue * _unitConversions(group.Key).Factor
                    .DisplayUnitMinValue = .BaseUnitMinValue * _unitConversions(group.Key).Factor
                End With
            Else
                With group.Value
                    .DisplayUnit = .BaseUnit.ToString
                    .DisplayUnitFactor = 1
                    .DisplayUnitMaxValue = .BaseUnitMaxValue
                    .DisplayUnitMinValue = .BaseUnitMinValue
                End With
            End If
        Next

        ' Calculate (Display-)Unit Scales
        ' Each UnitGroup has it's own scale provided for Min- and Max values.
        ' Based on these these scales, individual scale lines are rendered.
        Dim localScaleInterval As Double
        For Each group As KeyValuePair(Of MeasurementItem.BaseUnits, UnitGroup) In _unitGroups
            Dim localUnitGroup As UnitGroup = group.Value
            ' the following condition ensures a scale for x-ray and gamma radiation with a minimum valued scale of 90uGy to avoid a ugly high noise scale while panning the patient.
            If Online = False AndAlso group.Value.BaseUnit = MeasurementItem.BaseUnits.Gray AndAlso localUnitGroup.DisplayUnitMaxValue < 0.000090 Then localUnitGroup.DisplayUnitMaxValue = 0.000090
            ' The positive scale comes from the maximum and the negative scale from the minimum.
            ' The second call overwrites localScaleInterval, so only the maximum's step is kept as
            ' the chief grid step.
            CalculateGroupScale(localUnitGroup.DisplayUnitMaxValue, localUnitGroup.DisplayUnitScaleMax, localScaleInterval)
            If group.Key = _chiefUnit Then
                _scaleInterval = localScaleInterval
            End If
            CalculateGroupScale(localUnitGroup.DisplayUnitMinValue, localUnitGroup.DisplayUnitScaleMin, localScaleInterval)
            localUnitGroup = Nothing
        Next

        ' Calculate Time Scale
        Dim timeScale As Double
        ' Uses the same decade rule as CalculateGroupScale, but without the 5 percent margin.
        ' Example: times 0 to 37 give log 1.57, a decade of 10 and a mantissa of 3.7. The step is
        ' then 0.5 times 10 = 5, and the maximum rounds up to 40.
        If Online = False Then
            Dim localLog As Double = Math.Log10(_globalMaxTime - _globalMinTime)
            Dim localFloor As Double = Math.Floor(localLog)
            ' An exact power of ten drops one decade. A span of 100 therefore uses decade 10 and
            ' mantissa 10, which takes the middle branch and a step of 5.
            If localLog = localFloor Then
                localFloor = localFloor - 1
            End If
            timeScale = Math.Pow(10, localFloor)
            localLog = Math.Pow(10, localLog - localFloor)
            If localLog > 0 And localLog <= 2 Then
                _timeInterval = 0.2 * timeScale
            ElseIf localLog > 2 And localLog <= timeScale Then
                _timeInterval = 0.5 * timeScale
            Else
                _timeInterval = 1 * timeScale
            End If
            ' Only the maximum is rounded; the minimum stays at the smallest item time.
            _globalMaxTime = Math.Ceiling(_globalMaxTime / _timeInterval) * _timeInterval
        End If
        ' ResetWindow
        ResetWindow()
    End Sub

    ''' <summary>
    ''' Rounds Value away from zero to a grid-friendly scale limit and returns the grid step through
    ''' ScaleInterval. Example: 47 becomes 49.35 after the 5 percent margin, and log 1.69 gives
    ''' decade 10 and mantissa 4.94. The step is then 5 and the limit is ceil(49.35 / 5) * 5 = 50.
    ''' By the same path, -47 gives -50.
    ''' </summary>
    Private Sub CalculateGroupScale(ByVal Value As Double, ByRef ScaleExtrema As Double, ByRef ScaleInterval As Double)
        ' Zero gives a zero limit and step 1 and skips the logarithm, which would be negative
        ' infinity.
        If Value = 0 Then
            ScaleExtrema = 0
            ScaleInterval = 1
            Exit Sub
        End If
        ' The 5 percent margin is applied only well inside the Double range, so it cannot overflow
        ' to infinity; infinite values pass through unchanged.
        If Value < Double.MaxValue * 0.95 And Value > Double.MinValue * 0.95 Then
            Value *= 1.05
        End If
        Dim localInterval As Double
        Dim localScale As Double
        Dim minus As Boolean = False
        If Value < 0 Then
            minus = True
            Value = Math.Abs(Value)
        End If
        Dim logvalue As Double = Math.Log10(Value)
        localScale = Math.Floor(logvalue)
        If logvalue = localScale Then
            localScale = localScale - 1
        End If
        localInterval = Math.Pow(10, localScale)
        logvalue = Math.Pow(10, logvalue - localScale)
        ' The middle branch needs the mantissa to be at most the decade itself, so for decades of
        ' 1 or less every mantissa above 2 takes the full-decade step. For example, 0.00009
        ' becomes 0.0000945, with decade 0.00001 and mantissa 9.45. That gives step 0.00001 and
        ' limit 0.0001.
        If logvalue > 0 And logvalue <= 2 Then
            ScaleInterval = 0.2 * localInterval
        ElseIf logvalue > 2 And logvalue <= localInterval Then
            ScaleInterval = 0.5 * localInterval
        Else
            ScaleInterval = 1 * localInterval
        End If
        ScaleExtrema = Math.Ceiling(Value / ScaleInterval) * ScaleInterval
        ' If the rounding overflows to infinity, the unrounded magnitude is used instead.
        If Double.IsInfinity(ScaleExtrema) Then
            ScaleExtrema = Value
        End If
        If minus Then
            ScaleExtrema = ScaleExtrema * (-1)
        End If
    End Sub
#End Region

#Region "DataModifications"
    ''' <summary>
    ''' Like every data change, adding an item runs GeneralTransform and resets the view window.
    ''' </summary>
    Public Sub AddData(ByVal Item As IGraphRenderable)
        _renderData.Add(Item)
        GeneralTransform()
    End Sub

    ''' <summary>
    ''' Removing an item that is not in the list leaves the list unchanged, but the transform and
    ''' window reset still run.
    ''' </summary>
    Public Sub RemoveData(ByVal Item As IGraphRenderable)
        _renderData.Remove(Item)
        GeneralTransform()
    End Sub

    Public Function ContainsData(ByVal Item As IGraphRenderable) As Boolean
        Return _renderData.Contains(Item)
    End Function
#End Region

#Region "Display Options"
    ''' <summary>
    ''' Setting the chief unit rebuilds everything. A unit that no item uses gets a placeholder
    ''' group, so the setter does not fail on it.
    ''' </summary>
    Public Property ChiefUnit() As MeasurementItem.BaseUnits
        Get
            Return _chiefUnit
        End Get
        Set(ByVal value As MeasurementItem.BaseUnits)
            _chiefUnit = value
            GeneralTransform()
        End Set
    End Property
#End Region

#Region "RenderData"
    ''' <summary>
    ''' Starts a background render of the current state, aborting any unfinished previous render
    ''' first, which raises RenderingCanceled. Results and cancellations are raised through the
    ''' dispatcher's Invoke, so handlers run on that dispatcher's thread while the caller waits.
    ''' </summary>
    Public Sub RenderDataAsync(ByVal screenSize As Size, ByVal renderOptions As RenderOptions, ByVal dispatcher As System.Windows.Threading.Dispatcher)
        AbortRenderThread(dispatcher)
        renderThread = New System.Threading.Thread(AddressOf Me.RenderDataAsync)
        renderThread.Start(New DataForRendering With {.RenderOptions = renderOptions, .ScreenSize = screenSize, .Dispatcher = dispatcher})
    End Sub
    Private Sub AbortRenderThread(ByVal dispatcher As System.Windows.Threading.Dispatcher)
        If Me.renderThread Is Nothing OrElse Me.renderThread.IsAlive = False Then Exit Sub
        Me.renderThread.Abort()
        ' Invoke blocks the calling thread until the handler has run on the dispatcher thread;
        ' when called from that thread itself, it runs directly.
        dispatcher.Invoke(Sub() RaiseEvent RenderingCanceled(Me, New EventArgs))
    End Sub
    ''' <summary>
    ''' Thread entry point; its untyped parameter is the DataForRendering built by the public
    ''' overload.
    ''' </summary>
    Private Sub RenderDataAsync(ByVal data As Object)
        Dim rdata As DataForRendering = DirectCast(data, DataForRendering)
        Dim localResult As List(Of TypedPathFigureCollection)
        Try
            localResult = RenderData(rdata.ScreenSize, rdata.RenderOptions)
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is System.Collections.Generic.KeyNotFoundException
            ' The data or the chief unit changed during the render, so this result is dropped.
            rdata.Dispatcher.Invoke(Sub() RaiseEvent RenderingCanceled(Me, New EventArgs))
            Exit Sub
        End Try
        Try
            rdata.Dispatcher.Invoke(Sub() RaiseEvent RenderingFinished(Me, New RenderedData(localResult)))
        Catch ex As MissingMethodException

        End Try
    End Sub
    ''' <summary>
    ''' Bundles the three arguments into the single object that the thread start accepts.
    ''' </summary>
    Private Class DataForRendering
        Public ScreenSize As Size
        Public RenderOptions As RenderOptions
        Public Dispatcher As System.Windows.Threading.Dispatcher
    End Class


    ''' <summary>
    ''' Synchronous render. PrepareRendering must run first, because it sets each group's view
    ''' window, its pixel values and _timeFactor, all of which the item renders read.
    ''' </summary>
    Public Function RenderData(ByVal ScreenSize As Size, ByVal RenderOptions As RenderOptions) As List(Of TypedPathFigureCollection)
        PrepareRendering(ScreenSize, RenderOptions)
        Return RenderData(RenderOptions)
    End Function


    ''' <summary>
    ''' Produces one typed, frozen figure collection per item, in data-list order. Each item is
    ''' scaled with its own unit group's window and pixel values plus the shared time factor.
    ''' </summary>
    Private Function RenderData(ByVal RenderOptions As RenderOptions) As List(Of TypedPathFigureCollection)
        Dim result As New List(Of TypedPathFigureCollection)
        For Each item In _renderData
            Dim group As UnitGroup
            group = _unitGroups(item.BaseUnit)
            Dim pathFigureCollection As PathFigureCollection
            pathFigureCollection = item.Render(group.ViewWindow, group.PixelPerDisplayUnit, group.PixelShiftValue, _timeFactor, RenderOptions)
            Dim tPathFigureCollection As New TypedPathFigureCollection(item.ItemType, pathFigureCollection, item.BaseUnit)
            ' Freezing makes the figures read-only and usable from another thread, which
            ' RenderDataAsync relies on when it passes them to the dispatcher thread.
            tPathFigureCollection.PathFigureCollection.Freeze()
            result.Add(tPathFigureCollection)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps the main window, which is in chief display units, onto every group. The time factor
    ''' comes first: 800 pixels across a 40 second window give 20 pixels per second. The window's
    ''' position is then expressed as fractions of the chief scale height. Each group gets the same
    ''' fractions of its own scale, so all series stay aligned on one vertical axis.
    ''' </summary>
    Private Sub PrepareRendering(ByVal ScreenSize As Size, ByVal RenderOptions As RenderOptions)
        'All the transformations for this specific rendering are done here.
        If _viewWindow Is Nothing Then
            GeneralTransform()
        End If
        'Fit by Time and Value
        'Rendering by Width and Height is the same, according that is the same angle! (by square pixels)

        _timeFactor = ScreenSize.Width / _viewWindow.Duration

        Dim chiefGroup As UnitGroup = _unitGroups(_chiefUnit)
        ' The height is the scale maximum plus the magnitude of the scale minimum, which is the
        ' full span when the minimum is zero or negative. Example: a chief scale of -10 to 50 is
        ' 60 high, and a window of -10 to 20 gives fractions 0 and 0.5.
        Dim chiefHeight = (Math.Abs(chiefGroup.DisplayUnitScaleMin) + chiefGroup.DisplayUnitScaleMax)
        Dim chiefVWMin = (Math.Abs(chiefGroup.DisplayUnitScaleMin) + _viewWindow.ValueMin) / chiefHeight
        Dim chiefVWMax = (Math.Abs(chiefGroup.DisplayUnitScaleMin) + _viewWindow.ValueMax) / chiefHeight

        For Each group As UnitGroup In _unitGroups.Values
            Dim groupheight As Double
            Dim newViewWindowvalueMin As Double
            Dim newViewWindowvalueMax As Double
            groupheight = Math.Abs(group.DisplayUnitScaleMin) + group.DisplayUnitScaleMax
            ' Continuing the example, a group scaled 0 to 0.0001 gets the window 0 to 0.00005.
            newViewWindowvalueMin = (groupheight * chiefVWMin) + group.DisplayUnitScaleMin
            newViewWindowvalueMax = (groupheight * chiefVWMax) + group.DisplayUnitScaleMin
            If RenderOptions.StartViewWindowFromZero Then
                newViewWindowvalueMin = 0
            End If
            ' A zero-height window is widened by 0.1 display units so the group keeps a height to
            ' scale against.
            If newViewWindowvalueMax = newViewWindowvalueMin Then
                newViewWindowvalueMax = newViewWindowvalueMin + 0.1
            End If
            group.ViewWindow = New ViewWindow(_viewWindow.StartTime, _viewWindow.EndTime, newViewWindowvalueMin, newViewWindowvalueMax)
            group.SetPixelValues(ScreenSize, group.ViewWindow)
        Next
    End Sub

    ''' <summary>
    ''' Builds the grid lines. Horizontal lines run from zero up to the chief scale maximum and from
    ''' one step below zero down to the chief minimum, _scaleInterval apart. Vertical lines run
    ''' every _timeInterval from one step after zero up to the global maximum time. Lines on or
    ''' outside the main window's edges are dropped, so only interior grid lines are returned.
    ''' </summary>
    Public Function RenderCoordinateSystem(ByVal ScreenSize As Size, ByVal RenderOptions As RenderOptions) As PathFigureCollection
        Dim renderedLines As New PathFigureCollection
        Dim renderedLine As PathFigure

        For scaleValue As Double = 0 To _unitGroups(_chiefUnit).DisplayUnitScaleMax Step _scaleInterval
            renderedLine = AddHorizontalAxis(scaleValue)
            If renderedLine IsNot Nothing Then renderedLines.Add(renderedLine)
        Next
        ' The negative loop starts one step below zero so the zero line is not added twice.
        For scaleValue As Double = 0 - _scaleInterval To _unitGroups(_chiefUnit).DisplayUnitScaleMin Step -_scaleInterval
            renderedLine = AddHorizontalAxis(scaleValue)
            If renderedLine IsNot Nothing Then renderedLines.Add(renderedLine)
        Next
        For scaleValue As Double = 0 + _timeInterval To _globalMaxTime Step _timeInterval
            renderedLine = AddVerticalAxis(scaleValue)
            If renderedLine IsNot Nothing Then renderedLines.Add(renderedLine)
        Next
        Return renderedLines
    End Function

    ''' <summary>
    ''' Converts a chief display value into a y pixel measured from the top. With a window of 0 to
    ''' 50 and 10 pixels per unit, the value 10 lands at (50 - 10) * 10 = 400. The line spans the
    ''' full window width.
    ''' </summary>
    Private Function AddHorizontalAxis(ByVal AxisValue As Double) As PathFigure
        If AxisValue <= _viewWindow.ValueMin Or AxisValue >= _viewWindow.ValueMax Then Return Nothing
        Dim axis As New PathFigure
        Dim newValue As Double
        newValue = (_viewWindow.ValueMax - (Math.Abs(_viewWindow.ValueMin) + AxisValue) + _viewWindow.ValueMin) * _unitGroups(_chiefUnit).PixelPerDisplayUnit
        axis.StartPoint = New Windows.Point(0, newValue)
        Dim linesegment As New LineSegment(New Windows.Point((_viewWindow.Duration * _timeFactor), newValue), True)
        linesegment.Freeze()
        axis.Segments.Add(linesegment)
        axis.Freeze()
        Return axis
    End Function

    ''' <summary>
    ''' Vertical line at a time value. Its x is rounded to whole pixels by CInt, and the line runs
    ''' from the top down to the window height times the chief group's pixels per unit.
    ''' </summary>
    Private Function AddVerticalAxis(ByVal AxisValue As Double) As PathFigure
        If AxisValue <= _viewWindow.StartTime Or AxisValue >= _viewWindow.EndTime Then Return Nothing
        Dim axis As New PathFigure
        axis.StartPoint = New Windows.Point(CInt((AxisValue - _viewWindow.StartTime) * _timeFactor), 0)
        Dim linesegment As New LineSegment(New Windows.Point(CInt((AxisValue - _viewWindow.StartTime) * _timeFactor), _viewWindow.Height * _unitGroups(_chiefUnit).PixelPerDisplayUnit), True)
        linesegment.Freeze()
        axis.Segments.Add(linesegment)
        axis.Freeze()
        Return axis
    End Function

    ''' <summary>
    ''' Returns a zero-line entry for each group whose own window crosses zero. The line itself is
    ''' placed with the main window and the chief group's pixel scale. An entry's collection stays
    ''' empty when zero lies on the main window's edge.
    ''' </summary>
    Public Function RenderXAxis(ByVal ScreenSize As Size, ByVal RenderOptions As RenderOptions) As Dictionary(Of MeasurementItem.BaseUnits, PathFigureCollection)
        Dim result As New Dictionary(Of MeasurementItem.BaseUnits, Windows.Media.PathFigureCollection)
        For Each group In _unitGroups
            If group.Value.ViewWindow IsNot Nothing AndAlso group.Value.ViewWindow.ValueMin < 0 AndAlso group.Value.ViewWindow.ValueMax > 0 Then
                Dim localPathFigures As New PathFigureCollection
                Dim localPathFigure As PathFigure
                localPathFigure = AddHorizontalAxis(0)
                If localPathFigure IsNot Nothing Then localPathFigures.Add(localPathFigure)
                result.Add(group.Key, localPathFigures)
            End If
        Next
        Return result
    End Function
#End Region

#Region "Online"
    ''' <summary>
    ''' Transform for live data. It skips the minimum Gray scale and the time grid rounding, so the
    ''' time range follows the data exactly.
    ''' </summary>
    Public Sub OnlineTransform()
        GeneralTransform(True)
    End Sub

    ''' <summary>
    ''' Converts a screen pixel into seconds and a chief display value, flipping y so values grow
    ''' upward. On a 500 pixel screen, pixel y 100 becomes 400; with 10 pixels per unit, shift 0 and
    ''' scale minimum 0, the value is 400 / 10 = 40. Without a chief group or a window it returns
    ''' Nothing, which for the Point structure is (0, 0).
    ''' </summary>
    Public Function Translate(ByVal ScreenPixel As Windows.Point, ByVal ScreenSize As Size) As Windows.Point
        Dim group As UnitGroup
        Dim time As Double
        Dim value As Double
        If _unitGroups IsNot Nothing AndAlso _unitGroups.ContainsKey(_chiefUnit) AndAlso _viewWindow IsNot Nothing Then
            group = _unitGroups(_chiefUnit)
        Else
            Return Nothing
        End If
        'SI values must be inverted vertically!
        ScreenPixel.Y = ScreenSize.Height - ScreenPixel.Y
        time = (CDbl(ScreenPixel.X) / _timeFactor) + _viewWindow.StartTime
        ' The reciprocal of pixels-per-unit divided by the shifted pixel equals that pixel divided
        ' by pixels-per-unit.
        value = ((group.PixelPerDisplayUnit / CDbl(ScreenPixel.Y + group.PixelShiftValue)) ^ -1) + group.DisplayUnitScaleMin
        Return New Windows.Point(time, value)
    End Function
#End Region

#Region "Zoom & Pan"
    ''' <summary>
    ''' Keeps the left half of the window, so 0 to 40 becomes 0 to 20. Only the time range changes;
    ''' the value range stays.
    ''' </summary>
    Public Sub ZoomInFix()
        _viewWindow.EndTime = _viewWindow.EndTime - (_viewWindow.Duration / 4 * 2)
    End Sub

    ''' <summary>
    ''' Restores the full range by editing the existing window object, unlike ResetWindow, which
    ''' replaces it. Code holding the reference from Window therefore sees the change.
    ''' </summary>
    Public Sub ZoomOutFix()
        With _viewWindow
            .EndTime = _globalMaxTime
            .StartTime = _globalMinTime
            .ValueMax = _unitGroups(_chiefUnit).DisplayUnitScaleMax
            .ValueMin = _unitGroups(_chiefUnit).DisplayUnitScaleMin
        End With
    End Sub

    ''' <summary>
    ''' Which border stopped the last Pan. Only one is reported: the last border checked that was
    ''' hit.
    ''' </summary>
    Public Enum CrashLocation
        NoCrash
        CrashLeft
        CrashRight
        CrashTop
        CrashBottom
    End Enum

    ''' <summary>
    ''' Shifts the window by its start time minus SIPoint.X and by its top value minus SIPoint.Y,
    ''' clamped to the global time range and the chief scale. Example: a window of 10 to 30 inside a
    ''' range of 0 to 40, with SIPoint.X 25, gives a shift of -15. The start would reach -5, so the
    ''' shift is cut to -10, the window becomes 0 to 20, and CrashLeft is returned.
    ''' </summary>
    Public Function Pan(ByVal SIPoint As Windows.Point) As CrashLocation
        Dim crash As CrashLocation = CrashLocation.NoCrash
        Dim x As Double = (SIPoint.X - _viewWindow.StartTime) * (-1)
        Dim y As Double = (SIPoint.Y - _viewWindow.ValueMax) * (-1)
        'Stop panning if data is reached top, bottom, left or right. If the panning goes over the border, the panning steps will be reduced following this method:
        'do d = dx - (Re - (Vmax - x))
        'do d = dx - (Re - (Vmin - y))
        If ((_viewWindow.StartTime + x) < _globalMinTime) Then
            crash = CrashLocation.CrashLeft
            x = _globalMinTime - _viewWindow.StartTime
        End If
        ' This check uses the possibly already clamped x. When both time edges are crossed, the
        ' right edge wins and the window's end is pinned to the global maximum.
        If ((_viewWindow.EndTime + x) > _globalMaxTime) Then
            crash = CrashLocation.CrashRight
            x = _globalMaxTime - _viewWindow.EndTime
        End If
        If ((_viewWindow.ValueMax + y) > (_unitGroups(ChiefUnit).DisplayUnitScaleMax)) Then
            crash = CrashLocation.CrashTop
            y = _unitGroups(ChiefUnit).DisplayUnitScaleMax - _viewWindow.ValueMax
        End If
        ' As with time, the bottom check runs after the top check and wins when both limits are
        ' crossed.
        If ((_viewWindow.ValueMin + y) < (_unitGroups(ChiefUnit).DisplayUnitScaleMin)) Then
            crash = CrashLocation.CrashBottom
            y = _unitGroups(ChiefUnit).DisplayUnitScaleMin - _viewWindow.ValueMin
        End If

        _viewWindow.StartTime += x
        _viewWindow.EndTime += x
        _viewWindow.ValueMin += y
        _viewWindow.ValueMax += y

        Return crash
    End Function
#End Region

#Region "Classes"
    Protected Class UnitGroup
        ' UnitGroup refers to a group of data which have the same baseunit e. g. all objects with baseunit = Gray are represented in the first UnitGroup
        Public Items As New List(Of IGraphRenderable)
        Public BaseUnit As MeasurementItem.BaseUnits
        Public DisplayUnit As String
        ' The following two variables declare the factor between the baseunit represenation of the data e. g. 1.0E-5 Gy and a
        ' more user convenient unit e. g. 10 uGy or 10 ag (there is no ag unit, but everybody understands this nomenclature).
        ' This means the factor is used as numerator. The new quantity will be higher so an integer representation is possible.
        Public DisplayUnitFactor As Double
        ' Type specific DisplayUnit values
        Public MinTime As Double
        Public MaxTime As Double
        ''' <summary>
        ''' Extremes in base units, filled by GeneralTransform; the display values are these times
        ''' DisplayUnitFactor.
        ''' </summary>
        Public BaseUnitMinValue As Double
        Public BaseUnitMaxValue As Double
        Public DisplayUnitMinValue As Double = Double.NaN
        Public DisplayUnitMaxValue As Double = Double.NaN
        ' DisplayUnit specific DisplayUnit values
        Public DisplayUnitScaleMin As Double = Double.NaN
        Public DisplayUnitScaleMax As Double = Double.NaN
        'Rendering propterties
        Private _viewWindow As ViewWindow = Nothing
        ''' <summary>
        ''' Both pixel values stay NaN until SetPixelValues runs from PrepareRendering.
        ''' </summary>
        Private _pixelPerDisplayUnit As Double = Double.NaN
        Private _pixelShiftValue As Double = Double.NaN
        ' getters and setters for Render property block
        Public Property ViewWindow() As ViewWindow
            Get
                Return _viewWindow
            End Get
            Set(ByVal value As ViewWindow)
                _viewWindow = value
            End Set
        End Property
        Public ReadOnly Property PixelPerDisplayUnit() As Double
            Get
                Return _pixelPerDisplayUnit
            End Get
        End Property
        Public ReadOnly Property PixelShiftValue() As Double
            Get
                Return _pixelShiftValue
            End Get
        End Property

        ''' <summary>
        ''' Example: a window of 0 to 0.00005 on a 500 pixel high screen gives 10000000 pixels per
        ''' unit and no shift. A zero comparable height would give infinity, which is replaced by 1.
        ''' </summary>
        Public Sub SetPixelValues(ByVal ScreenSize As Size, ByVal ViewWindow As ViewWindow)
            _viewWindow = ViewWindow
            Dim ComparableHeight As Double = ((Me._viewWindow.ValueMax - Math.Abs(Me._viewWindow.ValueMin)))
            _pixelPerDisplayUnit = ScreenSize.Height / ComparableHeight
            If Double.IsInfinity(_pixelPerDisplayUnit) Then _pixelPerDisplayUnit = 1
            Me._pixelShiftValue = Math.Abs(Me._viewWindow.ValueMin) * _pixelPerDisplayUnit
        End Sub
    End Class

    ''' <summary>
    ''' Mutable window in seconds and display units; Duration and Height are worked out on each
    ''' read.
    ''' </summary>
    Public Class ViewWindow
        Public StartTime As Double
        Public EndTime As Double
        Public ValueMin As Double
        Public ValueMax As Double

        Public ReadOnly Property Duration As Double
            Get
                Return Me.EndTime - Me.StartTime
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Me.ValueMax - Me.ValueMin
            End Get
        End Property

        Public Sub New(ByVal StartTime As Double, ByVal EndTime As Double, ByVal ValueMin As Double, ByVal ValueMax As Double)
            Me.StartTime = StartTime
            Me.EndTime = EndTime
            Me.ValueMax = ValueMax
            Me.ValueMin = ValueMin
        End Sub
    End Class

    ''' <summary>
    ''' Factor multiplies base-unit values into DisplayUnit values.
    ''' </summary>
    Public Class UnitConversion
        Public DisplayUnit As String
        Public Factor As Double
    End Class

    ''' <summary>
    ''' When set, PrepareRendering makes every group's window start at zero.
    ''' </summary>
    Public Class RenderOptions
        Public StartViewWindowFromZero As Boolean
    End Class

    ''' <summary>
    ''' Pairs a frozen figure collection with the item type and base unit it came from, so consumers
    ''' can choose formats and colors. BaseUnit defaults to None.
    ''' </summary>
    Public Class TypedPathFigureCollection
        Public ItemType As Measurement.ItemTypes
        Public BaseUnit As MeasurementItem.BaseUnits
        Public PathFigureCollection As Windows.Media.PathFigureCollection
        Public Sub New(ByVal ItemType As Measurement.ItemTypes, ByVal PathFigureCollection As Windows.Media.PathFigureCollection, Optional ByVal BaseUnit As MeasurementItem.BaseUnits = MeasurementItem.BaseUnits.None)
            Me.ItemType = ItemType
            Me.PathFigureCollection = PathFigureCollection
            Me.BaseUnit = BaseUnit
        End Sub
    End Class

    ''' <summary>
    ''' Drawing options for one item type. The constructor resolves colors from resources. The brush
    ''' getters look the color up again with the given base unit while a stored solid brush still
    ''' has the default color.
    ''' </summary>
    Public Class GraphPathFigureFormat
        Public Const StrokeThicknessStandard As Double = 1.5
        Public Const StrokeThicknessHighlight As Double = 3
        Private _itemType As Measurement.ItemTypes = Measurement.ItemTypes.None
        Public StrokeThickness As Double = StrokeThicknessStandard
        Public DoFill As Boolean = False
        Public DoStroke As Boolean = True
        Public Visible As Boolean = True
        Private _stroke As Brush = Nothing
        Public StrokeDashArray As DoubleCollection
        Private _fillFilling As Brush = Nothing

        Public ReadOnly Property ItemType As Measurement.ItemTypes
            Get
                Return Me._itemType
            End Get
        End Property

        Public Property Stroke(Optional ByVal BaseUnit As MeasurementItem.BaseUnits = MeasurementItem.BaseUnits.None) As Brush
            Get
                ' The default Color value is what GetStrokeColor returns when no color is found. A
                ' brush of that color is therefore treated as unresolved, and it is replaced by a
                ' fresh lookup for BaseUnit.
                If _stroke.GetType Is GetType(SolidColorBrush) Then
                    If DirectCast(_stroke, SolidColorBrush).Color = New SolidColorBrush(Nothing).Color Then
                        _stroke = New SolidColorBrush(GetStrokeColor(Me.ItemType, BaseUnit))
                    End If
                End If
                Return _stroke
            End Get
            Set(ByVal value As Brush)
                _stroke = value
            End Set
        End Property

        Public Property FillFilling(Optional ByVal BaseUnit As MeasurementItem.BaseUnits = MeasurementItem.BaseUnits.None) As Brush
            Get
                If _fillFilling.GetType Is GetType(SolidColorBrush) Then
                    If DirectCast(_fillFilling, SolidColorBrush).Color = New SolidColorBrush(Nothing).Color Then
                        _fillFilling = New SolidColorBrush(GetFillColor(Me.ItemType, BaseUnit))
                    End If
                End If
                Return _fillFilling
            End Get
            Set(ByVal value As Brush)
                _fillFilling = value
            End Set
        End Property

        Public Sub New(ByVal ItemType As Measurement.ItemTypes, ByVal BaseUnit As MeasurementItem.BaseUnits)
            Me._itemType = ItemType
            _stroke = New SolidColorBrush(GetStrokeColor(ItemType, BaseUnit))
            _fillFilling = New SolidColorBrush(GetFillColor(ItemType, BaseUnit))
        End Sub
    End Class
#End Region

#Region "Shared methods"
    ''' <summary>
    ''' Scratch fields reused by every OutputPathFigureCollection call. The clip geometry is one
    ''' instance, set as the Clip of every path added, and each call resizes it to the current
    ''' canvas.
    ''' </summary>
    Private Shared _pathGeometry As PathGeometry
    Private Shared _seriesPath As System.Windows.Shapes.Path
    Private Shared _clipRectGeo As New RectangleGeometry
    Private Shared _clipRect As Windows.Rect = Nothing

    ''' <summary>
    ''' Wraps a figure collection in one Path shape and adds it to the canvas. A missing format, or
    ''' one made for another item type, is replaced by a default for ItemType and BaseUnit, and an
    ''' invisible format adds nothing. The path carries the item type as its Tag and the type's long
    ''' label as its tooltip, and is clipped to the canvas size. This must run on the canvas's
    ''' thread, since it creates and adds UI elements.
    ''' </summary>
    Public Shared Sub OutputPathFigureCollection(ByVal Collection As PathFigureCollection, ByVal ItemType As Measurement.ItemTypes, ByVal OutputCanvas As Controls.Canvas, Optional ByVal Format As GraphPathFigureFormat = Nothing, Optional ByVal BaseUnit As MeasurementItem.BaseUnits = MeasurementItem.BaseUnits.None)
        If Format Is Nothing Then
            Format = New GraphPathFigureFormat(ItemType, BaseUnit)
        ElseIf ItemType <> Format.ItemType Then
            Format = New GraphPathFigureFormat(ItemType, BaseUnit)
        End If
        If Format.Visible = False Then Exit Sub
        _pathGeometry = New PathGeometry
        For Each _pathFigure As PathFigure In Collection
            _pathGeometry.Figures.Add(_pathFigure)
        Next
        _pathGeometry.Freeze()
        _seriesPath = New Windows.Shapes.Path
        _seriesPath.SnapsToDevicePixels = True
        _seriesPath.StrokeThickness = Format.StrokeThickness
        If (Format.DoStroke) AndAlso Format.Stroke(BaseUnit) IsNot Nothing Then
            _seriesPath.Stroke = Format.Stroke(BaseUnit)
            _seriesPath.StrokeDashArray = Format.StrokeDashArray
        End If
        If (Format.DoFill) AndAlso Format.FillFilling(BaseUnit) IsNot Nothing Then
            _seriesPath.Fill = Format.FillFilling(BaseUnit)
        End If
        _seriesPath.HorizontalAlignment = HorizontalAlignment.Left
        _seriesPath.VerticalAlignment = VerticalAlignment.Center
        _seriesPath.ToolTip = MeasurementFormatter.LabelLong(ItemType)
        _seriesPath.Tag = ItemType
        _seriesPath.Data = _pathGeometry
        _clipRect.Width = OutputCanvas.ActualWidth
        _clipRect.Height = OutputCanvas.ActualHeight
        _clipRectGeo.Rect = _clipRect
        _seriesPath.Clip = _clipRectGeo
        OutputCanvas.ClipToBounds = True
        OutputCanvas.Children.Add(_seriesPath)
    End Sub

    ''' <summary>
    ''' Reads a six-digit RRGGBB hex string from the item-type resource, falling back to the
    ''' base-unit resource. For example, FF8000 gives red 255, green 128 and blue 0. A missing
    ''' entry, a wrong length or bad digits all end in the default Color, which the format brushes
    ''' treat as not found.
    ''' </summary>
    Public Shared Function GetStrokeColor(ByVal ItemType As Measurement.ItemTypes, Optional ByVal BaseUnit As MeasurementItem.BaseUnits = MeasurementItem.BaseUnits.None) As Windows.Media.Color
        Try
            Dim str As String = CStr(My.Resources.GraphColorsByItemType.ResourceManager.GetObject(ItemType.ToString))
            If str Is Nothing Then
                str = CStr(My.Resources.GraphColorsByBaseUnit.ResourceManager.GetObject(BaseUnit.ToString))
                If str Is Nothing Then Return Nothing
            End If
            If str Is Nothing Then Return Nothing
            If Not str.Length = 6 Then Throw New FormatException("Colorstring has wrong format!")
            Dim RByte As Byte
            Dim GByte As Byte
            Dim BByte As Byte
            Try
                RByte = CByte(Convert.ToInt16(str.Substring(0, 2), 16))
                GByte = CByte(Convert.ToInt16(str.Substring(2, 2), 16))
                BByte = CByte(Convert.ToInt16(str.Substring(4, 2), 16))
            Catch ex As Exception
                Throw New Exception("Error while building color.", ex)
            End Try
            Return Windows.Media.Color.FromRgb(RByte, GByte, BByte)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Accepts RRGGBB or AARRGGBB hex from the item-type resource, and uses the base-unit resource
    ''' only when a base unit is given. A fully opaque result gets alpha 80, so six-digit entries
    ''' and FF alphas both draw translucent, while any other alpha is kept. A missing string throws
    ''' on the length check and, like every failure, returns a color with alpha 0, so nothing
    ''' visible is filled.
    ''' </summary>
    Public Shared Function GetFillColor(ByVal ItemType As Measurement.ItemTypes, Optional ByVal BaseUnit As MeasurementItem.BaseUnits = MeasurementItem.BaseUnits.None) As Windows.Media.Color
        Try
            Dim str As String = CStr(My.Resources.GraphFillColorsByItemType.ResourceManager.GetObject(ItemType.ToString))
            If str Is Nothing And BaseUnit <> MeasurementItem.BaseUnits.None Then
                str = CStr(My.Resources.GraphFillColorsByBaseUnit.ResourceManager.GetObject(BaseUnit.ToString))
            End If
            If Not str.Length = 6 And Not str.Length = 8 Then Throw New FormatException("Colorstring has wrong format!")
            Dim AByte As Byte
            Dim RByte As Byte
            Dim GByte As Byte
            Dim BByte As Byte
            Try
                If str.Length = 6 Then
                    AByte = 255
                    RByte = CByte(Convert.ToInt16(str.Substring(0, 2), 16))
                    GByte = CByte(Convert.ToInt16(str.Substring(2, 2), 16))
                    BByte = CByte(Convert.ToInt16(str.Substring(4, 2), 16))
                Else
                    AByte = CByte(Convert.ToInt16(str.Substring(0, 2), 16))
                    RByte = CByte(Convert.ToInt16(str.Substring(2, 2), 16))
                    GByte = CByte(Convert.ToInt16(str.Substring(4, 2), 16))
                    BByte = CByte(Convert.ToInt16(str.Substring(6, 2), 16))
                End If
            Catch ex As Exception
                Throw New Exception("Error while building color.", ex)
            End Try
            Dim result As Windows.Media.Color = Windows.Media.Color.FromArgb(AByte, RByte, GByte, BByte)
            If result.A = 255 Then result.A = 80
            Return result
        Catch ex As Exception
            Return Windows.Media.Color.FromArgb(0, 10, 10, 10)
        End Try
    End Function
#End Region

End Class
