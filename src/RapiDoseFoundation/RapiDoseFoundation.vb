' Keeps a list of measurements along with the file it is stored in, saves it as XML, and loads XML
' files either as a new session or appended to the current one. Loading runs on a thread-pool
' thread through asynchronous delegate calls. Its result comes back through a Dispatcher kept in a
' shared field, so the dispatcher passed most recently receives every completion. Each instance
' runs one file operation at a time, guarded by a flag; appends requested meanwhile are queued and
' started one after another as each ends. List changes mark the session unsaved and are forwarded
' as collection events.
Imports System.IO
Imports System.Xml.Serialization
Imports RapiDoseFoundation.MagicEntity
Imports System.Windows.Threading
Imports CyriVan

<XmlType("MeasurementSession", _
          Namespace:="http://xmlSchema.obdedex.de/RapiDose/MeasurementSession.xsd"), _
XmlRoot(Namespace:="http://xmlSchema.obdedex.de/RapiDose/MeasurementSession.xsd", _
ElementName:="MeasurementSessionRoot", IsNullable:=False)> _
Public Class MeasurementSession
    Implements ICloneable

    ''' <summary>
    ''' Shared, so handlers subscribe once for every session. It is raised before the new session
    ''' raises its own instance events, so a handler that subscribes to that session here still
    ''' receives them.
    ''' </summary>
    Public Shared Event NewMeasurementSessionOpened As EventHandler(Of SessionOpenedEventArgs)
    Public Event FileOperationHasEnded As EventHandler
    ''' <summary>
    ''' Shared and raised on the dispatcher thread, with a new empty session as sender rather than
    ''' the session that started the load.
    ''' </summary>
    Public Shared Event ErrorOccoured As ErrorEventHandler
    Public Event FileNameHasChanged As EventHandler
    Public Event SavedStateHasChanged As EventHandler
    Public Event CollectionChanged As CollectionChangedEventHandler

    ''' <summary>
    ''' Shared across all instances. While it is set, per-item collection events are not forwarded,
    ''' so a bulk add raises a single event.
    ''' </summary>
    Private Shared _xmlImportIsActive As Boolean = False

#Region " Properties "

    ''' <summary>
    ''' Public with default values, so the XML serializer writes both into every saved file and
    ''' reads them back on load.
    ''' </summary>
    Private _rapiDoseFileType As String = "RapiDose Measurement List"
    Private _rapiListTypeVersion As Integer = 1

    Private WithEvents _Items As New MeasurementList
    Private _fileName As String = ""
    Private _fileOperationIsRunning As Boolean
    ''' <summary>
    ''' Overwritten by each Open or Append and also passed as the async state, which is where the
    ''' completion callbacks read the delegate from.
    ''' </summary>
    Private Shared myLoadSessionDelegate As LoadMeasurementSessionAsyncDelegate
    ''' <summary>
    ''' Files waiting to be appended. Each is started only after the running operation completes.
    ''' </summary>
    Private _filesToOpenQueue As New List(Of String)
    Private _sessionIsSaved As Boolean = True
    Private Shared _dispatcher As Dispatcher


    Public ReadOnly Property FileOperationIsRunning() As Boolean
        Get
            Return _fileOperationIsRunning
        End Get
    End Property

    <XmlIgnore()> _
    Public Property FileName() As String
        Get
            ' The stored value is not trimmed; only the returned value is.
            Return _fileName.Trim
        End Get
        Set(ByVal value As String)


            ' Empty or null clears the name without raising FileNameHasChanged.
            If String.IsNullOrEmpty(value) Then
                _fileName = ""
                Return
            End If
            ' Only the directory must exist, so a name for a file not yet created is accepted;
            ' this throws before the name changes.
            If Directory.Exists(Path.GetDirectoryName(value)) = False Then
                Throw New Exception("The directory of the path doesnot exist.")
            End If
            _fileName = value

            RaiseEvent FileNameHasChanged(Me, New EventArgs)
        End Set
    End Property

    <XmlElement("MeasurementItems", GetType(MeasurementList))> _
    Public ReadOnly Property Items() As MeasurementList
        Get
            Return _Items
        End Get
    End Property

    Public Property RapiDoseFileType() As String
        Get
            Return _rapiDoseFileType
        End Get
        Set(ByVal value As String)
            _rapiDoseFileType = value
        End Set
    End Property

    Public Property RapiListTypeVersion() As Integer
        Get
            Return _rapiListTypeVersion
        End Get
        Set(ByVal value As Integer)
            _rapiListTypeVersion = value
        End Set
    End Property

    <XmlIgnore()> _
    Public Property SessionIsSaved() As Boolean
        Get
            Return _sessionIsSaved
        End Get
        Private Set(ByVal value As Boolean)
            ' Raises SavedStateHasChanged only on a real transition, so repeated edits raise it
            ' once.
            If _sessionIsSaved <> value Then
                _sessionIsSaved = value
                RaiseEvent SavedStateHasChanged(Me, New EventArgs)
            End If
        End Set
    End Property

    Private Enum LoadActions
        Undef
        [Import]
        Open
    End Enum

