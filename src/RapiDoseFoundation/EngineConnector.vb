Imports MultimeterEngine
Imports RapiDoseSimEngine
Imports MultiMeterConnector
''' <summary>
''' Keeps the measurement session and its formatted counterpart in step, tracks the current
''' measurement and the sensor channels of a connected multimeter, and forwards engine events to the
''' UI.
''' </summary>
Public Class EngineConnector

#Region "Public properties"
    Private _featureSwitcher As New UIFeatureSwitcher

    Public ReadOnly Property FeatureSwitcher() As UIFeatureSwitcher
        Get
            Return _featureSwitcher
        End Get
    End Property

    Private _sensorInfoExternalChannels As New List(Of Sensor)
    Private _sensorInfoCurrentSensors As New List(Of Sensor)
    Private _sensorInfoExternalChannelCalibrations As New Dictionary(Of String, Sensor.Calibration)
    ''' <summary>
    ''' These are the live lists. _engine_Connected and _engine_Disconnected rewrite them in place,
    ''' so callers see those changes.
    ''' </summary>
    Public ReadOnly Property SensorInfoCurrentSensors() As List(Of Sensor)
        Get
            Return _sensorInfoCurrentSensors
        End Get
    End Property

    Public ReadOnly Property SensorInfoExternalChannelCalibrations() As Dictionary(Of String, Sensor.Calibration)
        Get
            Return _sensorInfoExternalChannelCalibrations
        End Get
    End Property

    Public ReadOnly Property SensorInfoExternalChannels() As List(Of Sensor)
        Get
            Return _sensorInfoExternalChannels
        End Get
    End Property

    Private _sensorInfoInvertDoseRatio As Boolean = False
    Public Property SensorInfoInvertDoseRatio() As Boolean
        Get
            Return _sensorInfoInvertDoseRatio
        End Get
        Set(ByVal value As Boolean)
            _sensorInfoInvertDoseRatio = value
        End Set
    End Property

    ''' <summary>
    ''' Sensors are matched by Serial, not by reference, so a sensor object from an earlier
    ''' connection counts as present when the device reports the same serial. Sensor must not be
    ''' Nothing.
    ''' </summary>
    Public Function SensorListContains(ByVal List As List(Of MultiMeterConnector.Sensor), ByVal Sensor As MultiMeterConnector.Sensor) As Boolean
        For Each sen As MultiMeterConnector.Sensor In List
            If sen.Serial = Sensor.Serial Then
                Return True
            End If
        Next
        Return False
    End Function


    Private _currentMeasurement As Measurement 'set the name as it better reminds you that it's private..
    Public Property CurrentMeasurement() As Measurement
        Get
            Return _currentMeasurement
        End Get
        Set(ByVal value As Measurement)

            ' Nothing is accepted and clears the selection. Any other value must be an item of the
            ' measurement session.
            If value IsNot Nothing Then
                If Not _myMeasurementSession.Items.Contains(value) Then
                    Throw New ArgumentException("Measurement is not in list of measurements")
                End If
            End If

            _currentMeasurement = value

            ' Raised after the field is set, so the getter of CurrentFormattedMeasurement already
            ' resolves the new value. It is raised even when the value did not change.
            RaiseEvent CurrentMeasurementChanged(CurrentFormattedMeasurement)

            FormatDisplayProfileView(value)
        End Set

    End Property

    Public Property DisplayProfileList() As DisplayProfileList
        Get
            Return _displayProfileList
        End Get
        Set(ByVal value As DisplayProfileList)
            _displayProfileList = value
        End Set
    End Property
    Private _measurementFormat As MeasurementFormat = Nothing
    Private _displayProfile As DisplayProfile = Nothing
    Private _displayProfileList As DisplayProfileList = Nothing
    Public Property DisplayProfile() As DisplayProfile
        Get
            Return _displayProfile
        End Get
        Set(ByVal value As DisplayProfile)
            ' Nothing is refused. A new profile re-renders the view for the current measurement.
            If value Is Nothing Then
                Throw New ArgumentException("Nothing not allowed.")
            End If

            _displayProfile = value
            RefreshDisplayProfileView()
        End Set
    End Property

    Public Property CurrentFormattedMeasurement() As FormattedMeasurement
        'where should the formatted measurements live?

        'problem is, that you need to get a handle on a currently selected session memory
        'you cannot have the same formatted measurement twice in the formattedSession 
        'or in other words: does the App ned to have the possibility to add the same measurement twice ?

        'If a single measurement could be double or triple or more in a measurement session,
        'how would you know, wich ofthe - say - three measurements is selected in an overview dialog?
        'we therefore (as before) assume, that a means of identification would be still lacking

        'However, a measurement must therefore not be 'double' which is what I do is here below.
        Get
            ' The lookup uses reference identity on BaseMeasurement. When nothing matches, a
            ' formatted measurement is built on the fly and is not added to the formatted session.
            Dim existing As FormattedMeasurement = _myFormattedMeasurementSession.Items.FirstOrDefault(Function(p As FormattedMeasurement) p.BaseMeasurement Is _currentMeasurement)

            'there is no such FormattedMeasurement
            If existing Is Nothing Then
                'Construct a new one
                Return MeasurementFormatter.Format(_currentMeasurement, Me.MeasurementFormat)
            End If
            Return existing
        End Get

        Set(ByVal value As FormattedMeasurement)
            If value IsNot Nothing Then
                If Not _myMeasurementSession.Items.Contains(value.BaseMeasurement) Then
                    Throw New ArgumentException("BaseMeasurement is not in list of measurements")
                Else
                    'if the measurement is in MyMeasurementSession, we must raise the CurrentMeasurementChanged
                    CurrentMeasurement = value.BaseMeasurement

                    ' The CurrentMeasurement setter already formats the view, so this assignment
                    ' raises DisplayProfileViewChanged twice.
                    RefreshDisplayProfileView()
                End If
            Else
                CurrentMeasurement = Nothing
            End If
        End Set
    End Property

    Public Property MeasurementFormat() As MeasurementFormat
        Get
            Return _measurementFormat
        End Get
        Set(ByVal value As MeasurementFormat)
            If value Is Nothing Then
                Throw New ArgumentException("Nothing not allowed.")
            End If

            ' Every formatted measurement depends on the format, so the whole formatted session
            ' and the view are rebuilt.
            _measurementFormat = value

            'change in format probably required change in formatted sessions objects too
            Refresh()
        End Set
    End Property

    ' this is necessary as there can be other engines than multimeterengine
    Private WithEvents _engine As IRapiDoseEngine
    Public ReadOnly Property Engine() As IRapiDoseEngine
        Get
            Return _engine
        End Get
    End Property

    Private _myFormattedDisplayProfileView As New FormattedMeasurementItemList

    Public ReadOnly Property MyFormattedDisplayProfileView() As FormattedMeasurementItemList
        Get
            Return _myFormattedDisplayProfileView
        End Get
    End Property


    ''' <summary>
    ''' Declared WithEvents, so assigning a new session in MyMeasurementSession detaches the
    ''' CollectionChanged handler from the old session and attaches it to the new one.
    ''' </summary>
    Private WithEvents _myMeasurementSession As New MeasurementSession
    Private WithEvents _myFormattedMeasurementSession As New FormattedMeasurementSession

    Public ReadOnly Property MyFormattedMeasurementSession() As FormattedMeasurementSession
        Get
            Return _myFormattedMeasurementSession
        End Get
    End Property

    ' reset STARTS a new empty session
    'problem: Measurements in _myMeasurementSession may not be added to a new list easily 
    Public Property MyMeasurementSession() As MeasurementSession
        Get
            Return _myMeasurementSession
        End Get
        Set(value As MeasurementSession)
            'prevent _myFormattedMeasurementSession from being out of sync 
            CurrentFormattedMeasurement = Nothing

            'This makes only sense, when a formatted session is going to be added to an existing,
            'but reset the whole _myMeasurementSession
            _myMeasurementSession = value

            'avoid a meaningless reference to the base measurement: if a new session is created
            'this is the only save reference 
            If _myMeasurementSession.Items.Count > 0 Then
                ' The field is set directly, bypassing the CurrentMeasurement setter, so no
                ' CurrentMeasurementChanged is raised for the new first item. The value must not
                ' be Nothing, since Items is read right after the assignment.
                _currentMeasurement = _myMeasurementSession.Items.First
            Else
                _currentMeasurement = Nothing
            End If
            'at this point all needed formatted measurement items are made  
            Refresh()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' All three arguments are required. The formatted session starts empty and no event is raised
    ''' here.
    ''' </summary>
    Public Sub New(ByVal engine As IRapiDoseEngine, ByVal displayProfile As DisplayProfile, ByVal measurementFormat As MeasurementFormat)
        If engine Is Nothing Then
            Throw New ArgumentException("parameter required (engine)")
        ElseIf displayProfile Is Nothing Then
            Throw New ArgumentException("parameter required (displayProfile)")
        ElseIf measurementFormat Is Nothing Then
            Throw New ArgumentException("parameter required (measurementFormat)")
        End If

        Me._engine = engine
        Me._measurementFormat = measurementFormat
        Me._displayProfile = displayProfile

    End Sub

    ''' <summary>
    ''' A default display profile and a default measurement format are used.
    ''' </summary>
    Public Sub New(ByVal engine As IRapiDoseEngine)
        Me.New(engine, New DisplayProfile(), New MeasurementFormat())
    End Sub

    ''' <summary>
    ''' Assigning the WithEvents field moves every Handles _engine handler to the new engine.
    ''' Sessions, sensor lists and calibrations are left as they are.
    ''' </summary>
    Public Sub SetEngine(ByVal engine As IRapiDoseEngine)
        _engine = engine
    End Sub

    Private Sub _engine_Connected(connectedEngine As IRapiDoseEngine) Handles _engine.Connected
        ' Only a MultiMeterEngine carries sensor channels. Any other engine leaves the sensor
        ' lists untouched.
        If (connectedEngine.GetType() Is GetType(MultiMeterEngine)) Then
            ' set initial channels here where the device is found so we can store the current
            ' calibrations and channels. The external channel must also hold the hidden channel
            ' in case changes are needed to be disposed of
            SensorInfoExternalChannels.Clear()
            ' The null sensor is always the first external channel. It becomes the current sensor
            ' only when nothing is selected yet.
            Dim sen As MultiMeterConnector.Sensor = MultiMeterConnector.Sensor.GetNullSensor()
            SensorInfoExternalChannels.Add(sen)
            If (SensorInfoCurrentSensors.Count = 0) Then
                SensorInfoCurrentSensors.Add(sen)
            End If

            ' store the channels and calibrations currently known by the device
            For Each sen In CType(connectedEngine, MultiMeterEngine).MultiMeter.Configuration.Sensors
                ' Only visible optional sensors become selectable external channels.
                If (sen.SensorType = CyriVan.Sensor.SensorTypes.SensorTypeOptional And Not sen.Hidden) Then
                    SensorInfoExternalChannels.Add(sen)
                    ' A calibration is stored once per serial. Reconnecting never overwrites a
                    ' calibration kept from an earlier connection.
                    If (Not SensorInfoExternalChannelCalibrations.ContainsKey(sen.Serial)) Then
                        SensorInfoExternalChannelCalibrations.Add(sen.Serial, sen.CurrentCalibration)
                    End If
                End If
            Next

            ' remove any channels that are no longer found from the current sensor info list
            Dim removes As New List(Of MultiMeterConnector.Sensor)
            For Each sen In SensorInfoCurrentSensors
                If Not SensorListContains(Me.SensorInfoExternalChannels, sen) Then
                    removes.Add(sen)
                    _sensorInfoExternalChannelCalibrations.Remove(sen.Serial)
                End If
            Next
            For Each sen In removes
                SensorInfoCurrentSensors.Remove(sen)
            Next
        End If
    End Sub

    Private Sub _engine_Disconnected(MultiMeterEngine As IRapiDoseEngine) Handles _engine.Disconnected
        ' Only the external channels are cleared. The current sensors and calibrations survive
        ' until the next Connected prunes them against the device.
        SensorInfoExternalChannels.Clear()
    End Sub

    Private Sub _engine_MeasurementChanged(ByVal MyMeasurement As Measurement) Handles _engine.MeasurementChanged
        If MyMeasurement Is Nothing Then Exit Sub

        MyMeasurement.OnChanged()

        Dim MyFormattedMeasurement As FormattedMeasurement
        'Now, we have to fetch the FormattedMeasurement Object, if available
        Try
            ' Single throws InvalidOperationException both when no formatted item wraps this
            ' measurement and when more than one does. Either way a new formatted item is
            ' appended.
            MyFormattedMeasurement = (From p As FormattedMeasurement In _myFormattedMeasurementSession.Items Where p.BaseMeasurement Is MyMeasurement).Single
            Dim pos As Integer
            pos = _myFormattedMeasurementSession.Items.IndexOf(MyFormattedMeasurement)
            ' The item is replaced at the same index, so the formatted session keeps the order of
            ' the measurement session.
            _myFormattedMeasurementSession.Items.Item(pos) = FormatFormattedMeasurement(MyMeasurement)
        Catch ex As InvalidOperationException
            'What to do if non available? (Newly added measurement => should be Available)
            'handle measurement type as if it was a new one
            _myFormattedMeasurementSession.Items.Add(FormatFormattedMeasurement(MyMeasurement))
        End Try

        ' The measurement must already be in the measurement session, or the CurrentMeasurement
        ' setter throws ArgumentException.
        CurrentMeasurement = MyMeasurement
        RefreshDisplayProfileView()
    End Sub

    Public Event MeasurementFinished(ByVal MyMeasurement As Measurement)
    Public Event MeasurementFinishedWithFailure(ByVal MyMeasurement As Measurement)

    Private Sub _engine_MeasurementFinished(ByVal MyMeasurement As Measurement) Handles _engine.MeasurementFinished
        RaiseEvent MeasurementFinished(MyMeasurement)
        ' MeasurementFinished is always raised first. The failure event follows for the same
        ' measurement only when MeasurementFailure is set.
        If CBool(MyMeasurement.MeasurementFailure.Value) Then
            RaiseEvent MeasurementFinishedWithFailure(MyMeasurement)
        End If
    End Sub

    Private Sub _engine_NewMeasurement(ByVal MyMeasurement As Measurement) Handles _engine.NewMeasurement
        ' Numbered one above the highest number in the session, so the list, wave view and export
        ' can tell it apart, also after a delete.
        MyMeasurement.Index.Init(_myMeasurementSession.Items.Select(Function(m) CInt(m.Index.Value)).DefaultIfEmpty(0).Max() + 1, MeasurementItem.BaseUnits.None, 0, False, True, True)
        _myMeasurementSession.Items.Add(MyMeasurement)

        ' Raised after the add, so listeners already find the measurement in the session.
        RaiseEvent MeasurementNew(MyMeasurement)
    End Sub

    Private Sub RefreshDisplayProfileView()
        FormatDisplayProfileView(_currentMeasurement)
    End Sub
    ''' <summary>
    ''' The formatted session is emptied and refilled in the order of the measurement session. The
    ''' measurements themselves are kept.
    ''' </summary>
    Private Sub RefreshFormattedMesurements()
        'make a new, formatted session, but keep the Measurement session (from RapiDose-Engine)
        _myFormattedMeasurementSession.Items.Clear()

        'and fill again
        Dim myFM As FormattedMeasurement

        For Each M As Measurement In _myMeasurementSession.Items

            myFM = FormatFormattedMeasurement(M)

            If Not _myFormattedMeasurementSession.Items.Contains(myFM) Then
                _myFormattedMeasurementSession.Items.Add(myFM)
            End If

        Next

    End Sub

    ''' <summary>
    ''' The formatted session is rebuilt before the view, so the view and
    ''' CurrentFormattedMeasurement see the fresh items.
    ''' </summary>
    Public Sub Refresh()
        RefreshFormattedMesurements()
        RefreshDisplayProfileView()
    End Sub

    ''' <summary>
    ''' Only an Add updates the formatted session item by item. Every other action (Remove, Replace,
    ''' Move, Reset) re-picks the current measurement if it left the session, then rebuilds
    ''' everything through Refresh. MeasurementCollectionChanged is raised last, so listeners see
    ''' formatted items that already match.
    ''' </summary>
    Private Sub _myMeasurementSession_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _myMeasurementSession.CollectionChanged
        'Needed to have this code added to replace CurrentMeasurement.PropertyChanged Handler
        Dim MyFormattedMeasurement As FormattedMeasurement
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each item As Measurement In e.NewItems
                    'Create a new FormattedMeasurement
                    MyFormattedMeasurement = FormatFormattedMeasurement(item)
                    'Add it to the list
                    If Not _myFormattedMeasurementSession.Items.Contains(MyFormattedMeasurement) Then
                        _myFormattedMeasurementSession.Items.Add(MyFormattedMeasurement)
                    End If
                Next
                ' only display last measurement taken 
                If e.NewItems.Count > 0 Then
                    ' The last of the new items is shown and made current. The CurrentMeasurement
                    ' setter formats the view again and raises DisplayProfileViewChanged a second
                    ' time.
                    FormatDisplayProfileView(CType(e.NewItems(e.NewItems.Count - 1), Measurement))
                    ' the latest measurement taken must be the current measurement
                    CurrentMeasurement = CType(e.NewItems(e.NewItems.Count - 1), Measurement)
                End If
            Case Else
                'It may have been a trim / reduced collection
                If Not _myMeasurementSession.Items.Contains(_currentMeasurement) Then
                    'Reassign the baseMeasurment
                    If (_myMeasurementSession.Items.Count) > 0 Then
                        ' The measurement just before the removed position becomes current.
                        ' Example: A,B,C,D with current C removed at index 2 gives Items(1) = B. A
                        ' Reset reports OldStartingIndex -1, so the first item is chosen.
                        If e.OldStartingIndex - 1 >= 0 Then
                            CurrentMeasurement = _myMeasurementSession.Items(e.OldStartingIndex - 1)
                        Else
                            CurrentMeasurement = _myMeasurementSession.Items.First
                        End If
                    Else
                        'No baseMeasurements available
                        CurrentMeasurement = Nothing
                    End If

                End If
                'Regenerate Formatted Session
                Refresh()
        End Select

        RaiseEvent MeasurementCollectionChanged(sender, e)
    End Sub

    'This functions Create a FormattedMeasurement from a given Measurement
    Private Function FormatFormattedMeasurement(ByRef measurement As Measurement) As FormattedMeasurement
        If _measurementFormat Is Nothing Then
            Throw New Exception("No MeasurementFormat was defined")
        End If
        Return MeasurementFormatter.Format(measurement, _measurementFormat)
    End Function

    ''' <summary>
    ''' A new list instance replaces MyFormattedDisplayProfileView, so a listener holding the old
    ''' reference keeps a stale list. The view passed with the event is always the current one.
    ''' </summary>
    Private Sub FormatDisplayProfileView(ByVal measurement As Measurement)
        If (Not _measurementFormat Is Nothing And Not _displayProfile Is Nothing) Then
            _myFormattedDisplayProfileView = MeasurementFormatter.Format(measurement, _measurementFormat, _displayProfile)
        Else
            _myFormattedDisplayProfileView.Clear()
        End If

        ' Raised on every call, including when the measurement is Nothing.
        RaiseEvent DisplayProfileViewChanged(Me.MyFormattedDisplayProfileView, _displayProfile)
    End Sub

    'As the name says, this raises the event manually
    'you cannot raise events outside of the class
    Public Sub RaiseDisplayProfileViewChanged()
        FormatDisplayProfileView(CurrentMeasurement)
    End Sub

    'Public event
    Public Event DisplayProfileViewChanged(ByVal view As FormattedMeasurementItemList, ByVal Profile As DisplayProfile)

    Public Event CurrentMeasurementChanged(ByVal formattedMeasurement As FormattedMeasurement)

    Public Event MeasurementCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

    Public Event MeasurementNew(ByVal MyMeasurement As Measurement)

    Public Event OnlineStateChanged(ByVal state As IRapiDoseEngine.States)

    Private Sub _engine_OnlineStateChanged(ByVal State As IRapiDoseEngine.States) Handles _engine.OnlineStateChanged
        RaiseEvent OnlineStateChanged(State)
    End Sub

    Private Sub _engine_StateChanged(ByVal state As State) Handles _engine.StateChanged
        RaiseEvent StateChanged(state)
    End Sub

    ''' <summary>
    ''' Same rebuild as RefreshFormattedMesurements. The view is not refreshed and no event is
    ''' raised.
    ''' </summary>
    Public Sub ReformatSession()
        'make a new, formatted session, but keep the Measurement session (from RapiDose-Engine)
        _myFormattedMeasurementSession.Items.Clear()

        'and fill again
        Dim myFM As FormattedMeasurement
        For Each m As Measurement In _myMeasurementSession.Items
            myFM = MeasurementFormatter.Format(m, _measurementFormat)
            If Not _myFormattedMeasurementSession.Items.Contains(myFM) Then
                _myFormattedMeasurementSession.Items.Add(myFM)
            End If
        Next

    End Sub

    Public Event StateChanged(ByVal state As State)

End Class


''' <summary>
''' Display-ready copy of one Measurement. Lookups elsewhere find it by reference identity of
''' BaseMeasurement.
''' </summary>
Public Class FormattedMeasurement

    Private WithEvents _baseMeasurement As Measurement
    Public Property BaseMeasurement() As Measurement
        Get
            Return _baseMeasurement
        End Get
        Set(ByVal value As Measurement)
            ' BaseMeasurement can be set only once. Assigning Nothing while it is still unset
            ' leaves it unset, so a later assignment is still allowed.
            If _baseMeasurement Is Nothing Then
                _baseMeasurement = value
            Else
                Throw New Exception("BaseMeasurement can only set once.")
            End If
        End Set
    End Property

    Private _index As New FormattedSimpleMeasurementItem
    Public Property Index() As FormattedSimpleMeasurementItem
        Get
            Return _index
        End Get
        Set(ByVal value As FormattedSimpleMeasurementItem)
            _index = value
        End Set
    End Property

    Private _isPulsed As New FormattedSimpleMeasurementItem
    Public Property IsPulsed() As FormattedSimpleMeasurementItem
        Get
            Return _isPulsed
        End Get
        Set(ByVal value As FormattedSimpleMeasurementItem)
            _isPulsed = value
        End Set
    End Property


    Private _internalDose As New FormattedMeasurementItem
    Private _internalDoseRate As New FormattedMeasurementItem
    Private _kVp As New FormattedMeasurementItem
    Private _duration As New FormattedMeasurementItem
    Private _filtration As New FormattedMeasurementItem
    Private _UserSetkV As New FormattedMeasurementItem
    Private _UserSetmA As New FormattedMeasurementItem
    Private _UserSetTime As New FormattedMeasurementItem
    Private _UserSetmAs As New FormattedMeasurementItem
    Private _UserSetSSD As New FormattedMeasurementItem
    Private _UserLocation As New FormattedSimpleMeasurementItem
    Private _UserComment As New FormattedSimpleMeasurementItem

    Private _MammoAnodeFilterCombination As New FormattedSimpleMeasurementItem
    Private _MammoAnodeMaterial As New FormattedSimpleMeasurementItem
    Private _MammoFilterMaterial As New FormattedSimpleMeasurementItem

    Public Property InternalDose() As FormattedMeasurementItem
        Get
            Return _internalDose
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _internalDose = value
        End Set
    End Property

    Public Property InternalDoseRate() As FormattedMeasurementItem
        Get
            Return _internalDoseRate
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _internalDoseRate = value
        End Set
    End Property

    Public Property kVp() As FormattedMeasurementItem
        Get
            Return _kVp
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _kVp = value
        End Set
    End Property

    Public Property Duration() As FormattedMeasurementItem
        Get
            Return _duration
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _duration = value
        End Set
    End Property

    Public Property Filtration() As FormattedMeasurementItem
        Get
            Return _filtration
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _filtration = value
        End Set
    End Property


    Public Property UserSetkV() As FormattedMeasurementItem
        Get
            Return _UserSetkV
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _UserSetkV = value
        End Set
    End Property

    Public Property UserSetmA() As FormattedMeasurementItem
        Get
            Return _UserSetmA
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _UserSetmA = value
        End Set
    End Property

    Public Property UserSetTime() As FormattedMeasurementItem
        Get
            Return _UserSetTime
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _UserSetTime = value
        End Set
    End Property

    Public Property UserSetmAs() As FormattedMeasurementItem
        Get
            Return _UserSetmAs
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _UserSetmAs = value
        End Set
    End Property

    Public Property UserSetSSD() As FormattedMeasurementItem
        Get
            Return _UserSetSSD
        End Get
        Set(ByVal value As FormattedMeasurementItem)
            _UserSetSSD = value
        End Set
    End Property

    Public Property UserLocation() As FormattedSimpleMeasurementItem
        Get
            Return _UserLocation
        End Get
        Set(ByVal value As FormattedSimpleMeasurementItem)
            _UserLocation = value
        End Set
    End Property

    Public Property UserComment() As FormattedSimpleMeasurementItem
        Get
            Return _UserComment
        End Get
        Set(ByVal value As FormattedSimpleMeasurementItem)
            _UserComment = value
        End Set
    End Property

    Public Property MammoAnodeFilterCombination() As FormattedSimpleMeasurementItem
        Get
            Return _MammoAnodeFilterCombination
        End Get
        Set(ByVal value As FormattedSimpleMeasurementItem)
            _MammoAnodeFilterCombination = value
        End Set
    End Property

    Public Property MammoAnodeMaterial() As FormattedSimpleMeasurementItem
        Get
            Return _MammoAnodeMaterial
        End Get
        Set(ByVal value As FormattedSimpleMeasurementItem)
            _MammoAnodeMaterial = value
        End Set
    End Property

    Public Property MammoFilterMaterial() As FormattedSimpleMeasurementItem
        Get
            Return _MammoFilterMaterial
        End Get
        Set(ByVal value As FormattedSimpleMeasurementItem)
            _MammoFilterMaterial = value
        End Set
    End Property

End Class

Public Class FormattedMeasurementItemList
    Inherits Global.System.Collections.Generic.List(Of FormattedSimpleMeasurementItem)

    'this shall be a list, that can be dispayed as a DataGrid 
    Public RowCount As Integer
    Public ColumnCount As Integer

    ''' <summary>
    ''' Returns the first item of that type in list order, or Nothing when there is none.
    ''' </summary>
    Public Function GetByItemType(ByVal MyItemType As Measurement.ItemTypes) As FormattedSimpleMeasurementItem
        Dim myLinq = From p As FormattedSimpleMeasurementItem In Me Where p.ItemType = MyItemType
        If myLinq.Count > 0 Then
            Return myLinq.First
        Else
            Return Nothing
        End If
    End Function

End Class
