Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports TelviZa
Imports TelviZa.Devices

''' <summary>
''' The Function menu's jobs: the 4075's remote function select, settings and logging over its
''' command lines, its reading lines, and the 8005's data logger download.
''' </summary>
Public Class DeviceFunctionTests
    Inherits AppState

    <Fact>
    Public Sub RemoteFunctionItemSwitchesTheMeterAndItsReadingsAreLogged()
        Program.Start()
        Dim Dev As New TelviZa_4075(New Byte() {})
        App.SelectedDevice = Dev
        Using Meter As New UdpMeter(), Form As New UI.MainForm()
            Assert.NotEqual(IntPtr.Zero, Form.Handle)
            Program.Call(Form, "ConnectDevice", "UDP://127.0.0.1:" & UdpMeter.Port)
            Assert.Equal("READ:GOON", Meter.NextCommand())

            DirectCast(Program.Member(Dev, "MenuRCMeasTempK"), MenuItem).PerformClick()
            Assert.Equal("CONF:TCK", Meter.NextCommand())
            ' Opening the remote control menu asks the meter's function and checks its item.
            Meter.Replies("CONFIG?") = "Thermocouple K type"
            Program.Call(DirectCast(Program.Member(Form, "MenuFunction"), MenuItem).MenuItems(0), "OnPopup", EventArgs.Empty)
            Assert.Equal("CONFIG?", Meter.NextCommand())
            Assert.True(DirectCast(Program.Member(Dev, "MenuRCMeasTempK"), MenuItem).Checked)
            Meter.Send("+23.4 CEL TCK")
            Meter.Send("+23.5 CEL TCK")
            Assert.True(Program.WaitFor(Function() App.Data.Count > 0 AndAlso App.Data(App.Data.Count - 1).UnitValue = 23.5))
            Assert.Equal("°C", App.Data(App.Data.Count - 1).Unit)

            Program.Click(Form, "MenuConnectionDisConnect")
            Assert.Null(App.Connection)
            ' Not connected, an item shows the connect message.
            Assert.Equal(1, Program.Answer(Sub() DirectCast(Program.Member(Dev, "MenuRCMeasTempK"), MenuItem).PerformClick()))
        End Using
    End Sub

    ''' <summary>
    ''' A serial 4075 that does not answer is asked its identity once, and refused after one
    ''' message.
    ''' </summary>
    <Fact>
    Public Sub SilentMeterIsAskedItsIdentityOnceAndRefused()
        Program.Start()
        Dim Dev As New TelviZa_4075(New Byte() {})
        Dim Line As New TestLine()
        App.Connection = Line
        Try
            Dim Valid As Boolean = True
            Assert.Equal(1, Answer(Sub() Valid = Dev.ValidateDevice()))
            Assert.False(Valid)
            Assert.Equal({"2A 49 44 4E 3F 0D 0A"}, Line.Sent.ToArray())
        Finally
            App.Connection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The settings dialog's reads and writes (the program opens it over serial only; the command
    ''' lines are the same on the loopback UDP line used here).
    ''' </summary>
    <Fact>
    Public Sub SettingsDialogReadsAndWritesIdClockUnitIpAndMac()
        Program.Start()
        Using Meter As New UdpMeter()
            Dim Dev As TelviZa_4075 = Meter.Connect()
            Meter.Replies("*IDN?") = "TELVIZA PRUEF-UND,TelviZa 4075,40750001,1.00"
            Meter.Replies("IP?") = "IP:192.168.1.25"
            Meter.Replies("MAC?") = "MAC:00:1A:2B:3C:4D:5E"
            Meter.Replies("TIME?") = "SYSTIME:2024-06-15 12:30"
            Meter.Replies("UNIT?") = "TEMP UNIT=CEL"
            Meter.Replies("TIME:SET") = "TIME SET OK"
            Using Dialog As New UI.P4075SettingsDialog()
                Program.Call(Dialog, "P4075SettingsDialog_Load", Dialog, EventArgs.Empty)
                Assert.Equal({"*IDN?", "IP?", "MAC?", "TIME?", "UNIT?"}, Meter.NextCommands(5))
                Assert.Equal("TelviZa Prüf- und Messtechnik GmbH", TextOf(Dialog, "txtManufacturer"))
                Assert.Equal("TelviZa 4075|40750001|1.00", TextOf(Dialog, "txtModel") & "|" & TextOf(Dialog, "txtSerial") & "|" & TextOf(Dialog, "txtVersion"))
                Assert.Equal(New Date(2024, 6, 15, 12, 30, 0).ToString(App.L("DateTimeFormat"), App.SCul), TextOf(Dialog, "txtClock"))
                Assert.Equal("192.168.1.25|00:1A:2B:3C:4D:5E", TextOf(Dialog, "txtIP") & "|" & TextOf(Dialog, "txtMAC"))
                Assert.Equal(0, DirectCast(Program.Member(Dialog, "cboDegree"), ComboBox).SelectedIndex)

                Dev.Time = New Date(2024, 6, 15, 13, 45, 10)
                Assert.Equal("TIME:SET 2024-06-15-13-45", Meter.NextCommand())
                ' An empty octet in the reply reads as 0.
                Meter.Replies("IP?") = "IP:192.168..25"
                Assert.Equal(IPAddress.Parse("192.168.0.25"), Dev.IpAddress)
                Assert.Equal("IP?", Meter.NextCommand())

                DirectCast(Program.Member(Dialog, "txtIP"), TextBox).Text = "192.168.1.77"
                DirectCast(Program.Member(Dialog, "txtMAC"), TextBox).Text = "00:1A:2B:3C:4D:77"
                DirectCast(Program.Member(Dialog, "cboDegree"), ComboBox).SelectedIndex = 1
                Program.Call(Dialog, "OnOk")
                Assert.Equal({"MAC?", "IP?", "UNIT?", "MAC:SET 00.1A.2B.3C.4D.77", "IP:SET 192.168.1.77", "UNIT:F"}, Meter.NextCommands(6))
                Assert.False(App.Connection.IsConnected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LoggingIsSetStartedAndStoppedWithTheMetersAcknowledgements()
        Program.Start()
        Using Meter As New UdpMeter()
            Dim Dev As TelviZa_4075 = Meter.Connect()
            Meter.Replies("MMEM:USB") = "USBdisk Logger set OK"
            Meter.Replies("MMEM:START") = "Logger Start"
            Meter.Replies("MEM:STOP") = "Logger Stop"
            Dev.LoggingConfig = New TelviZa_4075.LogInfo With {.Target = TelviZa_4075.LoggingTarget.ExternalUSB, .Samples = 31424, .Interval = 5}
            Dev.StartLog(False)
            Dev.StopLog(True)
            Assert.Equal({"MMEM:USB 31424,5", "MMEM:START", "MEM:STOP"}, Meter.NextCommands(3))

            Meter.Replies("MEM:START") = "Logger Stop"
            Assert.Throws(Of UnknownDataException)(Sub() Dev.StartLog(True))
        End Using
    End Sub

    ''' <summary>
    ''' Chunks as they arrive ("|" splits them, "\n" is the CRLF that ends a line), decoded by
    ''' PreProcessData and the frame constructor as a connection does, with the AC/DC flag: the
    ''' first reading of the last chunk. The 4075's sample lines and its rejected line are in
    ''' SerialDeviceTests.
    ''' </summary>
    <Theory>
    <InlineData("+1.23|45 V DC\n", "1.2345 V DC")>
    <InlineData("+1.2345 V DC\n+1.2346 V DC\n", "1.2345 V DC")>
    <InlineData("IP:192.168.1.25\n+1.2345 V DC\n", "1.2345 V DC")>
    <InlineData("M +230.01 V AC\n|S +5|0.00 Hz\n", "230.01 V AC / 50 Hz")>
    <InlineData("M +230.01 V AC\nS +50.00 Hz\n+1.23|45 V DC\n", "1.2345 V DC")>
    <InlineData("+4700 pF CAP\n", "4.7 nF")>
    <InlineData("+74.1 FER TCK\n", "74.1 °F")>
    <InlineData("+0.5123 V\n", "0.5123 V")>
    Public Sub ReadingLinesDecode(ByVal Chunks As String, ByVal Expected As String)
        Program.Start()
        Dim Dev As New TelviZa_4075(New Byte() {})
        Dim Frame As Byte() = Nothing
        For Each Chunk As String In Chunks.Replace("\n", vbCrLf).Split("|"c)
            Frame = Dev.PreProcessData(System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(Chunk))
        Next
        Dim Reading As New TelviZa_4075(Frame)
        Dim P As SampleData = Reading.Primary
        Dim Shown As String = String.Format(App.ICul, "{0} {1}{2}{3}", Math.Round(P.Value, 6), If(P.Range, "").Trim(), P.Unit, If(Reading.AC, " AC", If(Reading.DC, " DC", "")))
        If Reading.Secondary.IsSet Then Shown &= String.Format(App.ICul, " / {0} {1}", Reading.Secondary.Value, Reading.Secondary.Unit)
        Assert.Equal(Expected, Shown)
    End Sub

    ''' <summary>
    ''' The 8005 chosen after the Simulator ran: its menu is built and a live reading decodes with
    ''' another model's last frame. Then the download as the serial line delivers it: BB alone, a
    ''' dBC record, DD. The samples reach the log with their logged times (here ahead of the
    ''' computer's clock), a repeat and the first sample after the unit change included, and the
    ''' device asks to disconnect.
    ''' </summary>
    <Fact>
    Public Sub LoggerDownloadBecomesReadingsWithTheirTimes()
        Program.Start()
        Dim Dev As New TelviZa_8005(New Byte() {})
        App.SelectedDevice = Dev
        App.LastFrame = New Simulator(New Byte() {})
        Using Form As New UI.MainForm()
            Assert.Equal("None", New TelviZa_8005({&HA5, &H1B, &H6, &H54, 0, 0, 0, 0, 0}).AdditionalData("Speed"))
            Assert.NotEqual(IntPtr.Zero, Form.Handle)
            Dim Line As New TestLine(Form)
            AddHandler Line.Connected, Sub(s, e) Program.Call(Form, "Connection_Connected", s, e)
            AddHandler Line.DataReceived, Sub(s, e) Program.Call(Form, "Connection_DataReceived", s, e)
            App.Connection = Line
            Line.Connect("")
            App.LastUnit = "dBA"

            Assert.Null(Dev.PreProcessData({&HBB}))
            Assert.True(Dev.IsDownloading)
            ' dBC, 2099-06-15 21:45:30 (hour byte: 12 + 9), every 5 s: 81.2, 80.0, 80.0, 79.5
            Dev.DownloadBuffer.Fill({&HCC, &H99, &H6, &H15, &H29, &H45, &H30, 5, &HAC, &H8, &H12, &H8, &H0, &H8, &H0, &H7, &H95})
            Dev.DownloadBuffer.Fill({&HDD})

            Dim Start As New Date(2099, 6, 15, 21, 45, 30)
            Assert.Equal({"81.2 dBC " & Start.AddSeconds(5).ToString("s"), "80 dBC " & Start.AddSeconds(10).ToString("s"),
                          "80 dBC " & Start.AddSeconds(15).ToString("s"), "79.5 dBC " & Start.AddSeconds(20).ToString("s")},
                         App.Data.Items.Select(Function(E) String.Format(App.ICul, "{0} {1} {2:s}", E.Value, E.Unit, E.DateTime)).ToArray())
            Assert.Null(App.Connection)
            Assert.False(Dev.IsDownloading)
        End Using
    End Sub

    ''' <summary>
    ''' The logger menu's warning: Yes starts polling the meter; when that times out the menus come
    ''' back, and No on the next click starts nothing.
    ''' </summary>
    <Fact>
    Public Sub LoggerMenuPollsOnlyAfterYes()
        Program.Start()
        Dim Dev As New TelviZa_8005(New Byte() {})
        App.SelectedDevice = Dev
        App.Connection = New TestLine()
        Dim Locks As New List(Of Boolean)
        AddHandler Dev.RequestGuiLockEvent, Sub(Lock) Locks.Add(Lock)
        Try
            Dim Menu As MenuItem = DirectCast(Program.Member(Dev, "InternalDeviceDataLoggerMenu"), MenuItem)
            Dim Polling As Timers.Timer = DirectCast(Program.Member(Dev, "ResponseTimer"), Timers.Timer)
            Assert.Equal(1, Program.Answer(Sub() Menu.PerformClick(), Sub(Box) Box.DialogResult = DialogResult.Yes))
            Assert.True(Polling.Enabled)
            ' The last tick of the 5 s, with its message.
            Polling.Stop()
            Threading.Thread.Sleep(200)
            GetType(TelviZa_8005).GetField("ResponseTimerTimeOutCount", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Dev, 1)
            Assert.Equal(1, Program.Answer(Sub() Program.Call(Dev, "ResponseTimer_Elapsed", Nothing, Nothing)))
            Assert.Equal({True, False}, Locks)
            Assert.Equal(1, Program.Answer(Sub() Menu.PerformClick(), Sub(Box) Box.DialogResult = DialogResult.No))
            Assert.False(Polling.Enabled)
        Finally
            DirectCast(Program.Member(Dev, "ResponseTimer"), Timers.Timer).Stop()
            App.Connection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Records are cut whole from between stray bytes before them and after DD.
    ''' </summary>
    <Fact>
    Public Sub LoggerRecordsAreCutWholeFromTheBuffer()
        Dim Dev As New TelviZa_8005(New Byte() {})
        Dim DBA As Byte() = {&HAA, &H24, &H6, &H15, &H12, &H30, &H0, 2, &HAC, &H6, &H54, &H6, &H61}
        Dim DBC As Byte() = {&HCC, &H24, &H6, &H15, &H13, &H0, &H0, 2, &HAC, &H8, &H12}
        Dev.DownloadBuffer.AddRange({&HA5, &H1B, &HA5})
        Dev.DownloadBuffer.AddRange(DBA)
        Dev.DownloadBuffer.AddRange(DBC)
        Dev.DownloadBuffer.AddRange({&HDD, &HA5, &H1B, &HA5, &H2})
        Dim Records = DirectCast(Program.Call(Dev, "ChopDownloadBufferIntoMessages"), List(Of Byte()))
        Assert.Equal({DBA, DBC}, Records)
        Assert.Empty(Dev.DownloadBuffer)
    End Sub

    Private Shared Function TextOf(ByVal Dialog As Form, ByVal Name As String) As String
        Return DirectCast(Program.Member(Dialog, Name), TextBox).Text
    End Function

    ''' <summary>
    ''' The meter's end of a loopback UDP line to the program's UdpNet: bound to 127.0.0.1:Port
    ''' beside the program's socket and connected to it, so it gets the program's commands; it
    ''' answers those in Replies from a socket on another port. Disposing it ends the program's
    ''' connection.
    ''' </summary>
    Private NotInheritable Class UdpMeter
        Implements IDisposable

        Friend Const Port As Integer = 47075
        Friend ReadOnly Replies As New Concurrent.ConcurrentDictionary(Of String, String)
        Private ReadOnly Commands As New Concurrent.BlockingCollection(Of String)
        Private ReadOnly Listener As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Private ReadOnly Sender As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Private ReadOnly Peer As New IPEndPoint(IPAddress.Loopback, Port)
        Private ReadOnly Host As New Form()

        Friend Sub New()
            Listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            Listener.Bind(Peer)
            Listener.Connect(Peer)
            Dim Reader As New Threading.Thread(AddressOf Listen)
            Reader.IsBackground = True
            Reader.Start()
        End Sub

        ''' <summary>
        ''' Selects a 4075 and connects the program to this meter over UdpNet.
        ''' </summary>
        Friend Function Connect() As TelviZa_4075
            Dim Dev As New TelviZa_4075(New Byte() {})
            App.SelectedDevice = Dev
            App.Connection = New TelviZa.Connection.UdpNet(Host)
            App.Connection.Connect("UDP://127.0.0.1:" & Port)
            Assert.Equal("READ:GOON", NextCommand())
            Return Dev
        End Function

        Private Sub Listen()
            Dim Buffer(1499) As Byte
            Try
                Do
                    Dim Command As String = System.Text.Encoding.ASCII.GetString(Buffer, 0, Listener.Receive(Buffer)).Trim()
                    Commands.Add(Command)
                    Dim Reply As String = Nothing
                    If Replies.TryGetValue(Command.Split(" "c)(0), Reply) Then Send(Reply)
                Loop
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            End Try
        End Sub

        Friend Sub Send(ByVal Line As String)
            Dim Data As Byte() = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(Line & vbCrLf)
            Sender.Send(Data, Data.Length, Peer)
        End Sub

        Friend Function NextCommand() As String
            Dim Command As String = Nothing
            Commands.TryTake(Command, 5000)
            Return Command
        End Function

        Friend Function NextCommands(ByVal Count As Integer) As String()
            Return Enumerable.Range(0, Count).Select(Function(i) NextCommand()).ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If App.Connection IsNot Nothing Then App.Connection.Dispose()
            App.Connection = Nothing
            Listener.Close()
            Sender.Close()
            Host.Dispose()
        End Sub
    End Class
End Class