#End Region

#Region " Many File Operation"
    ''' <summary>
    ''' Starts an append at once when nothing is running. Otherwise the file is queued, and a name
    ''' already in the queue is not added twice.
    ''' </summary>
    Public Sub AddFileToAppend(ByVal fileName As String, ByVal dispatcher As Dispatcher)
        _dispatcher = dispatcher
        If _fileOperationIsRunning = True Then
            If Not _filesToOpenQueue.Contains(fileName) Then
                _filesToOpenQueue.Add(fileName)
            End If
        Else
            Me.Append(fileName, _dispatcher)
        End If

    End Sub
#End Region

#Region " AsynOpen File Operation"

    ''' <summary>
    ''' Shared, because it yields a separate session. The loaded session is handed out through
    ''' NewMeasurementSessionOpened, not returned.
    ''' </summary>
    Public Shared Sub Open(ByVal filename As String, ByVal dispatcher As Dispatcher)
        _dispatcher = dispatcher
        myLoadSessionDelegate = New LoadMeasurementSessionAsyncDelegate(AddressOf LoadMeasurementSessionAsync)
        myLoadSessionDelegate.BeginInvoke(filename, AddressOf OpenSessionEnded, myLoadSessionDelegate)
    End Sub

#End Region

#Region " AsynAppend File Operation"

    ''' <summary>
    ''' Throws instead of queueing when busy; callers wanting to queue use AddFileToAppend. The name
    ''' is taken out of the queue so it cannot be started a second time.
    ''' </summary>
    Public Sub Append(ByVal filename As String, ByVal dispatcher As Dispatcher)
        If _fileOperationIsRunning = True Then
            Throw New MeasurementSessionAnotherOperationException("Another File Operation is already running.")
        Else
            _dispatcher = dispatcher
            _fileOperationIsRunning = True
            If _filesToOpenQueue.Contains(filename) Then
                _filesToOpenQueue.Remove(filename)
            End If
            myLoadSessionDelegate = New LoadMeasurementSessionAsyncDelegate(AddressOf LoadMeasurementSessionAsync)
            myLoadSessionDelegate.BeginInvoke(filename, AddressOf AppendSessionEnded, myLoadSessionDelegate)
            ' The session is marked unsaved as soon as the append starts, before any items arrive.
            SessionIsSaved = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. On any failure the error is posted to the dispatcher and an
    ''' empty session is returned, so an append adds nothing and an open delivers an empty session.
    ''' </summary>
    Private Shared Function LoadMeasurementSessionAsync(ByVal fileName As String) As MeasurementSession
        Try
            Return MeasurementSession.FromXml(fileName)
        Catch ex As Exception
            Dim d As New AsyncErrorDelegate(AddressOf OnAsyncError)
            _dispatcher.BeginInvoke(d, ex)
        End Try
        Return New MeasurementSession
    End Function

    Private Shared Sub OnAsyncError(ByVal ex As Exception)
        RaiseEvent ErrorOccoured(New MeasurementSession, New ErrorEventArgs(ex))
    End Sub


    Private Sub AppendSessionEnded(ByVal ar As System.IAsyncResult)
        Try
            ' EndInvoke must be called on the same delegate instance that started the call, which
            ' is why that delegate was passed as the async state.
            Dim s As MeasurementSession = CType(ar.AsyncState, LoadMeasurementSessionAsyncDelegate).EndInvoke(ar)
            Dim d As New LoadMeasurementSessionEndDelegate(AddressOf SessionLoadEnd)
            _dispatcher.BeginInvoke(d, LoadActions.Import, s)
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub OpenSessionEnded(ByVal ar As System.IAsyncResult)
        Try
            Dim s As MeasurementSession = CType(ar.AsyncState, LoadMeasurementSessionAsyncDelegate).EndInvoke(ar)
            ' Bound to the loaded session rather than to a caller, so the instance events that
            ' follow are raised by the new session.
            Dim d As New LoadMeasurementSessionEndDelegate(AddressOf s.SessionOpenEnd)
            _dispatcher.BeginInvoke(d, LoadActions.Open, s)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raises events in order: the shared opened event first, then the item add, the saved state,
    ''' the file name and a reset on the new session.
    ''' </summary>
    Private Sub SessionOpenEnd(ByVal loadAction As LoadActions, ByVal session As MeasurementSession)
        Select Case loadAction
            Case LoadActions.Open
                RaiseEvent NewMeasurementSessionOpened(session, New SessionOpenedEventArgs() With {.Session = session})
                session.OnCollectionChanged()
                session.SessionIsSaved = True
                RaiseEvent FileNameHasChanged(session, New EventArgs())
                RaiseEvent CollectionChanged(session, New System.Collections.Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
        End Select
    End Sub

    Private Sub OnCollectionChanged()
        RaiseEvent CollectionChanged(Me.Items, New System.Collections.Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Add, CType(Me.Items, Collections.IList)))
    End Sub

    ''' <summary>
    ''' Runs on the dispatcher thread. The running flag is cleared before the next queued append,
    ''' because Append throws while it is set. Example: with a queue of b and c after a finishes, b
    ''' is started and removed, leaving c, and FileOperationHasEnded is raised only once the queue
    ''' is empty.
    ''' </summary>
    Private Sub SessionLoadEnd(ByVal loadAction As LoadActions, ByVal session As MeasurementSession)
        Select Case loadAction
            Case LoadActions.Import
                Me.AddMeasurementItems(session.Items)
                SessionIsSaved = False

        End Select
        _fileOperationIsRunning = False
        If _filesToOpenQueue.Count > 0 Then
            Me.Append(_filesToOpenQueue.First, _dispatcher)
        Else
            RaiseEvent FileOperationHasEnded(Me, New EventArgs)
        End If
    End Sub

