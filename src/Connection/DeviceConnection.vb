' Provides three device connections built on the Connection base: a serial port link, a
' timer-driven simulator and a UDP link. The serial and UDP links follow the same path. DoConnect
' parses the connection string, finds the selected device type's public constructor taking a byte
' array, opens the transport and sends the device's init data. Each received packet then goes raw
' to OnDownloadDataReceived while the device is downloading; otherwise it passes through
' PreProcessData and that constructor into OnDataReceived. Unknown-data errors are counted per
' connection and reported in a dialog once they repeat quickly, and the shared ComPorts property
' lists serial ports.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Connection
<ComVisible(False)>
Friend Class Serial : Inherits Connection
''' <summary>
''' Replaced on each connect and set to Nothing on disconnect; ReadWhileOpen compares its own port
''' against this field to know when to stop.
''' </summary>
Private WithEvents ComPort As SerialPort
''' <summary>
''' Set just before the port opens; HandleDataReceived only processes data while this is no later
''' than 250 ms from now.
''' </summary>
Private Established As Date
Private FrameType As Type
''' <summary>
''' Public instance constructor of the selected device type taking a Byte(); it is invoked once per
''' preprocessed packet and stays Nothing if the type has none.
''' </summary>
Protected FrameConstructor As Reflection.ConstructorInfo
''' <summary>
''' Unknown-data throttle state, reset by DoConnect: the time of the last error, how many errors
''' were counted, whether the dialog was shown, and the hex text collected for it.
''' </summary>
Private LastErr As Date
Private ErrCount As Integer
Private ErrShown As Boolean
Private ErrData As String

''' <summary>
''' Raised with True when ComPorts starts building its result and with False just before it returns.
''' </summary>
Public Shared Shadows Event RefreshStateChanged(sender As Object, Locked As Boolean)

Friend Sub New(Form As Form)
    MyBase.New(Form)
End Sub

''' <summary>
''' The global error handler is detached while the port closes. DoClose runs on a pool thread, so
''' Dispose itself does not block in Close. The handler is reattached from another pool thread,
''' whose own 2 s pause comes after this method's 500 ms wait.
''' </summary>
Friend Overrides Sub Dispose()
    If ComPort IsNot Nothing Then
        Try
            If ComPort.IsOpen Then
                App.DetachErrHandler()
                ThreadPool.QueueUserWorkItem(AddressOf DoClose)
                Thread.Sleep(500)
                ThreadPool.QueueUserWorkItem(AddressOf ReAttachErrHandler)
            End If
        Catch
        Finally
            ComPort = Nothing
        End Try
    End If

    MyBase.Dispose()
    GC.Collect()
End Sub

Private Sub DoClose()
    Try
        If ComPort IsNot Nothing AndAlso ComPort.IsOpen Then ComPort.Close()
    Catch
        ' Ignore
    End Try
End Sub

