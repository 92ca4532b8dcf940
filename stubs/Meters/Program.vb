' Stand-in for the TelviZa 4075 and 8005 meters (the devices themselves): plays one of them on the
' device end of a serial line (e.g. /tmp/ttyDEV5 from virtual-port.sh) or, for the 4075, on UDP.
'   mono Meters.exe 4075 /tmp/ttyDEV5
'   mono Meters.exe 4075 udp:1200
'   mono Meters.exe 8005 /tmp/ttyDEV6 [UNIT START INTERVAL SAMPLES]...
'   e.g. 8005 /tmp/ttyDEV6 dBA 2024-06-15T12:30:00 2 65.4,66.1,70.3 dBC 2024-06-15T13:00:00 5 81.2,80.0
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module Program
    Function Main(ByVal Args As String()) As Integer
        If Args.Length < 2 OrElse (Args(0) <> "4075" AndAlso Args(0) <> "8005") Then
            Console.Error.WriteLine("usage: Meters 4075 PORT|udp:NUMBER | Meters 8005 PORT [UNIT START INTERVAL SAMPLES]...")
            Return 2
        End If
        Dim Link As Link
        If Args(1).StartsWith("udp:") Then
            Link = New UdpLink(CInt(Args(1).Substring(4)))
        Else
            Link = New SerialLink(Args(1))
        End If
        If Args(0) = "4075" Then
            Call New Meter4075(Link).Run()
        Else
            Call New Meter8005(Link, Args.Skip(2).ToArray()).Run()
        End If
        Return 0
    End Function
End Module

''' <summary>
''' The meter's side of the line. Receive blocks until bytes arrive; Send writes one chunk and
''' keeps the line quiet for a moment, so the program reads each chunk on its own.
''' </summary>
MustInherit Class Link
    MustOverride Function Receive() As Byte()
    Protected MustOverride Sub Write(ByVal Data As Byte())

    Sub Send(ByVal Data As Byte())
        SyncLock Me
            Write(Data)
            Threading.Thread.Sleep(30)
        End SyncLock
    End Sub
End Class

Class SerialLink : Inherits Link
    Private ReadOnly Input, Output As FileStream

    Sub New(ByVal Path As String)
        Input = New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Output = New FileStream(Path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
    End Sub

    Overrides Function Receive() As Byte()
        Dim Buffer(255) As Byte
        Return Buffer.Take(Input.Read(Buffer, 0, Buffer.Length)).ToArray()
    End Function

    Protected Overrides Sub Write(ByVal Data As Byte())
        Output.Write(Data, 0, Data.Length)
        Output.Flush()
    End Sub
End Class

''' <summary>
''' The program binds the local port equal to the remote port (on every address) and sends to
''' 127.0.0.1:port. This end binds 127.0.0.1:port beside it (both set SO_REUSEADDR) and connects
''' to that same address, so the kernel hands it the program's datagrams; it answers from a second
''' socket on another port, whose datagrams only the program's socket accepts.
''' </summary>
Class UdpLink : Inherits Link
    Private ReadOnly Listener As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
    Private ReadOnly Sender As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Private ReadOnly Peer As IPEndPoint

    Sub New(ByVal Port As Integer)
        Peer = New IPEndPoint(IPAddress.Loopback, Port)
        Listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Listener.Bind(Peer)
        Listener.Connect(Peer)
    End Sub

    Overrides Function Receive() As Byte()
        Dim Buffer(1499) As Byte
        Return Buffer.Take(Listener.Receive(Buffer)).ToArray()
    End Function

    Protected Overrides Sub Write(ByVal Data As Byte())
        Sender.Send(Data, Data.Length, Peer)
    End Sub
End Class