#End Region

#Region " Save "

    ''' <summary>
    ''' The flag is set before the name check so the Finally clears it on every path, including the
    ''' missing-name exception.
    ''' </summary>
    Public Sub Save()
        If _fileOperationIsRunning = True Then
            Throw New MeasurementSessionAnotherOperationException("Another File Operation is already running.")
        Else
            Try
                _fileOperationIsRunning = True
                If String.IsNullOrEmpty(Me.FileName) Then
                    Throw New MeasurementSessionNoFilenameException("Filename is not set!")
                End If
                Me.ToXml(Me.FileName)
                Me.SessionIsSaved = True
            Finally
                _fileOperationIsRunning = False
            End Try
        End If
    End Sub

    Public Sub SaveAs(ByVal fileName As String)
        If _fileOperationIsRunning = True Then
            Throw New MeasurementSessionAnotherOperationException("Another File Operation is already running.")
        Else
            Try
                _fileOperationIsRunning = True
                ' The setter throws when the directory does not exist, so nothing is written and
                ' the old name is kept.
                Me.FileName = fileName
                Me.ToXml(fileName)
                Me.SessionIsSaved = True
            Finally
                _fileOperationIsRunning = False
            End Try
        End If
    End Sub


#End Region

#Region " Serialization "


    ''' <summary>
    ''' Serializes a memberwise clone, a shallow copy that shares the same item list. Any failure is
    ''' rethrown with the same message and the original as inner exception.
    ''' </summary>
    Private Sub ToXml(ByVal Filename As String)

        Try

            Dim xmlSerialise As Xml.Serialization.XmlSerializer
            Dim stream As StreamWriter = Nothing
            Dim sessionCopy As MeasurementSession
            Try

                FileLogger.Write2Log(FileLogger.EntryTypes.UILayer, 0, "MeasurementSession.ToXml", "We are serializing a session.")
                sessionCopy = CType(Clone(), MeasurementSession)
                ' StreamWriter(path) creates the file or overwrites an existing one.
                stream = New StreamWriter(Filename)
                xmlSerialise = New XmlSerializer(GetType(MeasurementSession))
                xmlSerialise.Serialize(stream, sessionCopy)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                    stream.Dispose()
                End If
            End Try

        Finally
            _fileOperationIsRunning = False

        End Try
    End Sub

    ''' <summary>
    ''' Shared and called off the UI thread. A failure opening or parsing the file propagates to
    ''' LoadMeasurementSessionAsync.
    ''' </summary>
    Private Shared Function FromXml(ByVal Filename As String) As MeasurementSession
        Dim reader As StreamReader = New StreamReader(Filename)
        Dim session As MeasurementSession
        Try
            Dim xmlSerialise As XmlSerializer = New XmlSerializer(GetType(MeasurementSession))
            session = CType(xmlSerialise.Deserialize(reader), MeasurementSession)
        Finally
            reader.Close()
        End Try

        Dim myMeasurementItem As Measurement
        ' Each deserialized measurement gets its OnDeserialized hook after the whole list has been
        ' read.
        For Each myMeasurementItem In session.Items
            myMeasurementItem.OnDeserialized()
        Next
        ' Goes through the setter, so the file's directory is checked again.
        session.FileName = Filename
        Return session

    End Function
