' Turns transport callbacks from device links into events raised on the thread of one Windows
' Forms form, and watches for silence on the link. Subclasses implement DoConnect, DoDisconnect
' and Write, and call the protected On* methods when bytes, readings, stores or scan results
' arrive. Those methods drop input unless _Connected is set, re-raise it on the form's thread
' through Invoke or BeginInvoke, and restart NoDataTimer so a quiet link raises warnings. Connect
' sets _Connected only after DoConnect and the selected device's validation both succeed, and
' Disconnect clears it. The event argument classes and the exception below carry the payloads.
Imports System.Runtime.InteropServices

Namespace Connection
<ComVisibleAttribute(False)>
<Obsolete>
Friend MustInherit Class Connection
    Implements IDisposable

    ''' <summary>
    ''' Watchdog interval in milliseconds for non-Network links. Each packet restarts it, so 4 s
    ''' without data raises NoDataReceived.
    ''' </summary>
    Private Const DataTimeout = 4000    '4 sec

    'Debug counter for finding timer errors
    Private debugCounter As Long = 0

    '================
    'Connect/Disconnect, generic
    Friend Event Connected As EventHandler
    Friend Event Disconnected As EventHandler

    '================
    'Data received
    'Generic
    Friend Event DataReceived As EventHandler(Of DataReceivedEventArgs)
    'Data is appended to the DataStore, use DataReceived for realtime data
    Friend Event StoreReceived As EventHandler(Of StoreReceivedEventArgs)
    'PacketLost event
    'Data is lost, display a warning
    Friend Event PacketLost As EventHandler(Of PacketLostEventArgs)
    'NoDataReceived event
    'No Data after a certain amount of time, display a warning
    Friend Event NoDataReceived As EventHandler
    Friend Event CurrentWarning As EventHandler

    '================
    'File access
    'Progress changed, report changes
    Friend Event ProgressChanged As EventHandler(Of TelviZa.Network.ProgressEventArgs)

    '================
    'Scan for devices
    'Scan has been completed
    Friend Event DeviceListScanDone As EventHandler(Of ScanDoneEventArgs)

    '================
    'Invalid action on the connection
    Friend Event InvalidActionPerformedOnConnection As InvalidActionPerformedOnConnectionEventHandler

    'No-Data-detection
    Private WithEvents NoDataTimer As New System.Timers.Timer

    'Used for Invoke()
    Private WithEvents Form As Form

    'Connected or not
    Protected _Connected As Boolean

    'Name of the connected device
    Protected _DeviceName As String

    ''' <summary>
    ''' Form must not be Nothing, because every Raise method reads Form.InvokeRequired to move
    ''' events onto the thread that owns the form.
    ''' </summary>
    Sub New(ByVal Form As Form)
        Me.Form = Form
    End Sub

    'Destructor
    Friend Overridable Sub Dispose()
        ' Disconnect runs before the timer is disposed, so RaiseDisconnected can still stop it and
        ' raise Disconnected.
        If _Connected Then Disconnect()
        NoDataTimer.Dispose()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The explicit interface member forwards to the overridable Dispose, so Using blocks and
    ''' subclass overrides share one path.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Dispose()
    End Sub

    'Connect
    'ConnectionString can be anything.
    'Most likely it will be something like "COM3" or "127.0.0.1:20000"
    Friend Sub Connect(ByVal ConnectionString As String)
        ' Any failure in DoConnect or in validation raises InvalidActionPerformedOnConnection and
        ' rethrows; _Connected then stays False, because it is set only after both have passed.
        Try
            DoConnect(ConnectionString)
            If Not App.SelectedDevice.ValidateDevice() Then
                Throw New TelviZa.Devices.InvalidDeviceException()
            End If
            ' Set before RaiseConnected, so Connected handlers see IsConnected as True and the On*
            ' methods stop dropping data.
            _Connected = True
            ' A BLE link raises Connected itself once the meter is linked, not at port open.
            If TypeOf Me IsNot BLE Then RaiseConnected()
        Catch ex As ArgumentException
            RaiseEvent InvalidActionPerformedOnConnection()
            Throw
        Catch ex2 As Exception
            RaiseEvent InvalidActionPerformedOnConnection()
            Throw
        End Try
    End Sub

    'Disconnect
    Friend Sub Disconnect()
        Try
            ' If DoDisconnect throws, _Connected stays True, no Disconnected event is raised, and
            ' the exception reaches the caller.
            DoDisconnect()
            _Connected = False
            RaiseDisconnected()
        Catch
            Throw
        End Try
    End Sub

    'Write (interface)
    Friend MustOverride Sub Write(ByVal Data() As Byte)

    'IsConnected
    Friend ReadOnly Property IsConnected() As Boolean
        Get
            Return _Connected
        End Get
    End Property

    'DeviceName
    Friend ReadOnly Property DeviceName() As String
        Get
            Return _DeviceName
        End Get
    End Property

    'Data received
    'Realtime data has been received
    Protected Sub OnDataReceived(ByVal Data As TelviZa.Devices.Device)
        ' Data that arrives before Connect has finished, or after Disconnect, is dropped without
        ' touching the watchdog.
        If Not _Connected Then Exit Sub
        RaiseDataReceived(Data)
        ' Stop then Start resets the countdown, so the watchdog fires only after a full interval
        ' with no packet; packets every 1 s against the 4 s interval never trigger it.
        NoDataTimer.Stop()
        Try
            ' Start throws ObjectDisposedException once Dispose has disposed the timer, and that
            ' is ignored so late packets during teardown do not fault the reader.
            NoDataTimer.Start()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Protected Sub OnDownloadDataReceived(Data() As Byte)
        If Not _Connected Then Exit Sub
        ' Download bytes go straight into the selected device's DownloadBuffer without raising an
        ' event, but they still count as activity for the watchdog.
        App.SelectedDevice.DownloadBuffer.Fill(Data)
        NoDataTimer.Stop()
        Try
            NoDataTimer.Start()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    'Data is appended to the DataStore
    <Obsolete>
    Protected Sub OnStoreReceived(ByVal Data As TelviZa.Core.DataStore)
        If Not _Connected Then Exit Sub
        RaiseStoreReceived(Data)
        NoDataTimer.Stop()
        Try
            NoDataTimer.Start()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    'Data is lost
    <Obsolete>
    Protected Sub OnPacketLoss(ByVal Count As Integer)
        If Not _Connected Then Exit Sub
        ' Lost packets are reported but do not restart the watchdog.
        RaisePacketLost(Count)
    End Sub

    'Scan for devices
    Protected Sub OnDeviceListScanDone(ByVal owner As Object, ByVal lst As List(Of String))
        If Not _Connected Then Exit Sub
        RaiseDeviceListScanDone(owner, lst)
    End Sub

    'Progress
    <Obsolete>
    Protected Sub OnProgressChanged(ByVal Progress As TelviZa.Network.ProgressEventArgs)
        ' This is the only On* method without a _Connected check here; RaiseProgressChanged checks
        ' it on the form's thread.
        RaiseProgressChanged(Progress)
    End Sub

    'Connect
    'Disconnect
    Protected Sub RaiseConnected()
        ' Invoke blocks the calling thread until the form's thread has run this method again, so
        ' Connected has been raised by the time the caller continues.
        If Form.InvokeRequired Then
            Form.Invoke(New EventHandler(Sub()
                                             RaiseConnected()
                                         End Sub))
        Else
            ' Network links skip the watchdog here; RaiseStoreReceived starts it with a 2 s
            ' interval instead.
            If TypeOf Me IsNot Network Then
                ' With AutoReset True the timer keeps firing each interval while data stays away,
                ' so the warnings repeat rather than firing once.
                NoDataTimer.AutoReset = True
                NoDataTimer.Interval = DataTimeout
                NoDataTimer.Start()
            End If
            RaiseEvent Connected(Me, EventArgs.Empty)
        End If

    End Sub

    Protected Sub RaiseDisconnected()
        If Form.InvokeRequired Then
            Form.Invoke(New EventHandler(Sub()
                                             RaiseDisconnected()
                                         End Sub))
        Else
            ' The Elapsed handlers also check _Connected, which Disconnect clears before this
            ' call, so a timeout already queued raises nothing.
            NoDataTimer.Stop()
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End If
    End Sub

    'Data received
    'Realtime data has been received
    Friend Sub RaiseDataReceived(ByVal e As DataReceivedEventArgs)
        'This code is to give the computer time to process incoming data
        If Form.InvokeRequired Then
            Try
                ' BeginInvoke queues the call and returns at once, so the receiving thread is not
                ' held up by UI handlers; a disposed form makes the packet drop silently.
                Form.BeginInvoke(New RaiseDataReceivedEventHandler(AddressOf RaiseDataReceived), e)
            Catch ex As ObjectDisposedException
            Catch
                Throw
            End Try
            Return
        End If
        Try
            ' Checked again on the form's thread, because a queued packet can run after
            ' Disconnect.
            If Not _Connected Then Exit Sub
            RaiseEvent DataReceived(Me, e)
        Catch
            Throw
        End Try
    End Sub

    Friend Sub RaiseDataReceived(ByVal Data As TelviZa.Devices.Device)
        ' The timestamp is taken here, on the calling thread, before the call is marshalled.
        RaiseDataReceived(New DataReceivedEventArgs(Data))
    End Sub

    'Data is appended to the DataStore
    Private Sub RaiseStoreReceived(ByVal Data As TelviZa.Core.DataStore)
        If Form.InvokeRequired Then
            Try
                ' Invoke waits for the form's thread, so the caller blocks until the StoreReceived
                ' handlers have run.
                Form.Invoke(New RaiseStoreReceivedEventHandler(AddressOf RaiseStoreReceived), Data)
            Catch ex As ObjectDisposedException
            Catch
                Throw
            End Try
        Else
            ' For Network links each store (re)starts the watchdog at 2000 ms, so a Network link
            ' warns after 2 s without a store.
            If TypeOf Me Is Network Then
                NoDataTimer.AutoReset = True
                NoDataTimer.Interval = 2000
                NoDataTimer.Start()
            End If
            If _Connected Then
                RaiseEvent StoreReceived(Me, New StoreReceivedEventArgs(Data))
            End If
        End If
    End Sub

    'Data is lost
    Private Sub RaisePacketLost(ByVal Count As Integer)
        If Form.InvokeRequired Then
            Try
                ' Marshalled synchronously like the store path; a closed form swallows the report.
                Form.Invoke(New RaisePacketLostEventHandler(AddressOf RaisePacketLost), Count)
            Catch ex As ObjectDisposedException
            Catch
                Throw
            End Try
        Else
            If _Connected Then
                RaiseEvent PacketLost(Me, New PacketLostEventArgs(Count))
            End If
        End If
    End Sub

    'Progress
    Private Sub RaiseProgressChanged(ByVal Progress As TelviZa.Network.ProgressEventArgs)
        If Form.InvokeRequired Then
            Try
                ' ObjectDisposedException here means the form is gone and the progress update is
                ' discarded.
                Form.Invoke(New RaiseProgressChangedEventHandler(AddressOf RaiseProgressChanged), Progress)
            Catch ex As ObjectDisposedException
                'Closed already.
            Catch
                Throw
            End Try
        Else
            If _Connected Then
                RaiseEvent ProgressChanged(Me, Progress)
            End If
        End If
    End Sub

    'Scan for devices
    Private Sub RaiseDeviceListScanDone(ByVal owner As Object, ByVal lst As List(Of String))
        If Form.InvokeRequired Then
            Try
                ' owner and lst are passed through unchanged to the form's thread.
                Form.Invoke(New RaiseDeviceListScanDoneEventHandler(AddressOf RaiseDeviceListScanDone), owner, lst)
            Catch ex As ObjectDisposedException
                'Closed already.
            Catch
                Throw
            End Try
        Else
            If _Connected Then
                RaiseEvent DeviceListScanDone(Me, New ScanDoneEventArgs(owner, lst))
            End If
        End If
    End Sub

    'Event handler for NoDataTimer.
    Private Sub NoDataTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles NoDataTimer.Elapsed

        ' System.Timers.Timer raises Elapsed on a thread-pool thread, so the handler calls itself
        ' again on the form's thread before raising the event.
        If Form.InvokeRequired Then
            Try
                Form.Invoke(New NoDataTimer_ElapsedEventHandler(AddressOf NoDataTimer_Elapsed), sender, e)
            Catch ex As ObjectDisposedException
            Catch
                Throw
            End Try
        Else
            ' Guards against a timeout that was queued just before Disconnect.
            If _Connected Then
                RaiseEvent NoDataReceived(Me, EventArgs.Empty)

            End If
        End If
    End Sub

    'Event handler for CurrentTimer
    Private Sub CurrentTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles NoDataTimer.Elapsed

        ' This handler is also wired to NoDataTimer.Elapsed, so each watchdog timeout raises
        ' CurrentWarning as well as NoDataReceived.
        If Form.InvokeRequired Then
            Try
                Form.Invoke(New NoDataTimer_ElapsedEventHandler(AddressOf CurrentTimer_Elapsed), sender, e)
            Catch ex As ObjectDisposedException
            Catch
                Throw
            End Try
        Else
            If _Connected Then
                RaiseEvent CurrentWarning(Me, EventArgs.Empty)
            End If
        End If
    End Sub


    '==============================================================
    'Interface functions which can vary for different interfaces
    Protected MustOverride Sub DoConnect(ByVal ConnectionString As String)
    Protected MustOverride Sub DoDisconnect()

    'Delegates
    Private Delegate Sub RaiseDataReceivedEventHandler(ByVal e As DataReceivedEventArgs)
    Private Delegate Sub RaiseStoreReceivedEventHandler(ByVal Data As TelviZa.Core.DataStore)
    Private Delegate Sub RaisePacketLostEventHandler(ByVal Count As Integer)
    Private Delegate Sub RaiseProgressChangedEventHandler(ByVal Progress As TelviZa.Network.ProgressEventArgs)
    Private Delegate Sub RaiseDeviceListScanDoneEventHandler(ByVal owner As Object, ByVal lst As List(Of String))
    ''' <summary>
    ''' These delegates give Invoke and BeginInvoke targets whose signatures match each Raise
    ''' method.
    ''' </summary>
    Private Delegate Sub NoDataTimer_ElapsedEventHandler(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    Private Delegate Sub CurrentTimer_ElapsedEventHandler(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    ''' <summary>
    ''' Parameterless signature of the InvalidActionPerformedOnConnection event.
    ''' </summary>
    Friend Delegate Sub InvalidActionPerformedOnConnectionEventHandler()
