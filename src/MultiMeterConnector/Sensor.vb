Imports CyriVan

''' <summary>
''' Describes one external sensor and its calibrations. Equality compares InternalID, Name and
''' Serial, not references. Clone copies the two selected calibrations and shares everything else.
''' </summary>
Public Class Sensor
    Implements System.ICloneable

#Region "members"

    Private _name As String
    Private _serial As String
    Private _baseUnit As CyriVan.Sensor.SensorBaseUnits
    Private _internalReference As CyriVan.Sensor
    Private _internalID As Long
    Private _calibrations As New List(Of Calibration)
    Private _standardCalibration As Calibration
    Private _currentCalibration As Calibration
    Private _hidden As Boolean
    Private _iconID As Long
    Private _displayRateOnly As Boolean
    Private _suppressTimeBasedUnit As Boolean
    Private _ignoreBackComp As Boolean
    Private _checkValidRateRange As Boolean
    Private _eichung As Boolean
    Private _validRateRangeStart As Double
    Private _validRateRangeEnd As Double
    Private _definitionSource As DefinitionSources
    Private _sensorType As CyriVan.Sensor.SensorTypes

#End Region

#Region "properties"

    Public Property Name() As String
        Get
            Return _name
        End Get
        Friend Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Serial() As String
        Get
            Return _serial
        End Get
        Friend Set(ByVal value As String)
            _serial = value
        End Set
    End Property

    Public Property BaseUnit() As CyriVan.Sensor.SensorBaseUnits
        Get
            Return _baseUnit
        End Get
        Friend Set(ByVal value As CyriVan.Sensor.SensorBaseUnits)
            _baseUnit = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the base unit to its display symbol by numeric value. Any value not listed gives an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property BaseUnitString() As String
        Get
            Select Case _baseUnit
                Case CyriVan.Sensor.SensorBaseUnits.UnitCharge
                    Return "C"
                Case CyriVan.Sensor.SensorBaseUnits.UnitCount
                    Return "n"
                Case CyriVan.Sensor.SensorBaseUnits.UnitDAP
                    Return "Gy/m²"
                Case CyriVan.Sensor.SensorBaseUnits.UnitDose
                    Return "Gy"
                Case CyriVan.Sensor.SensorBaseUnits.UnitLuminance
                    Return "cd/m²"
                Case CyriVan.Sensor.SensorBaseUnits.UnitMetric
                    Return "m"
                Case CyriVan.Sensor.SensorBaseUnits.UnitVoltage
                    Return "V"
                Case CyriVan.Sensor.SensorBaseUnits.UnitWeight
                    Return "g"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Friend Property InternalReference() As CyriVan.Sensor
        Get
            Return _internalReference
        End Get
        Set(ByVal value As CyriVan.Sensor)
            _internalReference = value
        End Set
    End Property

    Friend Property InternalID() As Long
        Get
            Return _internalID
        End Get
        Set(ByVal value As Long)
            _internalID = value
        End Set
    End Property

    ''' <summary>
    ''' The list itself is exposed, so callers can add or remove calibrations directly. Clones share
    ''' this same list.
    ''' </summary>
    Public ReadOnly Property Calibrations() As List(Of Calibration)
        Get
            Return _calibrations
        End Get
    End Property

    Public Property StandardCalibration() As Calibration
        Get
            Return _standardCalibration
        End Get
        Friend Set(ByVal value As Calibration)
            _standardCalibration = value
        End Set
    End Property

    Public Property CurrentCalibration() As Calibration
        Get
            Return _currentCalibration
        End Get
        Friend Set(ByVal value As Calibration)
            _currentCalibration = value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return _hidden
        End Get
        Friend Set(ByVal value As Boolean)
            _hidden = value
        End Set
    End Property

    Public Property IconID() As Long
        Get
            Return _iconID
        End Get
        Friend Set(ByVal value As Long)
            _iconID = value
        End Set
    End Property

    ''' <summary>
    ''' Supresses the display of dose in acquisition. This works dynamically.
    ''' </summary>
    ''' <value><c>true</c> Dose values are not displayed at all. If dose integration is active, the values will be updated 
    ''' in the background, but no values are displayed.
    ''' <c>false</c> Dose values are displayed. 
    ''' If at any time this property is read out of the configuration store of changed, the return value reflects the status
    ''' set in the session. This dynamically adjusts to the value specified by app.config or however the configuration store
    ''' was created. Changesare immediately effective for an active measurement.</value>
    ''' <returns>current status</returns>
    ''' <remarks>This actually is an internal property. 
    ''' This hides it from developers who should not use it and additionally hides it from
    ''' vb.net application users.</remarks>
    Public Property DisplayRateOnly()
        Get
            Return _displayRateOnly
        End Get
        Set(ByVal value)
            ' The property has no declared type, so it is Object. The assigned value is converted
            ' to Boolean when stored, and a value that cannot be converted throws.
            _displayRateOnly = value
        End Set
    End Property

    ''' <summary>
    ''' allows to specify whether or not any content of dose and rate values will be based on time.
    ''' </summary>
    ''' <value><c>true</c> all time based unit (rate) will not be normalized to time</value>
    ''' <returns>current status</returns>
    ''' <remarks>On creation of a new form it automatically gets the value from the underlying configuration. Once set for a specific form it does not adjust to changes in the configurationstore anymore.</remarks>
    Public Property SuppressTimeBasedUnit() As Boolean
        Get
            Return _suppressTimeBasedUnit
        End Get
        Set(ByVal value As Boolean)
            _suppressTimeBasedUnit = value
        End Set
    End Property

    ''' <summary>
    ''' Specifies that the sensor must not be interpreted by the backwards compatibility layer for older DoseLab versions.
    ''' </summary>
    ''' <value><c>true</c> the sensor will not be distorted by backwards compatibility layer</value>
    ''' <returns>current  status</returns>
    ''' <remarks>default specified in app.config</remarks>
    Public Property IgnoreBackComp() As Boolean
        Get
            Return _ignoreBackComp
        End Get
        Set(ByVal value As Boolean)
            _ignoreBackComp = value
        End Set
    End Property

    Public Property CheckValidRateRange() As Boolean
        Get
            Return _checkValidRateRange
        End Get
        Set(ByVal value As Boolean)
            _checkValidRateRange = value
        End Set
    End Property

    Public Property Eichung() As Boolean
        Get
            Return _eichung
        End Get
        Set(ByVal value As Boolean)
            _eichung = value
        End Set
    End Property

    Public Property ValidRateRangeStart() As Double
        Get
            Return _validRateRangeStart
        End Get
        Set(ByVal value As Double)
            _validRateRangeStart = value
        End Set
    End Property

    Public Property ValidRateRangeEnd() As Double
        Get
            Return _validRateRangeEnd
        End Get
        Set(ByVal value As Double)
            _validRateRangeEnd = value
        End Set
    End Property

    ''' <summary>
    ''' FromFlash is 0, so a new Sensor reads as FromFlash until DefinitionSource is set. The null
    ''' sensor sets Userdefined explicitly.
    ''' </summary>
    Public Enum DefinitionSources
        FromFlash = 0
        Userdefined = 1
    End Enum
    Public Property DefinitionSource() As DefinitionSources
        Get
            Return _definitionSource
        End Get
        Set(ByVal value As DefinitionSources)
            _definitionSource = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the type of the sensor
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SensorType() As CyriVan.Sensor.SensorTypes
        Get
            Return _sensorType
        End Get
        Set(ByVal value As CyriVan.Sensor.SensorTypes)
            _sensorType = value
        End Set
    End Property

#End Region

#Region "constructors"
    ''' <summary>
    ''' The constructor is Friend, so outside code gets sensors only from this library or from
    ''' GetNullSensor.
    ''' </summary>
    Friend Sub New()
    End Sub
#End Region

#Region "methods"

    ''' <summary>
    ''' get an instance of Sensor that represents the null sensor 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>The null sensor is a virtual sensor that indicates that no sensor shall be applied to the measurement.</remarks>
    Public Shared Function GetNullSensor() As Sensor
        ' The Static local survives between calls, so every caller receives the same object.
        ' Changing it through a public setter such as DisplayRateOnly changes it for all callers.
        Static s As Sensor = Nothing
        If s Is Nothing Then
            s = New Sensor()
            s.Hidden = False
            ' Long.MinValue marks the null sensor's id. Equality also compares Name and Serial, so
            ' another sensor equals it only when all three match, as a clone of it does.
            s.InternalID = Long.MinValue
            s.Name = "No external Sensor"
            s.SensorType = CyriVan.Sensor.SensorTypes.SensorTypeOther
            s.Serial = "./."
            s.DefinitionSource = DefinitionSources.Userdefined
        End If
        Return s
    End Function

    ''' <summary>
    ''' determines if two sensor objects are equal
    ''' </summary>
    ''' <param name="x">first sensor to compare</param>
    ''' <param name="y">second sensor to compare</param>
    ''' <returns>true if both sensors represent the same sensor even if the objects are not (shallow) equal.</returns>
    ''' <remarks>This operator checks if two sensor objects are holding the same «internal id». Additionally the name also must
    ''' be equal. The former is not guaranteed to be unique for a specific sensor because it is obtained from the 
    ''' system registry and wheather or not a specific sensors is linked to the system registry or not can be 
    ''' controlled by the DoseLab installation by (not) setting the according registry entries.
    ''' Because the «internal id» of sensors defined in the database is not stable over a DoseLab (database) upgrade
    ''' the name must be checked in addition.</remarks>
    Public Overloads Shared Operator =(ByVal x As Sensor, ByVal y As Sensor) As Boolean
        ' Both operands must be set, because their members are read directly. And evaluates all
        ' three comparisons. String = treats Nothing and empty text as equal.
        If x.InternalID = y.InternalID And x.Name = y.Name And x.Serial = y.Serial Then
            Return True
        Else
            Return False
        End If
    End Operator

    ''' <summary>
    ''' determines if two sensor objects are not equal
    ''' </summary>
    ''' <param name="x">first sensor to compare</param>
    ''' <param name="y">second sensor to compare</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' This operator checks if two sensor objects are not holding the same «internal id» or 
    ''' the same name. The former may not be unique for a specific sensor because it is obtained from the
    ''' system registry and wheather or not a specific sensor is linked to the system registry or not 
    ''' can be controlled by the DoseLab installation.
    ''' </remarks>
    Public Overloads Shared Operator <>(ByVal x As Sensor, ByVal y As Sensor) As Boolean
        ' Defining <> through = keeps the two operators from ever disagreeing.
        If x = y Then
            Return False
        Else
            Return True
        End If
    End Operator

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies references, so the clone shares Calibrations and
        ' InternalReference with the original.
        Dim s As Sensor = MyBase.MemberwiseClone()
        ' The selected calibrations are copied, so changing one on the clone leaves the original
        ' alone. The copies are no longer the same objects as the entries in the shared list, but
        ' they still compare equal by Name and Factor.
        If _standardCalibration IsNot Nothing Then s._standardCalibration = _standardCalibration.Clone
        If _currentCalibration IsNot Nothing Then s._currentCalibration = _currentCalibration.Clone
        Return s
    End Function