''' <summary>
''' For "COM7,9600,8,N,1" this gives port COM7, 9600 baud, 8 data bits, no parity and one stop bit.
''' Anything other than exactly five comma-separated fields, or non-numeric baud or data bits,
''' throws ArgumentException before any port is created.
''' </summary>
Protected Overrides Sub DoConnect(ConnectionString As String)
    ErrCount = 0
    LastErr = Nothing
    ErrShown = False
    ErrData = String.Empty

    ' "COM7,9600,8,N,1"
    If String.IsNullOrEmpty(ConnectionString) Then Throw New ArgumentNullException("ConnectionString", "ConnectionString must contain COM port, baud rate, data bits, parity and stop bits, like ""COM1,9600,8,N,1""")
    Dim Fields() As String = ConnectionString.Split(","c)
    If Fields.Length <> 5 Then Throw New ArgumentException("ConnectionString must contain COM port, baud rate, data bits, parity and stop bits, like ""COM1,9600,8,N,1""", "ConnectionString")
    Dim PortName As String = Fields(0)
    Dim BaudRate As Integer
    If Not Integer.TryParse(Fields(1), BaudRate) Then Throw New ArgumentException("ConnectionString must contain COM port, baud rate, data bits, parity and stop bits, like ""COM1,9600,8,N,1""", "ConnectionString")
    Dim DataBits As Integer
    If Not Integer.TryParse(Fields(2), DataBits) Then Throw New ArgumentException("ConnectionString must contain COM port, baud rate, data bits, parity and stop bits, like ""COM1,9600,8,N,1""", "ConnectionString")
    Dim Parity As String = Fields(3)
    Dim StopBits As String = Fields(4)

    ComPort = New IO.Ports.SerialPort
    ComPort.PortName = PortName
    ComPort.BaudRate = BaudRate
    ComPort.DataBits = DataBits
    ' Parity letters are matched case-insensitively, so "n" works like "N".
    Select Case Parity.ToUpperInvariant
        Case "E"
            ComPort.Parity = IO.Ports.Parity.Even
        Case "M"
            ComPort.Parity = IO.Ports.Parity.Mark
        Case "N"
            ComPort.Parity = IO.Ports.Parity.None
        Case "O"
            ComPort.Parity = IO.Ports.Parity.Odd
        Case "S"
            ComPort.Parity = IO.Ports.Parity.Space
        Case Else
            Throw New ArgumentOutOfRangeException("ConnectionString", "Invalid parity value. Valid values: E, M, N, O, S")
    End Select
    ' Stop bits are matched as exact text, so "1.0" or " 1" is rejected.
    Select Case StopBits
        Case "1"
            ComPort.StopBits = IO.Ports.StopBits.One
        Case "1.5"
            ComPort.StopBits = IO.Ports.StopBits.OnePointFive
        Case "2"
            ComPort.StopBits = IO.Ports.StopBits.Two
        Case Else
            Throw New ArgumentOutOfRangeException("ConnectionString", "Invalid stop bits value. Valid values: 1, 1.5, 2")
    End Select

    FrameType = App.SelectedDevice.GetType
    FrameConstructor = FrameType.GetConstructor(Reflection.BindingFlags.Public _
                                                Or Reflection.BindingFlags.Instance _
                                                Or Reflection.BindingFlags.CreateInstance, Nothing,
                                                Reflection.CallingConventions.Any, {GetType(Byte())}, Nothing)

    ComPort.RtsEnable = False
    ComPort.DtrEnable = True
    ComPort.Handshake = IO.Ports.Handshake.None
    ' With these timeouts a Read in ReadExisting waits up to 5 s for data before it gives up and
    ' returns an empty packet.
    ComPort.ReadTimeout = 5000
    ComPort.WriteTimeout = 5000

    Established = Date.UtcNow
    ComPort.Open()
    ' Discards what is already buffered before the init data is sent, without waiting for data.
    ComPort.DiscardInBuffer()
    ' Mono never raises DataReceived: there a reader stands in for it while the port is open.
    If OS.Runtime = OS.Runtimes.Mono Then
        ' The reader gets this port instance as its argument, so once a later connect or
        ' disconnect replaces ComPort, the old loop ends.
        Dim Reader As New Thread(AddressOf ReadWhileOpen)
        Reader.IsBackground = True
        Reader.Start(ComPort)
    End If

    ' Init data is sent only after the input buffer was discarded, so replies to it are not thrown
    ' away.
    Dim Init() As Byte = App.SelectedDevice.CreateInitData()
    If Init IsNot Nothing Then ComPort.Write(Init, 0, Init.Length)
End Sub

Protected Overrides Sub DoDisconnect()
    Try
        If ComPort IsNot Nothing Then
            If ComPort.IsOpen Then
                ' SerialPort.Close disposes the port, which raises Disposed and runs
                ' ComPort_Disposed. Errors here are swallowed, so disconnecting an already broken
                ' port does not throw.
                ComPort.BaseStream.Dispose()
                ComPort.Close()
            End If
            ComPort = Nothing
        End If
    Catch
        'Ignore
    Finally
        GC.Collect()
    End Try
End Sub

''' <summary>
''' Runs on a pool thread queued by Dispose and waits another 2 s before the handler is restored.
''' </summary>
Private Shared Sub ReAttachErrHandler()
    Thread.Sleep(2000)
    App.AttachErrHandler()
