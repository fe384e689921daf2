''' <summary>
''' The detector and sensors of the connected (or simulated) meter, as Connection copies them
''' from its flash configuration, and the kV coefficient sets registered on that detector.
''' </summary>
Public Class Configuration
    Implements IDisposable

#Region "members"

    Private _parent As MultiMeter
    Private _Detector As Detector
    Private _Sensors As List(Of Sensor)

#End Region

#Region "properties"

    ''' <summary>
    ''' Nothing until the first connection.
    ''' </summary>
    Public Property Detector() As Detector
        Get
            Return _Detector
        End Get
        Friend Set(ByVal value As Detector)
            _Detector = value
        End Set
    End Property

    Public Property Sensors() As List(Of Sensor)
        Get
            Return _Sensors
        End Get
        Friend Set(ByVal value As List(Of Sensor))
            _Sensors = value
        End Set
    End Property

#End Region

#Region "constructors"

    Friend Sub New(ByRef parent As MultiMeter)
        If parent Is Nothing Then Throw New MultiMeter.MultiMeterException("Missing reference to parent object.")
        _parent = parent
    End Sub

#End Region

#Region "methods"

    ''' <summary>
    ''' A blank detector and an empty sensor list, which the connection then fills.
    ''' </summary>
    Friend Sub InitDetectorAndSensors()
        _Detector = New Detector()
        _Sensors = New List(Of Sensor)
    End Sub

    ''' <summary>
    ''' Selects the detector's standard kV coefficient set for measuring. Without a standard set
    ''' the selection stays empty and Start refuses to measure.
    ''' </summary>
    Friend Sub SetStandardkVCoefficientSet()
        Dim standardSet As kVCoefficientSet = kVCoefficientSet.FindStandardInList(_Detector._kVCoefficentSets)
        If standardSet Is Nothing Then Return
        _parent.Measure.kVCoefficientSet = standardSet
    End Sub

    ''' <summary>
    ''' Replaces the licensed kV coefficient sets on the detector: the previous ones are removed,
    ''' and the given sets, merged with the corrections among them, are added beside the sets
    ''' read from flash.
    ''' </summary>
    Public Sub SetExternalCoefficientSets(ByVal licensedSets As IEnumerable(Of kVCoefficientSet))
        _Detector.ClearExternalCoefficientSets()
        Dim merger As New CorrectionsToCalibrationsMerger(licensedSets, _Detector._kVCoefficentSets.ToList())
        _Detector._kVCoefficentSets.AddRange(merger.GetMergedCalibrations())
    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _Detector = Nothing
                _Sensors = Nothing
            End If
            _parent = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