#End Region


    ''' <summary>
    ''' Adds items the list does not already contain, as judged by its Contains. The single event
    ''' afterwards has the incoming list as sender and lists all incoming items, including any that
    ''' were skipped.
    ''' </summary>
    Public Sub AddMeasurementItems(ByVal Items As MeasurementList)
        _xmlImportIsActive = True
        For Each measurementItem As Measurement In Items
            If Not Me.Items.Contains(measurementItem) Then
                Me.Items.Add(measurementItem)
            End If
        Next

        _xmlImportIsActive = False
        RaiseEvent CollectionChanged(Items, New System.Collections.Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Add, CType(Items, Collections.IList)))
    End Sub


    Private Sub _Items_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        If _xmlImportIsActive = False Then
            RaiseEvent CollectionChanged(sender, e)
        End If
        ' Every change marks the session unsaved, even while forwarding is suppressed during a
        ' bulk add.
        Me.SessionIsSaved = False

    End Sub

    ''' <summary>
    ''' MemberwiseClone copies fields only, so the clone and the original share one MeasurementList.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    Private Sub _Items_MeasurementChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Items.MeasurementChanged
        Me.SessionIsSaved = False
    End Sub

    Private Delegate Sub AsyncErrorDelegate(ByVal ex As Exception)

    Public Delegate Sub CollectionChangedEventHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    ''' <summary>
    ''' Invoked with BeginInvoke, the asynchronous delegate pattern that runs the load on the thread
    ''' pool.
    ''' </summary>
    Private Delegate Function LoadMeasurementSessionAsyncDelegate(ByVal fileName As String) As MeasurementSession
    Private Delegate Sub LoadMeasurementSessionEndDelegate(ByVal loadAction As LoadActions, ByVal session As MeasurementSession)

End Class


#Region " Exceptions "

''' <summary>
''' Base type for the session's own exceptions, so callers can catch them all together.
''' </summary>
Public Class MeasurementSessionException
    Inherits Exception

    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' Thrown by Save when no file name has been set.
''' </summary>
Public Class MeasurementSessionNoFilenameException
    Inherits MeasurementSessionException

    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' Thrown by Append, Save and SaveAs while another file operation on the same instance is running.
''' </summary>
Public Class MeasurementSessionAnotherOperationException
    Inherits MeasurementSessionException

    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
#End Region