End Sub

''' <summary>
''' An InvalidOperationException (for example a port that was closed underneath) or a missing port
''' turns the failed write into a disconnect instead of an exception for the caller.
''' </summary>
Friend Overrides Sub Write(Data() As Byte)
    Try
        ComPort.Write(Data, 0, Data.Length)
    Catch e As InvalidOperationException
        Try
            If ComPort Is Nothing Or ComPort.IsOpen Then
                Me.Disconnect()
            End If
        Catch ex As NullReferenceException
            Me.Disconnect()
        End Try
    Catch e As NullReferenceException
        If ComPort Is Nothing Then
            Me.Disconnect()
        End If
    End Try
End Sub

''' <summary>
''' Called from the DataReceived event, or in a loop by ReadWhileOpen. Each call reads at most one
''' buffer of bytes and produces at most one frame.
''' </summary>
Friend Overridable Sub HandleDataReceived()
    If Established <= Date.UtcNow.AddMilliseconds(250) Then
        Dim PreProcessedData() As Byte = Nothing
        Try
            ' ReadExisting returns an empty array on a timeout or when no port is set, so the
            ' check below ends such a pass quietly.
            Dim Packet() As Byte = ReadExisting()
            ' Ignore empty packets
            If Packet.Length = 0 Then Exit Sub

            ' During a download the raw bytes bypass preprocessing and frame construction.
            If App.SelectedDevice.IsDownloading Then
                MyBase.OnDownloadDataReceived(Packet)
            Else
                PreProcessedData = App.SelectedDevice.PreProcessData(Packet)
                If TelviZa.Core.TroubleshootReportModule.IsRunning Then
                    Core.TroubleshootReportModule.AddRawData(Packet)
                    Core.TroubleshootReportModule.AddPreProcessedData(PreProcessedData)
                End If

                ' Nothing from PreProcessData means no frame is produced from this packet.
                If PreProcessedData Is Nothing Then Exit Sub

                ' Exceptions thrown by the device constructor arrive wrapped in
                ' TargetInvocationException. A missing constructor leaves FrameConstructor as
                ' Nothing, and the resulting NullReferenceException is ignored below.
                Dim Frame As Devices.Device = FrameConstructor.Invoke({PreProcessedData})
                MyBase.OnDataReceived(Frame)
            End If
        Catch ex As Reflection.TargetInvocationException
            If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is Devices.UnknownDataException Then
                ' The first six unknown-data errors are only counted, leaving ErrCount at 6. A
                ' seventh that arrives within 5 s of the sixth shows the dialog, and after that
                ' errors are only counted again.
                If LastErr > Date.UtcNow.AddSeconds(-5) AndAlso ErrCount > 5 AndAlso Not ErrShown Then
                    UI.UnknownDataDialog.ShowAsync(ex, App.SelectedDevice.GetType().Name, ErrData)
                    ErrShown = True
                Else
                    If PreProcessedData IsNot Nothing Then
                        ErrData &= App.HexView(PreProcessedData)
                        ErrData = ErrData.Substring(0, ErrData.Length - 4)
                    End If
                    LastErr = Date.UtcNow
                    ErrCount += 1
                End If
            Else
                Throw
            End If
        Catch e As NullReferenceException
            'Ignore
        Catch e As Exception
            Throw
        End Try
    End If
End Sub

