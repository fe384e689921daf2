Imports CyriVan
Imports System.IO


''' <summary>
''' Manage coonection aswell as connectionrelated stuff
''' </summary>
Public Class Connection : Implements System.IDisposable

    ''' <summary>
    ''' Reference to the MagicMax-Object (protected in MultiMeter...)
    ''' </summary>
    ''' <remarks>Required to use it in almost every MultiMeter-Method!</remarks>
    Private _magicMax As CyriVan.MagicMax


    ''' <summary>
    ''' Nativer Zugriff fällt damit weg
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _parent As MultiMeter

    ''' <summary>
    ''' Is this a simulated connection (Not a real USB connection)
    ''' </summary>
    ''' <remarks></remarks>
    Private _simConnection As Boolean

    Public ReadOnly Property SimulatedConnection As Boolean
        Get
            Return _simConnection
        End Get
    End Property

#Region "Con-/Destructors"


    ''' <summary>
    ''' Construct a new connection-object
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New(ByRef parent As MultiMeter)
        If parent Is Nothing Then Throw New MultiMeter.MultiMeterException("Missing reference to parent object.")
        _parent = parent
        ' The MagicMax instance is taken once from the parent, at construction.
        _magicMax = _parent.MagicMax
    End Sub

#End Region

#Region "Detect and place Connection"

    ''' <summary>
    ''' Detect the number of connected Multimeters 
    ''' </summary>
    ''' <returns>Number of connected devices</returns>
    ''' <remarks></remarks>
    Public Function Detect() As Integer

        ' Besides counting devices, this updates the state while offline: OfflineNoDetector
        ' when none is found, Offline otherwise. Being Online with no device present throws.
        Dim iRes = _magicMax.USBDeviceCount

        Select Case _parent.State.OnlineState
            Case State.OnlineStates.Online
                If iRes = 0 Then Throw New MultiMeter.MultiMeterException("In Connect state even though no device is present!")
            Case State.OnlineStates.Offline, State.OnlineStates.None
                If iRes = 0 Then
                    _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.OK, State.States.OfflineNoDetector)
                Else
                    _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.OK, State.States.Offline)
                End If
        End Select

        Return iRes

    End Function

    ''' <summary>
    ''' Establish a connection to the Multimeter
    ''' </summary>
    ''' <returns>True on success, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function Connect() As Boolean

        ' Connect throws rather than returning False when already online. A simulated
        ' connection also counts as online here.
        If _parent.State.OnlineState = State.OnlineStates.Online Then Throw New MultiMeter.MultiMeterException("Connection already established!")

        'No detector
        If _magicMax.USBDeviceCount <= 0 Then
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Warning, State.States.WarnNoDetector)
            Return False
        End If

        'just in case...
        If _magicMax.GetOnlineState <> MagicMax.MMStates.MMStateClosed Then
            ' A port left open is closed, and 300 ms pass, before it is opened again.
            _magicMax.PortClose()
            System.Threading.Thread.Sleep(300)
        End If

        'Set initial state
        'Build blank Detector and Sensors
        _parent.Configuration.Detector = New Detector()
        ' A fresh detector and sensor list are needed because BuildSensorList and
        ' BuildkVCoeffList only append; otherwise they would add to the lists of an earlier
        ' connection.
        _parent.Configuration.Sensors = New List(Of Sensor)
        _parent.Measure.ClearSettings()
        ' The state is Online while connecting. Every failure below sets it back to Offline
        ' with a critical error level.
        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Wait, State.States.Connecting)

        Dim mmState = State.States.ConnectionEstablished

        ' Low-level errors are not thrown until the flash configuration is read, so the error
        ' state, version, CRCs and drivers are judged by their return values. Every failing
        ' step leaves the Try with its own critical state.
        Try

            'Config USB-Port
            _magicMax.ThrowOnLowLevelError = False

            'Try to connect the USB port (not the multimeter)
            If Not ConnectUsb() Then
                mmState = State.States.CriticalCanNotInitConnection
                Exit Try 'Critical
            End If

            'Queue can have some old values...try to flush it so nothing else gets read
            _magicMax.USBQueueFlush()

            'Reset LowLevelErrors
            _magicMax.CmdResetErrorState()


            ' Check for firmware major version >= 3
            If Not CheckMagicMaxVersion() Then
                mmState = State.States.CriticalWrongFirmwareVersion
                Exit Try 'Critical
            End If

            'Check for low-level errors
            Select Case CheckMagicMaxLowLevelErrors()
                ' Only an error state of exactly 0 lets the connection go on. The voltage
                ' errors and any other value stop here.
                Case MagicMax.LowLevelErrors.Pwr3VError, MagicMax.LowLevelErrors.Pwr5VError, MagicMax.LowLevelErrors.HvError
                    mmState = State.States.CriticalLowLevelVoltage
                    Exit Try 'Critical
                ' After the flash read, low-level errors raise exceptions, so failures in the
                ' copy steps end in the Catch below.
                Case MagicMax.LowLevelErrors.NoLowLevelError
                    'Check CRC of Main App and Bootloader
                    If Not CheckMagicMaxCrcs() Then
                        mmState = State.States.CriticalCRCFailure
                        Exit Try 'Critical
                    End If

                    'Check driver infos
                    If Not CheckMagicMaxDrivers() Then
                        mmState = State.States.CriticalDriverFailure
                        Exit Try 'Critical
                    End If

                    'Read all Infos from Flash
                    If Not ReadMagicMaxConfig() Then
                        mmState = State.States.CriticalReadFlashConfig
                        Exit Try 'Critical
                    End If

                    'Configuration read, throw exception on LowLevelErrors
                    _magicMax.ThrowOnLowLevelError = True

                    'copy detector infos to local object
                    If Not CopyDetectorInfos() Then
                        mmState = State.States.CriticalCanNotInitConnection
                        Exit Try 'Critical
                    End If

                    'copy sensor infos to local object
                    If Not BuildSensorList() Then
                        mmState = State.States.CriticalCanNotInitConnection
                        Exit Try 'Critical
                    End If

                    'copy coeffs to local object
                    If Not BuildkVCoeffList() Then
                        mmState = State.States.CriticalCanNotInitConnection
                        Exit Try 'Critical
                    End If

                    'End of try branch, everything is fine so far.
                Case Else
                    mmState = State.States.CriticalLowLevelOther
                    Exit Try 'Critical
            End Select

        Catch ex As Exception
            ' Any exception, including an unreadable error state, ends as
            ' CriticalCanNotInitConnection.
            mmState = State.States.CriticalCanNotInitConnection
        End Try

        'Connection failed
        If mmState <> State.States.ConnectionEstablished Then

            'disconnect USB if needed
            If _magicMax.GetOnlineState <> MagicMax.MMStates.MMStateClosed Then _magicMax.PortClose()
            ' The port is closed before the state is set, so a failed connect does not leave
            ' the port open.
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, mmState)
            Return False

        End If

        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.Wait, State.States.ConnectionEstablished)
        Return True

    End Function

    ''' <summary>
    ''' Destroy the connection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Disconnect() As Boolean

        'Check against Online-State -------------------------------------------------------------------------
        If _parent.State.OnlineState <> State.OnlineStates.Online Then Return False
        ' Nothing is done while not online or while a dose session is running. False tells the
        ' caller that nothing changed.
        If _parent.CurrentSession IsNot Nothing Then
            If _parent.CurrentSession.SessionState <> DoseSession.SessionStates.SessionStop Then
                Return False
            End If
        End If

        'disconnect USB if needed
        If SimulatedConnection Then
            ' A simulated connection has no port, so only the flag is cleared.
            _simConnection = False
        Else
            Try
                ' Errors on closing are ignored, so the state still becomes Offline.
                _magicMax.PortClose()
            Catch ex As Exception
            End Try
        End If

        _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.OK, State.States.Offline)

        Return True

    End Function

    ''' <summary>
    ''' Simulate a connection from a configuration file
    ''' </summary>
    ''' <param name="configFile">The file to be open</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SimulateConnection(configFile As String) As Boolean
        Return SimulateConnectionGeneric(Sub() TryLoadConfigFile(configFile))
    End Function


    ''' <summary>
    ''' Load the configuration from a configuration file
    ''' </summary>
    ''' <param name="configFile">The file to be open</param>
    ''' <remarks></remarks>
    Private Sub TryLoadConfigFile(configFile As String)
        _parent.ConfigStore = ConfigurationStore.LoadFile(configFile)
    End Sub

    ''' <summary>
    ''' This is shared by the file and stream variants. It throws if already online. The
    ''' configuration is reset before loading, and a failed load or copy leaves the state
    ''' Offline with a critical error level.
    ''' </summary>
    Private Function SimulateConnectionGeneric(loadAction As Action) As Boolean
        ThrowIfAlreadyConnected()
        ResetMultimeterConfiguration()

        Try
            loadAction.Invoke()
            CopyConfigurationFromNative()
        Catch ex As Exception
            _parent.State.SetState(State.OnlineStates.Offline, State.ErrorLevels.Critical, State.States.CriticalCanNotInitConnection)
            Return False
        End Try

        ' The flag is set only after the load and all three copy steps have succeeded.
        ' Disconnect uses it to skip closing the port.
        _simConnection = True

        _parent.State.SetState(State.OnlineStates.Online, State.ErrorLevels.OK, State.States.ConnectionEstablished)

        Return True
    End Function

    Private Sub ThrowIfAlreadyConnected()
        If _parent.State.OnlineState = State.OnlineStates.Online Then Throw New MultiMeter.MultiMeterException("Connection already established!")
    End Sub

    Private Sub ResetMultimeterConfiguration()
        _parent.Configuration.InitDetectorAndSensors()
        _parent.Measure.ClearSettings()
    End Sub

    Private Sub CopyConfigurationFromNative()
        ' The Boolean results are turned into exceptions, so SimulateConnectionGeneric handles
        ' every failure in one Catch.
        If Not CopyDetectorInfos() Then Throw New ConfigurationException("Detector Error")
        If Not BuildSensorList() Then Throw New ConfigurationException("Sensorlist Error")
        If Not BuildkVCoeffList() Then Throw New ConfigurationException("kV Coeffs Error")
    End Sub

    ''' <summary>
    ''' Simulate a connection from a stream
    ''' </summary>
    ''' <param name="stream">The stream to be loaded</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SimulateConnection(stream As MemoryStream) As Boolean
        Return SimulateConnectionGeneric(Sub() TryLoadConfigStream(stream))
    End Function


    ''' <summary>
    ''' Load the configuration from a stream
    ''' </summary>
    ''' <param name="stream">The stream to be loaded</param>
    ''' <remarks></remarks>
    Private Sub TryLoadConfigStream(stream As MemoryStream)
        _parent.ConfigStore = ConfigurationStore.LoadStream(stream)
    End Sub

    ''' <summary>
    ''' Check the installed firmwareversion
    ''' </summary>
    ''' <returns>True if the firmware major version is 3 or higher</returns>
    ''' <remarks></remarks>
    Private Function CheckMagicMaxVersion() As Boolean
        'Read Firmware and Hardware-version
        If _magicMax.GetOnlineState <> MagicMax.MMStates.MMStateOpen Then Return False

        Dim attempt As Integer
        Dim intFWMajor As Integer = 0
        Dim intFWMinor As Integer = 0
        Dim boolRes As Boolean = False

        'Try several times to get VERS
        attempt = 0
        Do
            Try
                attempt += 1
                ' CmdGetVersion counts as answered on any result of 0 or above. There are up
                ' to 3 attempts, with pauses of 100, 200 and 300 ms after each failure (600 ms
                ' at most). An exception counts as a failed attempt.
                boolRes = _magicMax.CmdGetVersion(intFWMajor, intFWMinor) >= 0
            Catch ex As Exception
            End Try 'No code here
            If boolRes = False Then System.Threading.Thread.Sleep(attempt * 100)
        Loop Until (boolRes = True Or attempt >= 3)
        If boolRes = False Then Return False
        ' A reported version of 0.0 is taken as no valid answer, even if the command itself
        ' succeeded.
        If intFWMajor = 0 And intFWMinor = 0 Then Return False

        'Reject firmware major versions below 3
        '-----------------------------------------
        'Old "2.xx.xx.28364" Versions are not compatible with Firmware < 1., but report a 2.xx version
        'Try to detect this. 
        If intFWMajor < 3 Then Return False

        'Set in Detector
        With _parent.Configuration.Detector
            ' Only major versions of 3 and above reach this point, and the version is stored
            ' on the detector only after it has passed.
            .FirmwareMajorVersion = intFWMajor
            .FirmwareMinorVersion = intFWMinor
        End With

        Return True

    End Function

    ''' <summary>
    ''' Try to connect USB
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConnectUsb() As Boolean

        'Already open?
        If _magicMax.GetOnlineState = MagicMax.MMStates.MMStateOpen Then Return True

        'Try several times to open USB-Port
        Dim boolRes As Boolean = False
        Dim attempt As Integer = 0
        Do
            Try
                attempt += 1
                ' There are up to 4 attempts. After each refused open the wait grows by 400 ms
                ' (400, 800, 1200, 1600 ms, 4 s in total when all fail). An exception skips
                ' the wait but still uses up an attempt.
                boolRes = _magicMax.USBPortOpen >= 0
                If boolRes = False Then System.Threading.Thread.Sleep(attempt * 400)
            Catch ex As Exception
            End Try
        Loop Until (boolRes = True Or attempt >= 4)

        Return boolRes

    End Function

    ''' <summary>
    ''' Reads out the Low Level Errors
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckMagicMaxLowLevelErrors() As MagicMax.LowLevelErrors

        ' 0 stands for no low-level error, which is the only value Connect accepts. A failed
        ' read throws instead of returning, so Connect reports it as
        ' CriticalCanNotInitConnection.
        Dim eLLE As MagicMax.LowLevelErrors = MagicMax.LowLevelErrors.NoLowLevelError

        'Now try to read ErrorState
        If Not _magicMax.CmdReadErrorState(eLLE) Then Throw New MultiMeter.MultiMeterException("Can not read low level error status!")
        Return eLLE

    End Function

    ''' <summary>
    ''' Read all CRCs and check them against the flash CRCs
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckMagicMaxCrcs() As Boolean

        'Check the CRCs
        Dim blnRes As Boolean = False
        Dim blnMainOK As Boolean = False
        Dim blnBootOK As Boolean = False

        Dim CrcMain As UInt16 = 0
        Dim CrcBoot As UInt16 = 0

        Try
            Dim attempt As Integer = 0
            Do
                ' There are up to 3 attempts with no pause between them. An exception ends the
                ' retries at once and is reported as failure.
                blnRes = _magicMax.CmdGetCRCs(CrcMain,
                            blnMainOK,
                            CrcBoot,
                            blnBootOK)
                attempt += 1
            Loop Until blnRes = True Or Not attempt < 3
        Catch ex As Exception
            blnRes = False
        End Try

        If blnRes = False Then Return False
        ' Both the main application CRC and the bootloader CRC must be reported as matching.
        ' The CRC values are written to the detector only then.
        If Not blnMainOK Or Not blnBootOK Then Return False


        'Write values to detector
        With _parent.Configuration.Detector
            .FirmwareCRC = CrcMain
            .BootloaderCRC = CrcBoot
        End With


        Return True
    End Function

    ''' <summary>
    ''' Check both drivers
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckMagicMaxDrivers() As Boolean

        Dim blnRes As Boolean
        Dim usMajor, usMinor, usRevision As Integer

        blnRes = False

        usMajor = 0
        usMinor = 0
        usRevision = 0
        blnRes = _magicMax.USBGetDriverVersion(usMajor, usMinor, usRevision)
        If Not blnRes Then Return False

        ' Each part is formatted without decimals, e.g. 2, 12 and 5 give "2.12.5". The same
        ' three variables are reused for the library version below.
        _parent.Configuration.Detector.UsbDriverVersion = String.Format("{0:0}.{1:0}.{2:0}", usMajor, usMinor, usRevision)


        blnRes = _magicMax.USBGetLibraryVersion(usMajor, usMinor, usRevision)
        If Not blnRes Then Return False

        _parent.Configuration.Detector.UsbDllVersion = String.Format("{0:0}.{1:0}.{2:0}", usMajor, usMinor, usRevision)

        Return True

    End Function


    ''' <summary>
    ''' Read Configuration from Multimeter
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadMagicMaxConfig() As Boolean

        Dim ccConfig As ConfigurationStore = Nothing

        ' Sections are cleared before reading, so the sections checked below come from this
        ' read. Any exception makes the read count as failed.
        Try

            'Clear old Sections 
            _magicMax.FlashClearSections()


            '------------------------------------------
            'Read all sections from Flash
            'Try several times to read the flash
            Dim attempt As Integer = 0
            Dim boolRes As Boolean = False
            Do
                ' There are up to 3 attempts, with no pause between them.
                boolRes = _magicMax.FlashReadConfig(True)
                attempt += 1
            Loop Until boolRes = True Or Not attempt < 3
            If Not boolRes Then Return False

            'Valid sections found?
            If _magicMax.GetFlashSectionCount <= 0 Then Return False

            Dim fs As MagicMax.FlashSection
            ' Only the first section is used, and only if its ID is 0. Any other layout counts
            ' as no configuration.
            fs = _magicMax.GetFlashSection(0)
            If fs.ID <> 0 Then Return False

            'Config-Stoare from dataStream
            ccConfig = ConfigurationStore.LoadStream(fs.DataStream)
            ' ConfigStore is replaced only when the stream loaded. On every failure path the
            ' previous store stays in place.
            If ccConfig Is Nothing Then Return False

            'Assign configuration
            _parent.ConfigStore = ccConfig

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Copy all detector infos from Flash
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CopyDetectorInfos() As Boolean

        Dim det As Detector = _parent.Configuration.Detector

        'Module infos
        'Get infos from ModuleInfo
        With _parent.ConfigStore.ConfigModuleInfo
            det.Name = .Name
            det.Serial = .Serial
            det.ConfigID = .ConfigID
            'ModuleType
            Select Case .ModuleType
                Case CyriVan.ModuleInfo.ModuleTypes.ModuleTypeDoseMeter
                    det.Type = Detector.DetectorTypes.DoseMeter
                Case CyriVan.ModuleInfo.ModuleTypes.ModuleTypeMultiMeter
                    det.Type = Detector.DetectorTypes.MultiMeter
                Case CyriVan.ModuleInfo.ModuleTypes.ModuleTypekVMeter
                    det.Type = Detector.DetectorTypes.kVMeter
                Case CyriVan.ModuleInfo.ModuleTypes.ModuleTypeMammoMeter
                    det.Type = Detector.DetectorTypes.MammoMeter
                Case CyriVan.ModuleInfo.ModuleTypes.ModuleTypeRadMammoMeter
                    det.Type = Detector.DetectorTypes.RadMammoMeter
                Case Else
                    det.Type = Detector.DetectorTypes.Other
            End Select

            'RadFluAbility and MammoAbility
            det.RadFluAbility = (.ModuleType = CyriVan.ModuleInfo.ModuleTypes.ModuleTypeMultiMeter Or .ModuleType = CyriVan.ModuleInfo.ModuleTypes.ModuleTypeRadMammoMeter) _
                                And _parent.ConfigStore.ConfigKVParameterList.Count > 0
            ' RadFlu needs a MultiMeter or RadMammo module, and Mammo needs a MammoMeter or
            ' RadMammo module. Both need at least one kV parameter set.
            det.MammoAbility = (.ModuleType = CyriVan.ModuleInfo.ModuleTypes.ModuleTypeMammoMeter Or .ModuleType = CyriVan.ModuleInfo.ModuleTypes.ModuleTypeRadMammoMeter) _
                               And _parent.ConfigStore.ConfigKVParameterList.Count > 0

            'Check kV coefficient sets
            'Switch off functionality if modalities are not explicitly defined
            Dim hasRadFluSet As Boolean = False
            Dim hasMammoSet As Boolean = False

            ' Each ability also needs a kV set of its own modality. E.g. a RadMammo module
            ' with only Mammo sets ends with MammoAbility True and RadFluAbility False.
            For i As Integer = 0 To _parent.ConfigStore.ConfigKVParameterList.Count - 1
                Dim item As CyriVan.KVParameters = _parent.ConfigStore.ConfigKVParameterList.GetByListIndex(i)

                If item.ModalityType = CyriVan.KVParameters.Modalities.RadFlu Then hasRadFluSet = True
                If item.ModalityType = CyriVan.KVParameters.Modalities.Mammo Then hasMammoSet = True
            Next

            det.RadFluAbility = det.RadFluAbility And hasRadFluSet
            det.MammoAbility = det.MammoAbility And hasMammoSet


            'Calibration info
            det.CalibrationCRC = _parent.ConfigStore.CRC
            Dim dTmp As DateTime = DateTime.MinValue
            Try
                ' An impossible stored date, such as month 0, throws here. The calibration
                ' date then stays DateTime.MinValue.
                dTmp = New DateTime(.CalYear, .CalMonth, .CalDay)
            Catch ex As Exception
            End Try
            det.CalibrationDate = dTmp

        End With

        Return True

    End Function

    ''' <summary>
    ''' Copy all sensor infos from Flash
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildSensorList() As Boolean

        Dim mi As CyriVan.ModuleInfo = _parent.ConfigStore.ConfigModuleInfo

        ' Zero sensors give an empty list, and the function still returns True.
        For i As Integer = 0 To mi.SensorCount - 1
            'build new sensor
            Dim magicSens As CyriVan.Sensor = mi.GetSensorByListIndex(i)

            Dim sens As New Sensor
            With magicSens
                sens.Name = .Name
                sens.Serial = .Serial
                sens.BaseUnit = .BaseUnit
                sens.InternalID = .ID
                ' Inactive sensors are kept in the list and only marked hidden.
                sens.Hidden = Not .Active
                sens.IconID = .IconID
                sens.CheckValidRateRange = .CheckValidRateRange
                sens.ValidRateRangeStart = .ValidRateRangeStart
                sens.ValidRateRangeEnd = .ValidRateRangeEnd
                sens.DisplayRateOnly = .DisplayRateOnly
                sens.Eichung = .LegalUse
                sens.IgnoreBackComp = .IgnoreFirmwareBackComp
                sens.DefinitionSource = Sensor.DefinitionSources.FromFlash
                sens.SensorType = .SensorType
            End With

            'Add all calibrations
            For i2 As Integer = 0 To magicSens.RayQualitiesCount - 1
                'build a new calibration
                Dim sensCali As New Sensor.Calibration
                With sensCali
                    .Name = magicSens.RayQualityLabel(i2)
                    .Factor = magicSens.GetFactor(i2)
                End With

                'add th calibration to the sensor-list
                sens.Calibrations.Add(sensCali)
            Next

            'set standard calibration
            Dim standardIdx As Integer = magicSens.StandardRayQualityIndex
            ' StandardRayQualityIndex must lie between 0 and RayQualitiesCount - 1, the range
            ' of the calibrations just added.
            sens.StandardCalibration = sens.Calibrations.Item(standardIdx)
            ' The current calibration starts out as the standard one.
            sens.CurrentCalibration = sens.StandardCalibration

            'add the sensor to the current list
            _parent.Configuration.Sensors.Add(sens)

        Next

        Return True

    End Function

    ''' <summary>
    ''' Create a list of the kV callibration or rather conversion formulas 
    ''' </summary>
    ''' <returns></returns>
    Public Function BuildkVCoeffList() As Boolean
        ' Get list from MagicMax-Object
        Dim theCoeffList As CyriVan.KVParameterList = _parent.ConfigStore.ConfigKVParameterList

        'Get our own list
        Dim ourCoeffList = _parent.Configuration.Detector._kVCoefficentSets

        'Copy all items
        Dim cnt As Integer = theCoeffList.Count
        ' Sets are appended to the detector's list without clearing it, so each call expects a
        ' fresh Detector, as Connect creates.
        For i As Integer = 0 To cnt - 1

            'Create a coefficient set for use in this library
            Dim newSet As kVCoefficientSet

            'Get the coeff from CyriVan
            Dim newCyriVanCoeff As CyriVan.KVParameters = theCoeffList.GetByListIndex(i)

            'Convert to library-usable coefficients
            newSet = kVCoefficientsConverter.Convert(newCyriVanCoeff)

            'Set the defition source of the coeff to be Flash
            newSet.DefinitionSource = kVCoefficientSet.DefinitionSources.FromFlash

            ' The standard set is picked after the loop, once every set is in the list.
            ourCoeffList.Add(newSet)
        Next

        ' Set standard values
        _parent.Configuration.SetStandardkVCoefficientSet()


        Return True

    End Function

#End Region


#Region "Misc Class Stuff"

    ''' <summary>
    ''' Utilize IDisposable
    ''' </summary>
    Private disposedValue As Boolean = False 'Zur Erkennung mehrfacher Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes repeated calls do nothing. Errors from Disconnect are ignored.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Me.Disconnect()
                Catch ex As Exception
                End Try
            End If
            Me._magicMax = Nothing
            ' nicht in den freizugebenden Ressourcen verwendete freigeben.
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(ByVal disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#End Region

End Class
