' Keeps the connector's status as three values: an online state, an error level and a detailed
' state code. It raises Changed so listeners can react. Each Friend setter raises Changed on every
' assignment, even when the value is unchanged. SetState writes all three values together and
' raises at most one event, and only when something differs. Dispose only marks the instance as
' disposed.
Imports CyriVan

Public Class State
    Implements IDisposable

#Region "members"

    ''' <summary>
    ''' The sender is this State instance itself; handlers read OnlineState, ErrorLevel and State
    ''' from it to get the new status.
    ''' </summary>
    Public Event Changed(ByVal sender As Object)

#End Region

#Region "properties"

    Public Enum OnlineStates
        None = 0
        Online = 1
        Offline = 2
    End Enum
    Public Property OnlineState() As OnlineStates
        Get
            Return _OnlineState
        End Get
        Friend Set(ByVal value As OnlineStates)
            _OnlineState = value
            ' Raised after every assignment, even one that repeats the current value, unlike
            ' SetState.
            RaiseEvent Changed(Me)
        End Set
    End Property
    Private _OnlineState As OnlineStates

    Public Enum ErrorLevels
        None = 0
        OK = 1
        Warning = 2
        Critical = 3
        Wait = 4
    End Enum
    Public Property ErrorLevel() As ErrorLevels
        Get
            Return _ErrorLevel
        End Get
        Friend Set(ByVal value As ErrorLevels)
            _ErrorLevel = value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Private _ErrorLevel As ErrorLevels

    Public Enum States
        Empty = -1
        OfflineNoDetector = 0
        Offline = 1
        Connecting = 2
        ReadyToMeasure = 3
        Measuring = 4
        WarnNoDetector = 5
        ConnectionEstablished = 6
        CriticalCanNotInitConnection = 7
        CriticalWrongFirmwareVersion = 8
        CriticalLowLevelVoltage = 9
        CriticalLowLevelOther = 10
        CriticalCRCFailure = 11
        CriticalDriverFailure = 12
        CriticalReadFlashConfig = 13
        CriticalModuleTypeNotSupported = 14
        CriticalCanNotStartMeasuring = 15
        CriticalCanNotExecuteBC = 16
        CriticalBCTooHigh = 17
        CriticalLowLevelError = 18
        CriticalMeasurementParametersMissing = 19
        ExecutingBC = 20
        CriticalMeasurementStopped = 21
        CriticalCanNotChangeTriggerMode = 22
        Paused = 23
    End Enum
    Public Property State() As States
        Get
            Return _State
        End Get
        Friend Set(ByVal value As States)
            _State = value
            RaiseEvent Changed(Me)
        End Set
    End Property
    Private _State As States

    Private WithEvents _parent As MultiMeter

#End Region

#Region "constructors"

    Friend Sub New(ByRef parent As MultiMeter)
        ' Rejects a missing MultiMeter with MultiMeterException before any field is set.
        If parent Is Nothing Then Throw New MultiMeter.MultiMeterException("Missing reference to parent object.")
        _parent = parent
        _OnlineState = OnlineStates.None
        _ErrorLevel = ErrorLevels.None
        ' Empty (-1) is set explicitly because the enum default of 0 is OfflineNoDetector, which
        ' would look like a real status.
        _State = States.Empty
    End Sub

    ''' <summary>
    ''' Initializing constructor for cloning purpose
    ''' </summary>
    ''' <param name="OnlineState"></param>
    ''' <param name="ErrorLevel"></param>
    ''' <param name="State"></param>
    ''' <remarks>
    ''' This constructor is intended only to serve ancestor types that want to implement cloning
    ''' </remarks>
    Public Sub New(ByVal OnlineState As State.OnlineStates, ByVal ErrorLevel As State.ErrorLevels, ByVal State As State.States)
        ' Leaves _parent as Nothing and raises no event, so a copy made this way is detached from
        ' any MultiMeter.
        _OnlineState = OnlineState
        _ErrorLevel = ErrorLevel
        _State = State
    End Sub
#End Region

#Region "methods"

    Friend Overloads Sub SetState(ByVal OnlineState As State.OnlineStates, ByVal ErrorLevel As State.ErrorLevels, ByVal State As State.States)
        Dim bEventNeeded As Boolean = False
        ' Example: with the current values (Online, OK, ReadyToMeasure), a call with (Online, OK,
        ' Measuring) differs only in State. All three values are written and one Changed is
        ' raised. Repeating the same call returns at the check below without raising anything.
        bEventNeeded = bEventNeeded Or (OnlineState <> _OnlineState)
        bEventNeeded = bEventNeeded Or (ErrorLevel <> _ErrorLevel)
        bEventNeeded = bEventNeeded Or State <> _State
        If bEventNeeded = False Then Return
        _OnlineState = OnlineState
        _ErrorLevel = ErrorLevel
        _State = State
        RaiseEvent Changed(Me)
    End Sub
#End Region


#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Nothing is released here; the parent reference and the status values stay as they are.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Either put cleanup code in the above Dispose(ByVal disposing As Boolean) sub OR put cleanup code in IDisposable.Dispose
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