''' <summary>
''' Raised on a SerialPort worker thread, so frames are delivered from that thread.
''' </summary>
Private Sub ComPort_DataReceived(ByVal sender As Object, ByVal e As IO.Ports.SerialDataReceivedEventArgs) Handles ComPort.DataReceived
    HandleDataReceived()
End Sub

''' <summary>
''' Stands in for ComPort_DataReceived under Mono: reads until this port is closed or replaced.
''' </summary>
Private Sub ReadWhileOpen(ByVal Port As Object)
    Try
        ' Reference equality with ComPort plus IsOpen ends the loop after a disconnect or a
        ' reconnect, even though each pass may block up to the read timeout.
        While Port Is ComPort AndAlso DirectCast(Port, SerialPort).IsOpen
            HandleDataReceived()
        End While
    Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
        ' The port was closed while a read waited.
    End Try
End Sub

''' <summary>
''' Any close path ends here, so the connected flag and the Disconnected notification follow the
''' port's disposal.
''' </summary>
Private Sub ComPort_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles ComPort.Disposed
    Me._Connected = False
    MyBase.RaiseDisconnected()
End Sub

Friend Shared ReadOnly Property ComPorts(Optional RefreshComPortListRequested As Boolean = False) As ObjectModel.ReadOnlyCollection(Of String)
    Get
        ' Static, so the list is cached across calls and shared by every caller; the SyncLock
        ' keeps concurrent builds apart.
        Static ComPortList As New Dictionary(Of String, String)
        SyncLock ComPortList
            RaiseEvent RefreshStateChanged(Nothing, True)
            ' A cached non-empty list is reused unless a refresh is requested; an empty list is
            ' rebuilt on each call.
            If ComPortList.Count <= 0 Or RefreshComPortListRequested Then
                If RefreshComPortListRequested Then
                    ComPortList.Clear()
                End If

                ' Bypass crappy .NET implementation by enumerating ports using WMI
                Try
                    Using s As New Management.ManagementObjectSearcher("root\CIMV2", "SELECT Caption FROM Win32_PnPEntity")
                        For Each dev As Management.ManagementObject In s.Get()
                            Try
                                Dim DevName As String = CStr(dev.Item("Caption"))
                                ' For the caption "USB Serial Port (COM3)" InStrRev returns 17,
                                ' the 1-based position of "(". Substring(17) gives "COM3)", which
                                ' becomes "COM3", and Substring(0, 15) gives "USB Serial Port"
                                ' without the space.
                                Dim openBr As Integer = InStrRev(DevName, "(COM")

                                If (openBr > 0) Then
                                    Dim comPortId As String = FixName(DevName.Substring(openBr).TrimEnd(")"c))
                                    Dim comName As String = DevName.Substring(0, openBr - 2)
                                    ' A duplicate port id makes Add throw, and the inner Catch
                                    ' skips it, so the first caption wins.
                                    ComPortList.Add(comPortId, comName)
                                End If
                            Catch
                            End Try
                        Next
                    End Using
                Catch
                End Try

                ' Used only when WMI yields no ports; these entries get an empty description.
                If ComPortList.Count = 0 Then
                    ' ".NET implementation"
                    Dim ports() As String = SerialPort.GetPortNames()
                    For Each p As String In ports
                        Dim pname As String = FixName(p)
                        ComPortList.Add(pname, "")
                    Next

                End If
            End If

            Dim FixedPorts(ComPortList.Count - 1) As String
            Dim Index As Integer
            For Each PortId As String In ComPortList.Keys
                ' Entries look like "COM3 (USB Serial Port)" or "COM4 ()"; callers must strip the
                ' part in brackets to get the port name.
                FixedPorts(Index) = PortId & " (" & ComPortList.Item(PortId) & ")"
                Index += 1
            Next
            ' The sort is textual, so "COM10" comes before "COM2".
            Array.Sort(FixedPorts)

            RaiseEvent RefreshStateChanged(Nothing, False)
            Return New ObjectModel.ReadOnlyCollection(Of String)(FixedPorts)
        End SyncLock
    End Get
