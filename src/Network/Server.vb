' Runs a TCP server that streams frame packets to connected viewers and answers discovery requests
' with its listening port and names. The constructor starts the listener, creates an AutoDiscovery
' and begins an asynchronous accept loop in which Accept re-arms itself and sends each new viewer
' a first packet. SendUpdate prunes viewers whose sockets are no longer connected, then sends a
' frame-only packet to the rest. The Clients list is shared by the accept callback and SendUpdate
' under a lock, and each Connection is locked while a packet is written to it.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text

Namespace Network
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class Server
        Implements IDisposable

        ''' <summary>
        ''' Per-viewer state: Writer wraps Buffer, which wraps Stream, so packet bytes reach the
        ''' socket only on Flush; SequenceNr starts at 0 and rises by one per written packet.
        ''' </summary>
        Private NotInheritable Class Connection
            Friend Client As TcpClient
            Friend Stream As NetworkStream
            Friend Buffer As BufferedStream
            Friend Writer As BinaryWriter
            Friend SequenceNr As Integer
        End Class

        Private Listener As TcpListener
        Private Clients As New List(Of Connection)()
        Private WithEvents AD As AutoDiscovery

        Friend Sub New(IFace As String, Port As Integer)
            Listener = New TcpListener(IPAddress.Parse(IFace), Port)
            Listener.Start()

            AD = New AutoDiscovery(3775)

            Listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf Accept), Nothing)
        End Sub

        Friend Sub Dispose() Implements IDisposable.Dispose
            ' Listener is cleared at the end, so a second Dispose does nothing.
            If Listener IsNot Nothing Then
                AD.Dispose()

                For Each Client As Connection In Clients
                    Client.Stream.Dispose()

                    ' The underlying socket is closed first, then the TcpClient that owns it.
                    Client.Client.Client.Close()
                    Client.Client.Close()
                Next Client
                Clients.Clear()

                Listener.Stop()

                ' A zero timeout closes the listening socket without waiting for unsent data.
                Listener.Server.Close(0)

                Listener = Nothing

                GC.SuppressFinalize(Me)
            End If
        End Sub

        Friend Sub SendUpdate()
            Dim Ptr As Integer = 0

            ' Accept adds viewers on a pool thread, so the list is locked while it is scanned.
            SyncLock Clients
                ' Ptr advances only past kept entries; after RemoveAt the next entry shifts into
                ' Ptr and is checked next. With three viewers where the second has dropped, Ptr
                ' goes 0 to 1, index 1 is removed, and the former third is then checked at index
                ' 1.
                While Ptr < Clients.Count
                    If Clients(Ptr).Client.Connected Then
                        Ptr += 1
                        GoTo Over
                    End If

                    ' Closing the writer flushes buffered bytes into a dead socket, which may
                    ' throw, so the error is ignored and the buffer and stream are disposed
                    ' directly.
                    Try
                        Clients(Ptr).Writer.Close()
                    Catch
                    End Try
                    Clients(Ptr).Buffer.Dispose()
                    Clients(Ptr).Stream.Dispose()

                    Clients.RemoveAt(Ptr)
Over:
                End While

                ' Periodic packets never carry App.Data; only the first packet sent from Accept
                ' does.
                Dim Pkt As New Packet()
                Pkt.Version = Packet.CurrentVersion
                Pkt.ContainsFrame = App.LastFrame IsNot Nothing
                Pkt.ContainsData = False
                Pkt.Frame = App.LastFrame
                Pkt.Data = Nothing

                For Each Client As Connection In Clients
                    ' An IOException from one viewer is swallowed so the rest still get the
                    ' packet; that viewer's SequenceNr is not incremented, and it is pruned on a
                    ' later call once Connected is false.
                    Try
                        SyncLock Client
                            Pkt.SequenceNr = Client.SequenceNr
                            Pkt.Write(Client.Writer)
                            Client.Writer.Flush()
                            Client.SequenceNr += 1
                        End SyncLock
                    Catch ex As IOException
                    Catch
                        Throw
                    End Try
                Next Client
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs on a pool thread. After Dispose, EndAcceptTcpClient or the cleared Listener throws,
        ''' the exception is swallowed, and no new accept is started, which ends the loop.
        ''' </summary>
        Private Sub Accept(ar As IAsyncResult)
            Try
                Dim Con As New Connection()

                Con.Client = Listener.EndAcceptTcpClient(ar)
                ' The next viewer is accepted even when this one leaves before its first packet.
                Listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf Accept), Nothing)
                Con.Stream = Con.Client.GetStream()
                Con.Buffer = New BufferedStream(Con.Stream)
                Con.Writer = New BinaryWriter(Con.Buffer)

                SyncLock Clients
                    Clients.Add(Con)
                End SyncLock

                SyncLock Con
                    Dim Pkt As New Packet()
                    Pkt.Version = Packet.CurrentVersion
                    Pkt.SequenceNr = Con.SequenceNr
                    Pkt.ContainsFrame = App.LastFrame IsNot Nothing
                    Pkt.ContainsData = App.Data IsNot Nothing
                    Pkt.Frame = App.LastFrame
                    Pkt.Data = App.Data

                    Pkt.Write(Con.Writer)
                    Con.Writer.Flush()
                End SyncLock
                Con.SequenceNr += 1
            Catch ex As ObjectDisposedException
            Catch ex As NullReferenceException
            Catch ex As IOException
            Catch
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The bytes put into e.Response become the discovery reply.
        ''' </summary>
        Private Sub AD_RequestReceived(sender As Object, e As RequestEventArgs) Handles AD.RequestReceived
            Using str As New MemoryStream()
                Using wrt As New BinaryWriter(str, Encoding.ASCII)
                    ' Reply layout: Int32 port, then machine name and device name as
                    ' length-prefixed ASCII strings; serial and BLE links have no device name.
                    wrt.Write(DirectCast(Listener.LocalEndpoint, IPEndPoint).Port)
                    wrt.Write(Environment.MachineName)
                    wrt.Write(If(App.Connection.DeviceName, ""))
                End Using

                e.Response = str.ToArray()
            End Using
        End Sub

        Friend ReadOnly Property ClientCount() As Integer
            Get
                Return Clients.Count
            End Get
        End Property
    End Class
End Namespace
