Imports System.Collections.Concurrent
Imports System.Windows.Forms
Imports TelviZa
Imports TelviZa.Core.CC2540

''' <summary>
''' The CC2540 adapter layer fed with HCI event bytes as the adapter sends them, and the BLE chooser.
''' </summary>
Public Class BleTests
    ''' <summary>
    ''' The text form of the meter's address; MeterAddressBytes holds the same six bytes in reverse
    ''' order, as they travel in the events and commands.
    ''' </summary>
    Private Const MeterAddress As String = "12:34:56:78:9A:BC"
    Private Shared ReadOnly MeterAddressBytes As Byte() = {&HBC, &H9A, &H78, &H56, &H34, &H12}

    ''' <summary>
    ''' The adapter's serial line: the program writes the adapter's commands through App.Connection.
    ''' </summary>
    Private ReadOnly Port As New TestLine
    Private ReadOnly Hal As New halCC2540(0)
    ''' <summary>
    ''' What the adapter layer raised, in order.
    ''' </summary>
    Private ReadOnly Raised As New BlockingCollection(Of String)

    ''' <summary>
    ''' Each adapter event is turned into one line in Raised, so a test can wait for the events one
    ''' by one and compare them as text.
    ''' </summary>
    Public Sub New()
        AddHandler Hal.AddDiscoveredDeviceToList, Sub(s, d) Raised.Add("found " & d.Name & " " & d.Address)
        AddHandler Hal.eventScanDone, Sub(s, e) Raised.Add("scan done " & String.Join(" ", e.Data))
        AddHandler Hal.Connected, Sub(s, e) Raised.Add("connected")
        AddHandler Hal.eventRxData, Sub(s, e) Raised.Add("data " & Hex(e.Data))
        AddHandler Hal.Disconnected, Sub(s, e) Raised.Add("disconnected")
    End Sub

    ''' <summary>
    ''' Writes each byte as two upper-case hex digits separated by spaces, the form in which
    ''' Port.Sent and the data events are compared.
    ''' </summary>
    Private Shared Function Hex(ByVal Data As IEnumerable(Of Byte)) As String
        Return String.Join(" ", Data.Select(Function(b) b.ToString("X2")))
    End Function

    ''' <summary>
    ''' Builds a vendor-specific HCI event: packet type 4, event code 0xFF, a length covering the
    ''' two code bytes plus the parameters, then the code low byte first; for example,
    ''' Evt(&amp;H606, 0, &amp;H40, 0, 8) gives 04 FF 06 06 06 00 40 00 08.
    ''' </summary>
    Private Shared Function Evt(ByVal Code As Integer, ByVal ParamArray Params As Byte()) As Byte()
        Return New Byte() {4, &HFF, CByte(Params.Length + 2), CByte(Code And &HFF), CByte(Code >> 8)}.Concat(Params).ToArray
    End Function

    ''' <summary>
    ''' Event 0x600 with ten fixed bytes and 32 zeros; the layer answers it by writing its first
    ''' command.
    ''' </summary>
    Private Shared ReadOnly InitDone As Byte() = Evt(&H600, New Byte() {0, 1, 0, &H40, &HE8, &H54, &HC2, 27, 0, 4}.Concat(New Byte(31) {}).ToArray)
    ''' <summary>
    ''' The advertisement and the scan response are both event 0x60D for the meter's address; only
    ''' the scan response carries the ASCII name that the found event reports.
    ''' </summary>
    Private Shared ReadOnly Advertisement As Byte() = Evt(&H60D, New Byte() {0, 0, 0}.Concat(MeterAddressBytes).Concat(New Byte() {&HC4, 3, 2, 1, 6}).ToArray)
    Private Shared ReadOnly ScanResponse As Byte() = Evt(&H60D, New Byte() {0, 4, 0}.Concat(MeterAddressBytes).Concat(New Byte() {&HC4, 14, 13, 9}).Concat(Text.Encoding.ASCII.GetBytes("TelviZa 3442")).ToArray)
    ''' <summary>
    ''' Event 0x601 ending with the meter's address, which the layer reports as a finished scan
    ''' listing that address.
    ''' </summary>
    Private Shared ReadOnly DiscoveryDone As Byte() = Evt(&H601, New Byte() {0, 1, 0, 0}.Concat(MeterAddressBytes).ToArray)

    ''' <summary>
    ''' Pointing App.Connection at Port makes the layer's commands land in Port.Sent; the receive
    ''' loop runs on a background thread, so a loop left running cannot keep the test process alive.
    ''' </summary>
    Private Sub Start()
        App.Connection = Port
        Hal.thrdRxProc = New Threading.Thread(AddressOf Hal.ProcessRxProc) With {.IsBackground = True}
        Hal.thrdRxProc.Start()
    End Sub

    ''' <summary>
    ''' Ends the link, then clears App.Connection so that later tests do not write into this Port.
    ''' </summary>
    Private Sub [Stop]()
        Hal.TerminateBLEconn()
        App.Connection = Nothing
    End Sub

    ''' <summary>
    ''' Waits up to 5 s and returns Nothing on timeout, so a missing event fails the assertion
    ''' instead of hanging the test.
    ''' </summary>
    Private Shared Function [Next](ByVal Queue As BlockingCollection(Of String)) As String
        Dim Item As String = Nothing
        Queue.TryTake(Item, 5000)
        Return Item
    End Function

    <Fact>
    Public Sub AdapterDiscoversLinksAndPassesNotificationsUntilTheLinkEnds()
        Start()
        Try
            ' After the init event the layer writes an HCI command packet: type 1, opcode FE04 low
            ' byte first, and three parameter bytes.
            Hal.CmdBLE.EnQueueData(InitDone)
            Assert.Equal("01 04 FE 03 03 01 00", [Next](Port.Sent))

            ' The three events arrive as one chunk; a single found event comes out, carrying the
            ' name from the scan response, and then the end of the scan.
            Hal.CmdBLE.EnQueueData(Advertisement.Concat(ScanResponse).Concat(DiscoveryDone).ToArray)
            Assert.Equal("found TelviZa 3442 " & MeterAddress, [Next](Raised))
            Assert.Equal("scan done " & MeterAddress, [Next](Raised))

            ' The link command ends with the chosen address in reverse byte order.
            Hal.ChosenDeviceAddress = MeterAddress
            Hal.StartEstablishing()
            Assert.Equal("01 09 FE 09 00 00 00 BC 9A 78 56 34 12", [Next](Port.Sent))

            ' Event 0x605 for the meter's address carries the connection handle 0x0040, which
            ' appears in the next command.
            Hal.CmdBLE.EnQueueData(Evt(&H605, New Byte() {0, 0}.Concat(MeterAddressBytes).Concat(New Byte() {&H40, 0, 80, 0, 0, 0, 200, 0, 0}).ToArray))
            Assert.Equal("01 B2 FD 06 40 00 01 00 FF FF", [Next](Port.Sent))

            ' A readable characteristic, then the notifying one (value handle 0x25); 0x1A ends the procedure.
            Hal.CmdBLE.EnQueueData(Evt(&H509, 0, &H40, 0, 15, 7, &H21, 0, &H2, &H22, 0, &HF1, &HFF, &H24, 0, &H10, &H25, 0, &HF4, &HFF))
            Hal.CmdBLE.EnQueueData(Evt(&H509, &H1A, &H40, 0, 0))
            ' The write goes to handle 0x26, the one after the notifying value handle 0x25, with
            ' the value 01 00.
            Assert.Equal("01 92 FD 06 40 00 26 00 01 00", [Next](Port.Sent))
            Hal.CmdBLE.EnQueueData(Evt(&H513, 0, &H40, 0, 0))
            Assert.Equal("connected", [Next](Raised))

            ' A notification on 0x25 is passed on as data, while the one on 0x22 is not, since the
            ' next raised event is the disconnect from event 0x606.
            Hal.CmdBLE.EnQueueData(Evt(&H51B, 0, &H40, 0, 6, &H25, 0, &HD5, &HF0, 0, 0))
            Hal.CmdBLE.EnQueueData(Evt(&H51B, 0, &H40, 0, 4, &H22, 0, 1, 2))
            Hal.CmdBLE.EnQueueData(Evt(&H606, 0, &H40, 0, &H8))
            Assert.Equal("data D5 F0 00 00", [Next](Raised))
            Assert.Equal("disconnected", [Next](Raised))
        Finally
            [Stop]()
        End Try
    End Sub

    ''' <summary>
    ''' Events arrive in chunks of any size, between junk, a standard HCI event and ACL data.
    ''' </summary>
    <Theory>
    <InlineData(1)>
    <InlineData(5)>
    <InlineData(100)>
    Public Sub EventsAreReassembledAcrossChunks(ByVal ChunkSize As Integer)
        ' Two junk bytes, a standard HCI event (type 4, code 0x0E) and ACL data (type 2, handle
        ' 0x0040, two bytes) come first; with a chunk size of 100, Take hands over whatever is
        ' left.
        Dim Stream As Byte() = New Byte() {0, &H7F, 4, &HE, 4, 1, 0, &HFE, 0, 2, &H40, 0, 2, 0, &HAA, &HBB}.Concat(Advertisement).Concat(ScanResponse).ToArray
        Start()
        Try
            For i As Integer = 0 To Stream.Length - 1 Step ChunkSize
                Hal.CmdBLE.EnQueueData(Stream.Skip(i).Take(ChunkSize).ToArray)
            Next
            Assert.Equal("found TelviZa 3442 " & MeterAddress, [Next](Raised))
        Finally
            [Stop]()
        End Try
    End Sub

    ''' <summary>
    ''' A link asked for while the adapter scans cancels the scan and goes out when it ends; ending
    ''' the connection then cancels the pending link.
    ''' </summary>
    <Fact>
    Public Sub LinkRequestedWhileScanningWaitsForTheScanAndCanBeCancelled()
        Start()
        Try
            ' No discovery-done event follows, so the scan is still running when the link is asked
            ' for.
            Hal.CmdBLE.EnQueueData(InitDone.Concat(Advertisement).Concat(ScanResponse).ToArray)
            Assert.Equal("01 04 FE 03 03 01 00", [Next](Port.Sent))
            Assert.StartsWith("found", [Next](Raised))

            Hal.ChosenDeviceAddress = MeterAddress
            Hal.StartEstablishing()
            ' The link request first sends 01 05 FE 00, and the link command goes out only once
            ' DiscoveryDone ends the scan.
            Assert.Equal("01 05 FE 00", [Next](Port.Sent))
            Hal.CmdBLE.EnQueueData(DiscoveryDone)
            Assert.Equal("01 09 FE 09 00 00 00 BC 9A 78 56 34 12", [Next](Port.Sent))

            ' Ending the connection while the link is still pending sends this cancel command.
            Hal.TerminateBLEconn()
            Assert.Equal("01 0A FE 03 FE FF 13", [Next](Port.Sent))
        Finally
            [Stop]()
        End Try
    End Sub

    <Fact>
    Public Sub FirstDiscoveredDeviceReplacesTheScanningRow()
        Program.Start()
        Using Dialog As New UI.DiscoverDialog()
            ' Adding the first device leaves exactly one row in the list, so the scanning row is
            ' gone.
            Dialog.AddToList(New KeyValuePair(Of String, String)("TelviZa 3442", MeterAddress))
            Dim List As ListView = DirectCast(Program.Member(Dialog, "Devices"), ListView)
            Assert.Equal({"TelviZa 3442 " & MeterAddress}, List.Items.Cast(Of ListViewItem)().Select(Function(x) x.Text & " " & x.SubItems(1).Text))
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickOnAChooserRowActsAsConnect()
        Program.Start()
        Dim Devices As New List(Of App.DiscoveredDeviceDescription) From {New App.DiscoveredDeviceDescription With {.Number = 0, .Name = "TelviZa 3442", .Address = MeterAddress}}
        Using Form As New UI.MainForm(), Chooser As New UI.DiscoveredBleDevicesDialog(Form, Devices)
            Chooser.Show()
            Program.Call(Chooser, "OnDeviceAddedToList", Nothing, EventArgs.Empty)
            Dim List As ListView = DirectCast(Program.Member(Chooser, "lV"), ListView)
            ' The first row is selected before the double-click, so the dialog takes that row as
            ' its chosen device.
            List.Items(0).Selected = True
            Program.Call(List, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 20, 5, 0))
            Assert.Equal(DialogResult.OK, Chooser.DialogResult)
            Assert.Equal(MeterAddress, Chooser.SelectedDevice.Address)
        End Using
    End Sub

    ''' <summary>
    ''' Closing the chooser with Connect leaves the connection to the chosen device; closing it
    ''' without a choice aborts the connection.
    ''' </summary>
    <Theory>
    <InlineData(DialogResult.OK, True)>
    <InlineData(DialogResult.Cancel, False)>
    Public Sub ClosingTheChooserAbortsOnlyWithoutAChoice(ByVal Result As DialogResult, ByVal Kept As Boolean)
        Program.Start()
        Using Form As New UI.MainForm(), Chooser As New UI.DiscoveredBleDevicesDialog(Form, New List(Of App.DiscoveredDeviceDescription))
            ' Reading Handle creates the window handle of the main form.
            Assert.NotEqual(IntPtr.Zero, Form.Handle)
            Dim Ble As New Connection.BLE(Form)
            Form.BleConnection = Ble
            App.Connection = Ble
            Try
                Chooser.DialogResult = Result
                ' The close handler is called directly with the result set on the chooser; with
                ' OK, App.Connection still refers to Ble, and with Cancel it no longer does.
                Program.Call(Form, "OnBleChooserClosed", Chooser, EventArgs.Empty)
                Assert.Equal(Kept, App.Connection Is Ble)
            Finally
                ' Disposes Ble and clears App.Connection in every case, so no connection is
                ' carried into later tests.
                Ble.Dispose()
                App.Connection = Nothing
            End Try
        End Using
    End Sub
End Class