End Property

''' <summary>
''' Upper-cases the name and strips trailing non-digits: "com12x" becomes "COM12", and a name
''' without digits becomes empty.
''' </summary>
Private Shared Function FixName(Name As String) As String
    Name = Name.ToUpperInvariant()
    While Name.Length > 0
        If Char.IsNumber(Name(Name.Length - 1)) Then Exit While
        Name = Name.Substring(0, Name.Length - 1)
    End While
    Return Name
End Function

Protected Function ReadExisting() As Byte()
    ' A PacketSize of 0 means no fixed size, and 1024 bytes are used instead.
    Dim BufferSize As Integer = If(App.SelectedDevice.PacketSize = 0, 1024, App.SelectedDevice.PacketSize)
    Dim Buffer(BufferSize - 1) As Byte
    Dim BytesRead As Integer

    Try
        If ComPort Is Nothing Then Return {}
        ' Read returns once at least one byte is available, possibly fewer than the buffer holds.
        BytesRead = ComPort.Read(Buffer, 0, Buffer.Length)
    Catch m As TimeoutException
        Return {}
    Catch e As NullReferenceException
        Return {}
    End Try

    ' Trims to what was read: with a 1024-byte buffer and 10 bytes received, a 10-byte array is
    ' returned.
    Dim Packet(BytesRead - 1) As Byte
    Array.Copy(Buffer, Packet, BytesRead)

    Return Packet
End Function
End Class

<ComVisible(False)>
Friend NotInheritable Class Simulator : Inherits Connection
Private Const StackOverflowTriggerTimerTick As Boolean = False
Private WithEvents Timer As Windows.Forms.Timer


Friend Sub New(Form As Form)
    MyBase.New(Form)
End Sub

Protected Overrides Sub DoConnect(ConnectionString As String)
    _DeviceName = "Simulator"

    ' A Windows Forms timer ticks on the thread that owns the message loop, here every 500 ms.
    Timer = New Windows.Forms.Timer()
    Timer.Interval = 500
    Timer.Start()
End Sub

Protected Overrides Sub DoDisconnect()
    Timer.Enabled = False
    Timer.Dispose()
End Sub

Friend Overrides Sub Write(Data() As Byte)
    ' Does nothing
End Sub

Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
    ' Each tick delivers a simulator frame built from an empty byte array; no bytes are ever read.
    MyBase.OnDataReceived(New Devices.Simulator(New Byte() {}))
End Sub
End Class

