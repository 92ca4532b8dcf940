Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports TelviZa

''' <summary>
''' Data server and network client in one process over loopback (run inside a loopback-only
''' namespace: the server's discovery binds every other address).
''' </summary>
Public Class NetworkTests
    Inherits AppState

    Private Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Return Port
    End Function

    <Theory>
    <InlineData(3)>
    <InlineData(0)>
    Public Sub ClientGetsTheStoredLogThenTheServersReadings(ByVal Stored As Integer)
        Program.Start()
        App.SelectedDevice = New Devices.Simulator(New Byte() {})
        Dim Served As New Core.DataStore()
        For Counter As Integer = 1 To Stored
            Served.AddEntry(New Devices.Simulator(New Byte() {}))
        Next Counter
        App.Data = Served
        App.LastFrame = New Devices.Simulator(New Byte() {})
        App.LastUnit = "V"
        Dim Port As Integer = FreePort()
        Using Server As New Network.Server("127.0.0.1", Port), Form As New UI.MainForm()
            Assert.NotEqual(IntPtr.Zero, Form.Handle)
            Program.Call(Form, "ConnectNetwork", "127.0.0.1:" & Port)
            Assert.IsType(Of Connection.Network)(App.Connection)
            ' The first packet's frame lands in the old store just before the copy replaces it.
            Assert.True(Program.WaitFor(Function() App.Data IsNot Served AndAlso App.Data.Count = Stored, 5))
            Assert.Equal(Served.Items.Take(Stored).Select(Function(x) x.UnitValue), App.Data.Items.Select(Function(x) x.UnitValue))
            Assert.Equal(1, Server.ClientCount)

            Server.SendUpdate()
            Server.SendUpdate()
            Assert.True(Program.WaitFor(Function() App.Data.Count = Stored + 2, 5))
            Assert.Equal(Stored + 2, DirectCast(Program.Member(Form, "lvLog"), ListView).Items.Count)

            ' Disconnecting here is no interrupted link: no message box opens.
            Dim Forms As Integer = Application.OpenForms.Count
            Program.Click(Form, "MenuConnectionDisConnect")
            Assert.Null(App.Connection)
            Assert.False(Program.WaitFor(Function() Application.OpenForms.Count > Forms, 0.5))
        End Using
    End Sub

    ''' <summary>
    ''' The discovery reply, and the prefix check that a datagram passes before it is answered:
    ''' one shorter than the prefix is no request.
    ''' </summary>
    <Fact>
    Public Sub DiscoveryReplyNamesPortMachineAndDeviceAlsoForALinkWithoutDeviceName()
        Program.Start()
        Dim Port As Integer = FreePort()
        Using Form As New Form(), Link As New Connection.Serial(Form), Server As New Network.Server("127.0.0.1", Port)
            App.Connection = Link
            Try
                Dim Request As New Network.RequestEventArgs(New Byte() {}, New IPEndPoint(IPAddress.Loopback, 3775))
                Program.Call(Server, "AD_RequestReceived", Server, Request)
                Using Reader As New BinaryReader(New MemoryStream(Request.Response), Text.Encoding.ASCII)
                    Assert.Equal(Port, Reader.ReadInt32())
                    Assert.Equal(Environment.MachineName, Reader.ReadString())
                    Assert.Equal("", Reader.ReadString())
                End Using
                Dim AD As Object = Program.Member(Server, "AD")
                Assert.False(CBool(Program.Call(AD, "CompareBytes", New Byte() {152, 68}, Program.Member(AD, "RequestPrefix"))))
            Finally
                App.Connection = Nothing
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A viewer that leaves at once makes the server's first write fail (its stored log is larger
    ''' than what the socket takes); the next viewer is still served.
    ''' </summary>
    <Fact>
    Public Sub ServerServesTheNextViewerAfterOneLeavesAtOnce()
        Program.Start()
        App.SelectedDevice = New Devices.Simulator(New Byte() {})
        For Counter As Integer = 1 To 5000
            App.Data.AddEntry(New Devices.Simulator(New Byte() {}))
        Next Counter
        Dim Port As Integer = FreePort()
        Using Server As New Network.Server("127.0.0.1", Port)
            Using Gone As New TcpClient("127.0.0.1", Port)
                Gone.LingerState = New LingerOption(True, 0)
            End Using
            Using Viewer As New TcpClient("127.0.0.1", Port)
                Viewer.ReceiveTimeout = 5000
                Assert.Equal(137, Viewer.GetStream().ReadByte())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A discovery reply as the server's (port, machine, device), and one too short for it.
    ''' </summary>
    Private Shared Function Replies(ByVal Port As Integer, ByVal Name As String, ByVal Address As String) As Network.ResponseEventArgs()
        Using Stream As New MemoryStream(), Writer As New BinaryWriter(Stream, Text.Encoding.ASCII)
            Writer.Write(Port)
            Writer.Write(Name)
            Writer.Write("TelviZa 4075")
            Writer.Flush()
            Return {New Network.ResponseEventArgs(New Byte() {4, 0}, New IPEndPoint(IPAddress.Loopback, 3775)),
                    New Network.ResponseEventArgs(Stream.ToArray(), New IPEndPoint(IPAddress.Parse(Address), 3775))}
        End Using
    End Function

    ''' <summary>
    ''' The short reply adds no entry; selecting the server's entry fills its address and port, also
    ''' with parentheses in its name or from an IPv6 address.
    ''' </summary>
    <Theory>
    <InlineData("Lab (2)", "192.168.1.5")>
    <InlineData("Lab", "fe80::1")>
    Public Sub DiscoveredServerGivesItsAddressAndPort(ByVal Name As String, ByVal Address As String)
        Program.Start()
        Using Dialog As New UI.ConnectServerDialog()
            Dialog.Show()
            For Each Reply As Network.ResponseEventArgs In Replies(4000, Name, Address)
                Program.Call(Dialog, "AD_ResponseReceived", Nothing, Reply)
            Next
            DirectCast(Program.Member(Dialog, "lvAD"), ListView).Items.Cast(Of ListViewItem)().Single().Selected = True
            Assert.Equal(Address, Dialog.HostOrIP)
            Assert.Equal(4000, Dialog.Port)
        End Using
    End Sub

    ''' <summary>
    ''' The shortcut dialog up to its Save: a 3440 BT4 (a 3440 BT3 kind) offers the serial ports, and
    ''' a discovered instance connects by its address and port.
    ''' </summary>
    <Fact>
    Public Sub ShortcutOffersTheBt4sPortsAndADiscoveredInstancesAddress()
        Program.Start()
        Using Dialog As New UI.ShortcutDialog()
            Dim Device As ComboBox = DirectCast(Program.Member(Dialog, "cboDevice"), ComboBox)
            Dim Connect As ComboBox = DirectCast(Program.Member(Dialog, "cboConnect"), ComboBox)
            Try
                Device.SelectedItem = "TelviZa 3440 BT4"
                Assert.Equal(1 + Connection.Serial.ComPorts(False).Count, Connect.Items.Count)

                Device.SelectedIndex = 0
                For Each Reply As Network.ResponseEventArgs In Replies(3775, "Lab", "192.168.1.5")
                    Program.Call(Dialog, "AD_ResponseReceived", Nothing, Reply)
                Next
                Connect.SelectedIndex = 0
                Assert.Equal("/netclient 192.168.1.5:3775 /connect", DirectCast(Program.Member(Dialog, "txtArguments"), TextBox).Text)
            Finally
                Program.Call(Dialog, "Me_FormClosing", Dialog, New FormClosingEventArgs(CloseReason.UserClosing, False))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MissingSequenceNumbersAreReportedAsLostPackets()
        Program.Start()
        App.SelectedDevice = New Devices.Simulator(New Byte() {})
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Using Form As New Form(), Link As New Connection.Network(Form)
                Assert.NotEqual(IntPtr.Zero, Form.Handle)
                Dim Frames As Integer = 0
                Dim Lost As New List(Of Integer)
                AddHandler Link.DataReceived, Sub(s, e) Frames += 1
                AddHandler Link.PacketLost, Sub(s, e) Lost.Add(e.Missing)
                Link.Connect("127.0.0.1:" & DirectCast(Listener.LocalEndpoint, IPEndPoint).Port)

                Using Peer As TcpClient = Listener.AcceptTcpClient(), Writer As New BinaryWriter(Peer.GetStream())
                    For Each Sequence As Integer In {0, 1, 4, 5}
                        Dim Pkt As New Network.Packet()
                        Pkt.Version = 1
                        Pkt.ContainsFrame = True
                        Pkt.Frame = New Devices.Simulator(New Byte() {})
                        Pkt.SequenceNr = Sequence
                        Pkt.Write(Writer)
                    Next Sequence
                    Writer.Flush()
                    Assert.True(Program.WaitFor(Function() Frames = 4, 5))
                    Assert.Equal({2}, Lost)
                    ' Closed before the peer, or its reader would report an interrupted link.
                    Link.Dispose()
                End Using
            End Using
        Finally
            Listener.Stop()
        End Try
    End Sub
End Class
