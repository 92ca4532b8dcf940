Imports System.Net.Sockets, System.Threading, TelviZa.Devices, System.IO

Namespace Network
    ''' <summary>
    ''' Represents one TCP connection to a server that streams Packet records. A read thread decodes
    ''' each packet and raises FrameReceived for a device frame, StoreReceived for a data store and
    ''' DataLost when sequence numbers skip. Disconnected is raised when the loop ends. The
    ''' constructor connects but does not read; Start must be called after the handlers are
    ''' attached.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class Client : Implements IDisposable

        Friend Event Connected As EventHandler
        Friend Event FrameReceived As EventHandler(Of TelviZa.Connection.DataReceivedEventArgs)
        Friend Event StoreReceived As EventHandler(Of StoreReceivedEventArgs)
        Friend Event DataLost As EventHandler(Of DataLostEventArgs)
        Friend Event Disconnected As EventHandler

        Private TcpConnection As TcpClient
        Private ReadThread As Thread
        ''' <summary>
        ''' Starts at -1 so the first packet is expected to carry sequence number 0.
        ''' </summary>
        Private LastSequence As Integer = -1

        Friend Sub New(ByVal HostOrIP As String, ByVal Port As Integer)
            TcpConnection = New TcpClient
            ' Connects synchronously, so a failed connection throws from the constructor and no
            ' Client object results.
            TcpConnection.Connect(HostOrIP, Port)
            RaiseEvent Connected(Me, EventArgs.Empty)
            ' The thread is only created here. Start runs it, so that no packet is read before the
            ' handlers exist.
            ReadThread = New Thread(AddressOf PerformRead)
        End Sub

        ' Called once the owner's handlers listen: the first packet alone carries the stored data.
        Friend Sub Start()
            ReadThread.Start()
        End Sub

        Friend Sub Dispose() Implements System.IDisposable.Dispose
            If TcpConnection IsNot Nothing Then
                ' The read thread is aborted before the socket is closed, which lets PerformRead
                ' distinguish a deliberate close from a lost link.
                ReadThread.Abort()
                ReadThread = Nothing
                Try
                    ' Errors from shutting down an already broken socket are ignored, so Dispose
                    ' always finishes and clears TcpConnection.
                    TcpConnection.Client.Disconnect(False)
                    TcpConnection.Close()
                Catch
                End Try
                TcpConnection = Nothing
                GC.SuppressFinalize(Me)
            End If
        End Sub

        Private Sub PerformRead()
            Using Source As Stream = TcpConnection.GetStream
                Using Reader As New BinaryReader(Source)
                    ' Each pass blocks in Pack.Read until a whole packet has arrived. All events
                    ' are therefore raised on this thread, not the caller's.
                    While ReadThread.ThreadState = ThreadState.Running AndAlso TcpConnection.Client.Connected
                        Try
                            Dim Pack As New Packet
                            Pack.Read(Reader)
                            If Pack.ContainsFrame Then RaiseEvent FrameReceived(Me, New TelviZa.Connection.DataReceivedEventArgs(Pack.Frame))
                            If Pack.ContainsData Then RaiseEvent StoreReceived(Me, New StoreReceivedEventArgs(Pack.Data))
                            ' Missing is the number of skipped sequence numbers, e.g. LastSequence
                            ' 4 and a packet numbered 7 give 7 - 5 = 2. A lower or repeated number
                            ' gives zero or a negative count.
                            If Not Pack.SequenceNr = LastSequence + 1 Then RaiseEvent DataLost(Me, New DataLostEventArgs(Pack.SequenceNr - (LastSequence + 1)))
                            LastSequence = Pack.SequenceNr
                        Catch ex As System.IO.IOException
                            ' Dispose aborts this thread first, so a link closed here is not reported.
                            If Thread.CurrentThread.ThreadState = ThreadState.Running Then MsgBox(App.L("Network.ConnectionInterrupted"), MsgBoxStyle.Exclamation)
                            Exit While
                        Catch
                            ' Any error other than IOException, such as a wrong magic number or an
                            ' unsupported version, ends the thread without raising Disconnected.
                            Throw
                        End Try
                    End While
                End Using
            End Using
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub

    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class StoreReceivedEventArgs : Inherits EventArgs
        Friend ReadOnly Store As Core.DataStore
        Friend Sub New(ByVal Store As Core.DataStore)
            Me.Store = Store
        End Sub
    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class DataLostEventArgs : Inherits EventArgs
        Friend ReadOnly Missing As Integer
        Friend Sub New(ByVal Missing As Integer)
            Me.Missing = Missing
        End Sub
    End Class

    ''' <summary>
    ''' Wire layout: 8 magic bytes, one flag/version byte, an Int32 sequence number, then the frame
    ''' section if flagged, then the data section if flagged. Read and Write must keep this exact
    ''' order.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class Packet
        Friend Const CurrentVersion As Integer = 1

        Friend Sub Read(ByVal Reader As BinaryReader)
            Dim MagicN() As Byte = Reader.ReadBytes(8)
            ' ReadBytes returns an empty array at end of stream, so a closed connection surfaces
            ' as IOException, which PerformRead handles as an interruption.
            If MagicN.Length = 0 Then Throw New IOException(App.L("Network.ConnectionInterrupted"))
            For Counter As Integer = 0 To 7
                If Not MagicN(Counter) = MagicNumber(Counter) Then Throw New FileLoadException(App.L("Network.WrongID"))
            Next Counter
            ' Version is tested only after this byte is read, because the same byte also carries
            ' the two content flags.
            ContentAndVersion = Reader.ReadByte()
            SequenceNr = Reader.ReadInt32
            Select Case Version
                Case 1
                    If ContainsFrame Then FramePacket.Read(Me, Reader)
                    If ContainsData Then DataPacket.Read(Me, Reader)
                Case Else
                    Throw New FileLoadException(App.L("Network.UnsupportedVersion"))
            End Select
        End Sub
        Friend Sub Write(ByVal Writer As BinaryWriter)
            Writer.Write(MagicNumber)
            Writer.Write(ContentAndVersion)
            Writer.Write(SequenceNr)
            If ContainsFrame Then FramePacket.Write(Me, Writer)
            If ContainsData Then DataPacket.Write(Me, Writer)
        End Sub

        Private Shared ReadOnly MagicNumber() As Byte = {137, 68, 77, 77, 13, 10, 26, 10}
        ''' <summary>
        ''' Bit 7 flags a frame, bit 6 flags data, and the low six bits hold the version, e.g.
        ''' &amp;HC1 means both sections and version 1.
        ''' </summary>
        Private ContentAndVersion As Byte
        Friend SequenceNr As Integer
        Friend Frame As Devices.Device
        Friend [Data] As Core.DataStore

        Friend Property Version() As Byte
            Get
                Return ContentAndVersion And &H3F
            End Get
            Set(ByVal value As Byte)
                ' Keeps the two flag bits and adds the new version, so the value must fit in six
                ' bits (0 to 63).
                ContentAndVersion = (ContentAndVersion And &HC0) + value
            End Set
        End Property
        Friend Property ContainsFrame() As Boolean
            Get
                Return (ContentAndVersion And &H80) <> 0
            End Get
            Set(ByVal value As Boolean)
                ContentAndVersion = ContentAndVersion And &H7F
                ' Bit 7 was cleared just above, so adding &H80 sets it without carrying into other
                ' bits.
                If value Then ContentAndVersion += &H80
            End Set
        End Property
        Friend Property ContainsData() As Boolean
            Get
                Return (ContentAndVersion And &H40) <> 0
            End Get
            Set(ByVal value As Boolean)
                ContentAndVersion = ContentAndVersion And &HBF
                ' Bit 6 was cleared just above, so adding &H40 sets only that flag.
                If value Then ContentAndVersion += &H40
            End Set
        End Property

    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class FramePacket
        ''' <summary>
        ''' Has a private constructor and only shared members, so it is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Sub Read(ByVal Packet As Packet, ByVal Reader As BinaryReader)
            Select Case Packet.Version
                Case 1
                    ' The type name is the full name written by Write. Type.GetType resolves such
                    ' an unqualified name only in the calling assembly or the core library.
                    Dim TypeName As String = Reader.ReadString
                    Dim DataLength As Integer = Reader.ReadInt32
                    Dim DataBytes() As Byte = Reader.ReadBytes(DataLength)
                    Dim FrameType As Type = System.Type.GetType(TypeName)
                    If FrameType Is Nothing OrElse Not GetType(Devices.Device).IsAssignableFrom(FrameType) Then Throw New FileLoadException(App.L("Network.WrongID"))
                    ' The frame type must offer a public instance constructor taking a single
                    ' Byte() with the raw data. That constructor rebuilds the device.
                    Dim Constructor As Reflection.ConstructorInfo = FrameType.GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance, Nothing, Reflection.CallingConventions.Any, New Type() {GetType(Byte())}, Nothing)
                    Packet.Frame = Constructor.Invoke(New Object() {DataBytes})

                Case Else
                    Throw New FileLoadException(App.L("Network.UnsupportedVersion"))
            End Select
        End Sub
        Friend Shared Sub Write(ByVal Packet As Packet, ByVal Writer As BinaryWriter)
            ' Writes the type name, the raw-data length and the raw bytes, the same three fields
            ' Read expects.
            Writer.Write(Packet.Frame.GetType.ToString)
            Writer.Write(Packet.Frame.RawData.Length)
            Writer.Write(Packet.Frame.RawData)
        End Sub

    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class DataPacket
        Private Sub New()
        End Sub

        Friend Shared Sub Read(ByVal Packet As Packet, ByVal Reader As BinaryReader)
            Select Case Packet.Version
                Case 1
                    ' Count sets the capacity of the new store and the number of entries that
                    ' follow, each of which is date, value, range, unit and unit value.
                    Dim Count As Integer = Reader.ReadInt32
                    Packet.Data = New Core.DataStore(Count)
                    For Counter As Integer = 0 To Count - 1
                        Dim Entry As New Core.DataStore.DataEntry()
                        ' Dates travel as ToBinary Int64 values, so Kind information survives the
                        ' round trip.
                        Entry.DateTime = Date.FromBinary(Reader.ReadInt64)
                        Entry.Value = Reader.ReadDouble
                        Entry.Range = Reader.ReadString
                        Entry.Unit = Reader.ReadString
                        Entry.UnitValue = Reader.ReadDouble
                        Packet.Data.AddEntry(Entry)
                        ' Progress is reported once per entry with a zero-based counter, so the
                        ' last report for 100 entries is 99 of 100. The sender is the Packet being
                        ' filled.
                        RaiseEvent OnProgressChanged(Packet, New ProgressEventArgs(Counter, Count))
                    Next Counter

                Case Else
                    Throw New FileLoadException(App.L("Network.UnsupportedVersion"))
            End Select
        End Sub
        Friend Shared Sub Write(ByVal Packet As Packet, ByVal Writer As BinaryWriter)
            Writer.Write(Packet.Data.Count)
            For Counter As Integer = 0 To Packet.Data.Count - 1
                Writer.Write(Packet.Data(Counter).DateTime.ToBinary)
                Writer.Write(Packet.Data(Counter).Value)
                ' A Nothing range is sent as an empty string, so the receiver sees "" and never
                ' Nothing.
                Writer.Write(If(Packet.Data(Counter).Range Is Nothing, "", Packet.Data(Counter).Range))
                Writer.Write(Packet.Data(Counter).Unit)
                Writer.Write(Packet.Data(Counter).UnitValue)
                RaiseEvent OnProgressChanged(Packet, New ProgressEventArgs(Counter, Packet.Data.Count))
            Next Counter
        End Sub

        ''' <summary>
        ''' Shared event, so a subscriber receives progress from every packet on every connection,
        ''' told apart only by sender.
        ''' </summary>
        Friend Shared Event OnProgressChanged As EventHandler(Of ProgressEventArgs)
    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class ProgressEventArgs : Inherits EventArgs
        Private _Done As Integer
        Private _Total As Integer

        Friend Sub New(ByVal Done As Integer, ByVal Total As Integer)
            _Done = Done
            _Total = Total
        End Sub

        Friend ReadOnly Property Done() As Integer
            Get
                Return _Done
            End Get
        End Property
        Friend ReadOnly Property Total() As Integer
            Get
                Return _Total
            End Get
        End Property

        Friend ReadOnly Property Percent() As Double
            Get
                ' Division is floating point, e.g. Done 49 and Total 200 give 24.5. A Total of
                ' zero gives NaN or infinity rather than an exception, but the loops above never
                ' raise this event with a zero total.
                Return (_Done / _Total) * 100
            End Get
        End Property
    End Class

End Namespace