<ComVisible(False)>
Friend NotInheritable Class UdpNet : Inherits Connection
Private IP As Net.IPAddress = Net.IPAddress.Parse("192.168.1.25")
Private Port As Integer = 1200
Private Client As Net.Sockets.UdpClient
Private FrameType As Type
Private FrameConstructor As Reflection.ConstructorInfo
''' <summary>
''' Kept in a field so every re-arm of BeginReceive reuses the same delegate.
''' </summary>
Private OnReceiveCallback As AsyncCallback = AddressOf OnReceive
Private LastErr As Date
Private ErrCount As Integer
Private ErrShown As Boolean
Private ErrData As String


Friend Sub New(Form As Form)
    MyBase.New(Form)
End Sub

Protected Overrides Sub DoConnect(ConnectionString As String)
    ErrCount = 0
    LastErr = Nothing
    ErrShown = False
    ErrData = String.Empty

    _DeviceName = ConnectionString
    Dim Colon1 As Integer = ConnectionString.IndexOf(":", StringComparison.Ordinal)
    Dim Colon2 As Integer = ConnectionString.LastIndexOf(":", StringComparison.Ordinal)
    ' The IP text starts three characters after the first colon and ends at the last colon. With
    ' colons at indexes 3 and 15 it spans indexes 6 to 14; the port is the text after the last
    ' colon.
    IP = Net.IPAddress.Parse(ConnectionString.Substring(Colon1 + 3, Colon2 - Colon1 - 3))
    Port = CInt(ConnectionString.Substring(Colon2 + 1))

    FrameType = App.SelectedDevice.GetType()
    FrameConstructor = FrameType.GetConstructor(Reflection.BindingFlags.Public _
                                                Or Reflection.BindingFlags.Instance _
                                                Or Reflection.BindingFlags.CreateInstance, Nothing,
                                                Reflection.CallingConventions.Any, {GetType(Byte())}, Nothing)

    ' The local socket is bound to the same port number that Write sends to.
    Client = New Net.Sockets.UdpClient(Port, Net.Sockets.AddressFamily.InterNetwork)
    Client.BeginReceive(OnReceiveCallback, Client)

    Dim Init() As Byte = App.SelectedDevice.CreateInitData()
    If Init IsNot Nothing Then Write(Init)
End Sub

Protected Overrides Sub DoDisconnect()
    If Client IsNot Nothing Then
        ' Closing the socket completes the pending BeginReceive, whose EndReceive then throws
        ' ObjectDisposedException in OnReceive.
        Client.Client.Close()
        Client.Close()
    End If
    Client = Nothing

    RaiseDisconnected()
End Sub

Friend Overrides Sub Write(Data() As Byte)
    Client.Send(Data, Data.Length, New Net.IPEndPoint(IP, Port))
End Sub

Private Sub OnReceive(ar As IAsyncResult)
    ' The client passed as state is used, rather than the Client field, which DoDisconnect sets to
    ' Nothing.
    Dim u As Net.Sockets.UdpClient = DirectCast(ar.AsyncState, Net.Sockets.UdpClient)

    Dim Packet() As Byte = Nothing
    Try
        ' Unlike the serial link, each datagram arrives whole, so no read buffer or timeout is
        ' involved.
        Packet = u.EndReceive(ar, New Net.IPEndPoint(IP, Port))

        If App.SelectedDevice.IsDownloading Then
            MyBase.OnDownloadDataReceived(Packet)
        Else
            Dim PreProcessedData() As Byte = App.SelectedDevice.PreProcessData(Packet)
            If TelviZa.Core.TroubleshootReportModule.IsRunning Then
                Core.TroubleshootReportModule.AddRawData(Packet)
                Core.TroubleshootReportModule.AddPreProcessedData(PreProcessedData)
            End If

            If PreProcessedData IsNot Nothing Then
                Dim Frame As Devices.Device = DirectCast(FrameConstructor.Invoke(New Object() {PreProcessedData}), Devices.Device)
                MyBase.OnDataReceived(Frame)
            End If
        End If

    Catch ex As Reflection.TargetInvocationException
        If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is Devices.UnknownDataException Then
            If LastErr > Date.UtcNow.AddSeconds(-5) AndAlso ErrCount > 5 AndAlso Not ErrShown Then
                UI.UnknownDataDialog.ShowAsync(ex, _DeviceName, ErrData)
                ErrShown = True
            Else
                ' Here the raw packet is collected, whereas the serial link collects preprocessed
                ' data.
                If Packet IsNot Nothing Then
                    ErrData &= App.HexView(Packet)
                    ErrData = ErrData.Substring(0, ErrData.Length - 4)
                End If
                LastErr = Date.UtcNow
                ErrCount += 1
            End If
        Else
            Throw
        End If
    Catch ex As ObjectDisposedException
        ' A closed client ends the receive loop without re-arming it.
        Exit Sub
    Catch ex As Exception
        Throw
    End Try

    Try
        If u IsNot Nothing Then
            ' Only one receive is pending at a time; the next is started after this packet has
            ' been handled.
            u.BeginReceive(OnReceiveCallback, u)
        Else
            RaiseDisconnected()
        End If
    Catch ex As ObjectDisposedException
        RaiseDisconnected()
    Catch ex As Exception
        RaiseDisconnected()
        Throw
    End Try
End Sub
End Class
End Namespace