End Class

<ComVisibleAttribute(False)>
Friend NotInheritable Class DataReceivedEventArgs
    Inherits EventArgs

    'Data that has been read
    Friend ReadOnly Data As TelviZa.Devices.Device

    'Time this respond has been received
    Friend ReadOnly Time As DateTime
    ''' <summary>
    ''' True only when the caller supplied the time through the second constructor.
    ''' </summary>
    Friend ReadOnly TimeOverwritten As Boolean = False

    'Constructors
    Friend Sub New(Data As TelviZa.Devices.Device)
        Me.Data = Data
        Time = DateTime.Now
        TimeOverwritten = False
    End Sub

    ''' <summary>
    ''' Keeps a caller-supplied timestamp instead of the receive time and marks it with
    ''' TimeOverwritten.
    ''' </summary>
    Friend Sub New(Data As TelviZa.Devices.Device, Time As DateTime)
        Me.Data = Data
        Me.Time = Time
        TimeOverwritten = True
    End Sub

End Class


<ComVisibleAttribute(False)>
Friend NotInheritable Class StoreReceivedEventArgs
    Inherits EventArgs

    'Data that has been read
    Friend ReadOnly Data As TelviZa.Core.DataStore

    'Constructors
    Friend Sub New(ByVal Data As TelviZa.Core.DataStore)
        Me.Data = Data
    End Sub

End Class

''' <summary>
''' Serializable, with the protected-style deserialization constructor below, so the exception
''' survives serialization.
''' </summary>
<Serializable()>
<ComVisibleAttribute(False)>
Friend NotInheritable Class DeviceNotFoundException
    Inherits Exception

    ''' <summary>
    ''' Records the flag the thrower passed; the message is "Device not found!" either way.
    ''' </summary>
    Friend FoundAny As Boolean

    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Friend Sub New(ByVal FoundAny As Boolean)
        MyBase.New("Device not found!")
        Me.FoundAny = FoundAny
    End Sub

End Class

''' <summary>
''' Payload of PacketLost; Missing is the Count given to OnPacketLoss.
''' </summary>
<ComVisibleAttribute(False)>
Friend NotInheritable Class PacketLostEventArgs
    Inherits EventArgs
    'Number of missing packets
    Friend ReadOnly Missing As Integer

    'Constructors
    Friend Sub New(ByVal Missing As Integer)
        Me.Missing = Missing
    End Sub

End Class

''' <summary>
''' The event's sender is the connection, while owner is whatever object the subclass passed to
''' OnDeviceListScanDone.
''' </summary>
Friend NotInheritable Class ScanDoneEventArgs
    Inherits EventArgs

    Friend ReadOnly owner As Object
    Friend ReadOnly lst As List(Of String)

    Friend Sub New(ByVal owner As Object, lst As List(Of String))
        Me.owner = owner
        Me.lst = lst
    End Sub

End Class

End Namespace