#End Region

    ''' <summary>
    ''' A named correction factor. Two calibrations are equal when Name and Factor both match
    ''' exactly.
    ''' </summary>
    Public Class Calibration
        Implements System.ICloneable

#Region "members"

        Private _name As String
        Private _factor As Double

#End Region

#Region "properties"

        Public Property Name() As String
            Get
                Return _name
            End Get
            Friend Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public Property Factor() As Double
            Get
                Return _factor
            End Get
            Friend Set(ByVal value As Double)
                _factor = value
            End Set
        End Property

#End Region

#Region "constructors"
        Public Sub New()
        End Sub
#End Region

#Region "methods"

        ''' <summary>
        ''' determines if two calibration objects are equal
        ''' </summary>
        ''' <param name="x">first calibration to compare</param>
        ''' <param name="y">second calibration to compare</param>
        ''' <returns>true if x and y represent the same calibration even though the objects are not (shallow) equal.</returns>
        ''' <remarks></remarks>
        Public Overloads Shared Operator =(ByVal x As Calibration, ByVal y As Calibration) As Boolean
            ' Factor is compared exactly as a Double, so 1.0 and 1.0000000001 count as different
            ' calibrations. Both operands must be set.
            If x.Name = y.Name And x.Factor = y.Factor Then
                Return True
            Else
                Return False
            End If
        End Operator

        ''' <summary>
        ''' determines if two calibration objects are not equal
        ''' </summary>
        ''' <param name="x">first calibration to compare</param>
        ''' <param name="y">second calibration to compare</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Operator <>(ByVal x As Calibration, ByVal y As Calibration) As Boolean
            ' Not binds more loosely than =, so this reads as Not (x = y).
            Return Not x = y
        End Operator

        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' Both fields are a String and a Double, so the memberwise copy does not depend on the
            ' original afterwards.
            Return MyBase.MemberwiseClone
        End Function

#End Region

    End Class
End Class
