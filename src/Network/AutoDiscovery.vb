Imports System.Net, System.Net.Sockets, System.Net.NetworkInformation, System.Threading

Namespace Network
    ''' <summary>
    ''' Each usable IPv4 address gets its own UDP socket bound to that address and the shared Port,
    ''' and one background thread polls all of them. PerformSearch broadcasts a request on every
    ''' subnet, RequestReceived lets the owner answer incoming requests, and ResponseReceived
    ''' reports the answers that arrive. Dispose stops the thread and closes the sockets.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class AutoDiscovery : Implements IDisposable

        ''' <summary>
        ''' Holds one bound socket together with its own address and the subnet broadcast address it
        ''' sends searches to.
        ''' </summary>
        Private Structure ADClient
            Friend Address As IPAddress
            Friend Broadcast As IPAddress
            Friend Client As UdpClient
        End Structure

        Private Clients As New List(Of ADClient)
        Private ReadOnly Port As Integer
        Private Worker As Thread

        Friend Event RequestReceived As EventHandler(Of RequestEventArgs)
        Friend Event ResponseReceived As EventHandler(Of ResponseEventArgs)

        ''' <summary>
        ''' Fixed 8-byte prefixes that mark a datagram as a request or a response. Incoming data is
        ''' classified only by these leading bytes.
        ''' </summary>
        Friend RequestPrefix() As Byte = {152, 68, 77, 77, 13, 10, 26, 10}
        Friend ResponsePrefix() As Byte = {153, 68, 77, 77, 13, 10, 26, 10}

        Friend Sub New(ByVal Port As Integer)
            Me.Port = Port
            For Each Adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                ' Adapters reporting Unknown status are kept as well as those that are Up, so an
                ' interface whose state cannot be read is still searched.
                If Adapter.OperationalStatus = OperationalStatus.Up OrElse Adapter.OperationalStatus = OperationalStatus.Unknown Then
                    If Not Adapter.NetworkInterfaceType = NetworkInterfaceType.Loopback Then
                        Dim Properties As IPInterfaceProperties = Adapter.GetIPProperties
                        For Each UnicastAddress As UnicastIPAddressInformation In Properties.UnicastAddresses
                            If UnicastAddress.Address.AddressFamily = AddressFamily.InterNetwork Then
                                'IP-Adresse, Subnetzmaske und Broadcastadresse berechnen
                                Dim IPBytes() As Byte = UnicastAddress.Address.GetAddressBytes
                                Dim SMBytes() As Byte = UnicastAddress.IPv4Mask.GetAddressBytes
                                Dim Broadcast(3) As Byte
                                For Counter As Integer = 0 To 3
                                    Broadcast(Counter) = IPBytes(Counter) Or Not SMBytes(Counter)
                                Next Counter
                                'Client mit lokaler Adresse und Broadcastadresse anlegen
                                Try
                                    ' If binding fails, the address is skipped without a client,
                                    ' so Clients can be empty and searches then send nothing.
                                    Clients.Add(New ADClient With {.Address = UnicastAddress.Address, .Broadcast = New IPAddress(Broadcast), .Client = New UdpClient(New IPEndPoint(UnicastAddress.Address, Port)) With {.EnableBroadcast = True}})
                                Catch ex As System.Net.Sockets.SocketException
                                    'irgendwie geht das bei meinem Mac nicht (ist aber eh nur für den Win-Server)
                                End Try

                            End If
                        Next UnicastAddress
                    End If
                End If
            Next Adapter
            ' Receiving runs until Dispose sets Clients to Nothing.
            Worker = New Thread(AddressOf ReceiveWorker)
            Worker.Start()
        End Sub

        Friend Sub Dispose() Implements System.IDisposable.Dispose
            If Worker IsNot Nothing AndAlso Worker.ThreadState = ThreadState.Running Then Worker.Abort()
            Worker = Nothing
            If Clients IsNot Nothing Then
                For Each Entry As ADClient In Clients
                    Entry.Client.Close()
                    Entry.Client = Nothing
                Next Entry
                Clients.Clear()
            End If
            Clients = Nothing
        End Sub

        Friend Sub PerformSearch(ByVal Data() As Byte)
            Dim SendData() As Byte = CombineBytes(RequestPrefix, Data)
            For Each Entry As ADClient In Clients
                ' Peers listen on the same Port, so a broadcast on each subnet reaches every
                ' instance bound there.
                Entry.Client.Send(SendData, SendData.Length, New IPEndPoint(Entry.Broadcast, Port))
            Next Entry
        End Sub

        Private Sub ReceiveWorker()
            While Clients IsNot Nothing
                ' A bad datagram or a failing handler ends only this pass, not the worker.
                Try
                    For Each Entry As ADClient In Clients
                        If Entry.Client.Available > 0 Then

                            ' Receive overwrites this endpoint with the actual sender's address
                            ' and port, which is later used for the reply.
                            Dim Sender As New IPEndPoint(IPAddress.Any, Port)
                            Dim Data() As Byte = Entry.Client.Receive(Sender)

                            ' A broadcast is also delivered back to the sending socket, so
                            ' datagrams from this adapter's own address are dropped.
                            If Not Sender.Address.Equals(Entry.Address) Then
                                If CompareBytes(Data, RequestPrefix) Then
                                    Dim EventArguments As New RequestEventArgs(TrimBytes(RequestPrefix, Data), Sender)
                                    RaiseEvent RequestReceived(Me, EventArguments)
                                    ' A handler answers by setting Response. When it stays
                                    ' Nothing, no reply is sent. A reply is sent straight to the
                                    ' requester, not broadcast.
                                    If EventArguments.Response IsNot Nothing Then
                                        Entry.Client.Send(CombineBytes(ResponsePrefix, EventArguments.Response), ResponsePrefix.Length + EventArguments.Response.Length, Sender)
                                    End If
                                End If

                                If CompareBytes(Data, ResponsePrefix) Then
                                    RaiseEvent ResponseReceived(Me, New ResponseEventArgs(TrimBytes(ResponsePrefix, Data), Sender))
                                End If

                            End If
                        End If
                    Next Entry
                Catch

                End Try
                ' The sockets are polled through Available rather than with blocking reads, so
                ' this pause sets the receive latency to roughly 250 ms at most.
                Thread.Sleep(250)
            End While
        End Sub

        ''' <summary>
        ''' True when Data2 is a prefix of Data1, e.g. a 20-byte datagram starting with the 8
        ''' RequestPrefix bytes matches, while a 5-byte datagram never does.
        ''' </summary>
        Private Function CompareBytes(ByVal Data1() As Byte, ByVal Data2() As Byte) As Boolean
            If Data1.Length < Data2.Length Then Return False
            For Counter As Integer = 0 To Math.Min(Data1.Length, Data2.Length) - 1
                If Not Data1(Counter) = Data2(Counter) Then Return False
            Next Counter
            Return True
        End Function
        ''' <summary>
        ''' Concatenates Data1 then Data2 into a new array of their combined length.
        ''' </summary>
        Private Function CombineBytes(ByVal Data1() As Byte, ByVal Data2() As Byte) As Byte()
            Dim Total(Data1.Length + Data2.Length - 1) As Byte
            Array.Copy(Data1, 0, Total, 0, Data1.Length)
            Array.Copy(Data2, 0, Total, Data1.Length, Data2.Length)
            Return Total
        End Function
        ''' <summary>
        ''' Returns Data2 without its first Data1.Length bytes. It is only called after CompareBytes
        ''' confirmed the prefix, so the length is never negative. A datagram that is only the
        ''' prefix yields an empty array.
        ''' </summary>
        Private Function TrimBytes(ByVal Data1() As Byte, ByVal Data2() As Byte) As Byte()
            Dim Result(Data2.Length - Data1.Length - 1) As Byte
            Array.Copy(Data2, Data1.Length, Result, 0, Result.Length)
            Return Result
        End Function

    End Class

    Friend NotInheritable Class RequestEventArgs : Inherits EventArgs
        Friend ReadOnly Data() As Byte
        Friend ReadOnly Source As IPEndPoint
        ''' <summary>
        ''' Left as Nothing unless a RequestReceived handler assigns reply bytes. The handler must
        ''' not add the prefix itself.
        ''' </summary>
        Friend Response() As Byte = Nothing
        Friend Sub New(ByVal Data() As Byte, ByVal Source As IPEndPoint)
            Me.Data = Data
            Me.Source = Source
        End Sub
    End Class

    Friend NotInheritable Class ResponseEventArgs : Inherits EventArgs
        Friend ReadOnly Data() As Byte
        Friend ReadOnly Source As IPEndPoint
        Friend Sub New(ByVal Data() As Byte, ByVal Source As IPEndPoint)
            Me.Data = Data
            Me.Source = Source
        End Sub
    End Class

End Namespace
