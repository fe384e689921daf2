' Creates and owns the connector's parts: a State, a Connection, a Configuration and a Measure,
' each built with a reference to this MultiMeter, plus one CyriVan.MagicMax object. It exposes
' them through properties. Most getters throw MultiMeterException once the instance is disposed,
' so callers reach the parts only through a live MultiMeter. ConfigStore, CurrentProfile and
' CurrentSession start as Nothing and are set from within the assembly. Dispose tears the parts
' down and then releases MagicMax and the configuration store.
Imports CyriVan

Public Class MultiMeter
    Implements IDisposable

#Region "members"

    ''' <summary>
    ''' Set by Dispose. Every guarded getter checks it, so a disposed instance fails with
    ''' MultiMeterException instead of returning parts that were cleared to Nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

#End Region

#Region "properties"

    Friend ReadOnly Property MagicMax() As CyriVan.MagicMax
        Get
            If disposedValue Then Throw New MultiMeterException("MultiMeter instance was already disposed!")
            Return _MagicMax
        End Get
    End Property
    Private _MagicMax As CyriVan.MagicMax

    Friend Property ConfigStore() As CyriVan.ConfigurationStore
        Get
            If disposedValue Then Throw New MultiMeterException("MultiMeter instance was already disposed!")
            Return _ConfigStore
        End Get
        Set(ByVal value As CyriVan.ConfigurationStore)
            _ConfigStore = value
        End Set
    End Property
    Private _ConfigStore As CyriVan.ConfigurationStore

    Friend Property CurrentProfile() As CyriVan.SessionProfile
        Get
            If disposedValue Then Throw New MultiMeterException("MultiMeter instance was already disposed!")
            Return _CurrentProfile
        End Get
        Set(ByVal value As CyriVan.SessionProfile)
            _CurrentProfile = value
        End Set
    End Property
    Private _CurrentProfile As CyriVan.SessionProfile

    Friend Property CurrentSession() As CyriVan.DoseSession
        Get
            If disposedValue Then Throw New MultiMeterException("MultiMeter instance was already disposed!")
            Return _CurrentSession
        End Get
        Set(ByVal value As CyriVan.DoseSession)
            _CurrentSession = value
        End Set
    End Property
    Private _CurrentSession As CyriVan.DoseSession

    Public ReadOnly Property Connection() As Connection
        Get
            If disposedValue Then Throw New MultiMeterException("MultiMeter instance was already disposed!")
            Return _Connection
        End Get
    End Property
    Private _Connection As Connection

    Public ReadOnly Property Configuration() As Configuration
        Get
            If disposedValue Then Throw New MultiMeterException("MultiMeter instance was already disposed!")
            Return _Configuration
        End Get
    End Property
    Private _Configuration As Configuration

    Public ReadOnly Property Measure() As Measure
        Get
            If disposedValue Then Throw New MultiMeterException("MultiMeter instance was already disposed!")
            Return _Measure
        End Get
    End Property
    Private _Measure As Measure

    ''' <summary>
    ''' Unlike the other getters this one has no disposal check, so after Dispose it returns
    ''' Nothing.
    ''' </summary>
    ReadOnly Property State() As State
        Get
            Return _State
        End Get
    End Property
    Private _State As State

    ''' <summary>
    ''' Calls SetEnabled on the FileLogger type rather than on an instance, so the setting is not
    ''' tied to this MultiMeter.
    ''' </summary>
    Public WriteOnly Property LogEnabled() As Boolean
        Set(ByVal value As Boolean)
            CyriVan.FileLogger.SetEnabled(value)
        End Set
    End Property

#End Region

#Region "constructors"

    Public Sub New()

        ' Each part receives Me while this constructor is still running. State's constructor
        ' rejects a missing parent, and Me is never Nothing here.
        _MagicMax = New CyriVan.MagicMax

        _State = New State(Me)
        _Connection = New Connection(Me)
        _Configuration = New Configuration(Me)
        _Measure = New Measure(Me)

    End Sub

#End Region

#Region "methods"


    ''' <summary>
    ''' Initialize logging functionality of MultiMeter
    ''' </summary>
    ''' <param name="Filename"></param>
    ''' <remarks></remarks>
    Public Sub SetLogFile(ByVal Filename As String)
        CyriVan.FileLogger.InitLog(Filename, 0, 100, False)
        ' Writes a START UP entry stamped with the current time converted to UTC, right after the
        ' log is opened.
        CyriVan.FileLogger.Write2Log(CyriVan.FileLogger.EntryTypes.UILayer, 0, "START UP", "Rapidose " & Now.ToUniversalTime & "(UTC)")
    End Sub

    ''' <summary>
    ''' gets the objehct referencing the magicmax dotnet dll for documentation purposes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property CyriVanDllAssembly() As System.Reflection.Assembly
        Get
            ' Resolves the assembly from the MagicMax type, so this shared property works without
            ' creating or holding any MultiMeter.
            Return Reflection.Assembly.GetAssembly(GetType(CyriVan.MagicMax))
        End Get
    End Property



#End Region

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Makes repeated Dispose calls no-ops; the flag is set afterwards either way.
        If Not Me.disposedValue Then
            ' Parts are disposed only when disposing is True, Measure first and State last. Each
            ' field is cleared after its part is disposed.
            If disposing Then
                _Measure.Dispose()
                _Measure = Nothing
                _Connection.Dispose()
                _Connection = Nothing
                _Configuration.Dispose()
                _Configuration = Nothing
                _State.Dispose()
                _State = Nothing
            End If
            ' MagicMax and the configuration store are released whether or not disposing is True.
            ' The null check on ConfigStore covers a store that was never assigned. CurrentProfile
            ' is not cleared.
            If Not _MagicMax Is Nothing Then
                _MagicMax.Dispose()
            End If
            _MagicMax = Nothing
            If Not _ConfigStore Is Nothing Then
                _ConfigStore.Dispose()
            End If
            _ConfigStore = Nothing
            _CurrentSession = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Either put cleanup code in the above Dispose(ByVal disposing As Boolean) sub OR put cleanup code in IDisposable.Dispose
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Cleanup already ran, so the garbage collector is told not to call a finalizer for this
        ' object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Thrown by the guarded getters after disposal and by State's constructor when no parent is
    ''' given.
    ''' </summary>
    Public Class MultiMeterException
        Inherits Exception

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Class
