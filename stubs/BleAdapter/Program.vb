' A stand-in for a CC2540 radio adapter (vendor-specific HCI of the CC254x network-processor firmware)
' with one BLE meter in range. It serves the device side of a serial line, answers the commands of the
' program's adapter layer, advertises the meter under the given name, offers one notifying
' characteristic and, once 01 00 is written to its client configuration, sends the meter frames of the
' given file (hex lines) as notifications of at most 20 bytes, over and over.
' Usage: mono BleAdapter.exe DEVICE-PATH "METER NAME" FRAMES-FILE
Imports System.IO
Imports System.Threading

Module Program
    ''' <summary>
    ''' Addresses least significant byte first: the meter shows as 12:34:56:78:9A:BC.
    ''' </summary>
    Private ReadOnly MeterAddress As Byte() = {&HBC, &H9A, &H78, &H56, &H34, &H12}
    Private ReadOnly AdapterAddress As Byte() = {&H1, &H0, &H40, &HE8, &H54, &HC2}
    Private Const LinkHandle As Byte = 0
    Private Const ValueHandle As Byte = &H25
    Private Const UserCancelled As Byte = &H30

    Private ReadOnly WriteLock As New Object
    Private Output As FileStream
    Private MeterName As String
    Private Frames As List(Of Byte())
    Private Scanning, Establishing, Linked, Notifying As Boolean

    Function Main(ByVal Args As String()) As Integer
        If Args.Length <> 3 Then
            Console.Error.WriteLine("usage: mono BleAdapter.exe DEVICE-PATH ""METER NAME"" FRAMES-FILE")
            Return 2
        End If
        MeterName = Args(1)
        Frames = File.ReadAllLines(Args(2)).Select(Function(l) l.Replace(" ", "").Trim).Where(Function(l) l.Length > 0).
            Select(Function(l) Enumerable.Range(0, l.Length \ 2).Select(Function(i) Convert.ToByte(l.Substring(2 * i, 2), 16)).ToArray).ToList
        Dim Input As New FileStream(Args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Output = New FileStream(Args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim Notifier As New Thread(AddressOf Notify) With {.IsBackground = True}
        Notifier.Start()
        Console.WriteLine("adapter on " & Args(0) & ", meter """ & MeterName & """ with " & Frames.Count & " frames")

        ' Commands: 01 opLo opHi len params. Other bytes are skipped.
        Dim Buffer As New List(Of Byte)
        Dim Chunk(255) As Byte
        Do
            Dim Count As Integer = Input.Read(Chunk, 0, Chunk.Length)
            If Count = 0 Then Thread.Sleep(50)
            Buffer.AddRange(Chunk.Take(Count))
            While Buffer.Count > 0
                If Buffer(0) <> 1 Then
                    Buffer.RemoveAt(0)
                ElseIf Buffer.Count >= 4 AndAlso Buffer.Count >= 4 + Buffer(3) Then
                    Dim Command As Byte() = Buffer.GetRange(0, 4 + Buffer(3)).ToArray
                    Buffer.RemoveRange(0, Command.Length)
                    HandleCommand(Command)
                Else
                    Exit While
                End If
            End While
        Loop
    End Function

    Private Sub HandleCommand(ByVal Command As Byte())
        Dim OpCode As Integer = Command(1) + Command(2) * 256
        Console.WriteLine("command " & OpCode.ToString("X4"))
        SendEvent(&H67F, 0, Command(1), Command(2), 0) ' CommandStatus: accepted
        Select Case OpCode
            Case &HFE00 ' GAP_DeviceInit resets the adapter: IRK and CSRK come back as given
                Scanning = False : Establishing = False : Linked = False : Notifying = False
                SendEvent(&H600, New Byte() {0}.Concat(AdapterAddress).Concat(New Byte() {27, 0, 4}).Concat(Command.Skip(6).Take(32)).ToArray)
            Case &HFE04 ' GAP_DeviceDiscoveryRequest: advertisement, scan response with the name, done after a second
                Scanning = True
                Dim Scan As New Thread(
                    Sub()
                        Thread.Sleep(300)
                        If Not Scanning Then Return
                        SendEvent(&H60D, New Byte() {0, 0, 0}.Concat(MeterAddress).Concat(New Byte() {&HC4, 3, 2, 1, 6}).ToArray)
                        Dim Name As Byte() = Text.Encoding.UTF8.GetBytes(MeterName)
                        SendEvent(&H60D, New Byte() {0, 4, 0}.Concat(MeterAddress).Concat(New Byte() {&HC4, CByte(Name.Length + 2), CByte(Name.Length + 1), 9}).Concat(Name).ToArray)
                        Thread.Sleep(700)
                        EndScan(0)
                    End Sub)
                Scan.Start()
            Case &HFE05 ' GAP_DeviceDiscoveryCancel
                EndScan(UserCancelled)
            Case &HFE09 ' GAP_EstablishLinkRequest: only the meter's address answers
                If Command.Skip(7).Take(6).SequenceEqual(MeterAddress) Then
                    Establishing = True
                    Dim Link As New Thread(
                        Sub()
                            Thread.Sleep(500)
                            If Not Establishing Then Return
                            Establishing = False
                            Linked = True
                            SendEvent(&H605, New Byte() {0, 0}.Concat(MeterAddress).Concat(New Byte() {LinkHandle, 0, 80, 0, 0, 0, 200, 0, 0}).ToArray)
                        End Sub)
                    Link.Start()
                End If
            Case &HFE0A ' GAP_TerminateLinkRequest: FFFE cancels a pending establishment
                If Command(4) = &HFE AndAlso Command(5) = &HFF AndAlso Establishing Then
                    Establishing = False
                    SendEvent(&H605, New Byte() {UserCancelled, 0}.Concat(MeterAddress).Concat(New Byte(8) {}).ToArray)
                ElseIf Command(4) = LinkHandle AndAlso Command(5) = 0 AndAlso Linked Then
                    Linked = False
                    Notifying = False
                    SendEvent(&H606, 0, LinkHandle, 0, &H16)
                End If
            Case &HFDB2 ' GATT_DiscAllChars: one entry of 7 bytes (declaration 0x24, notify, value 0x25, UUID FFF4)
                If Linked Then
                    SendEvent(&H509, 0, LinkHandle, 0, 8, 7, &H24, 0, &H10, ValueHandle, 0, &HF4, &HFF)
                    SendEvent(&H509, &H1A, LinkHandle, 0, 0)
                End If
            Case &HFD92 ' GATT_WriteCharValue: 01 00 to the client configuration (value handle + 1)
                If Linked Then
                    SendEvent(&H513, 0, LinkHandle, 0, 0)
                    If Command(6) = ValueHandle + 1 AndAlso Command(7) = 0 Then Notifying = (Command(8) And 1) = 1
                End If
        End Select
    End Sub

    ''' <summary>
    ''' GAP_DeviceDiscoveryDone, listing the meter if this discovery has seen it.
    ''' </summary>
    Private Sub EndScan(ByVal Status As Byte)
        If Not Scanning Then Return
        Scanning = False
        SendEvent(&H601, New Byte() {Status, 1, 0, 0}.Concat(MeterAddress).ToArray)
    End Sub

    ''' <summary>
    ''' One frame every 500 ms while notifications are on, in pieces of at most 20 bytes.
    ''' </summary>
    Private Sub Notify()
        Dim Index As Integer
        Do
            Thread.Sleep(500)
            If Notifying AndAlso Frames.Count > 0 Then
                Dim Frame As Byte() = Frames(Index Mod Frames.Count)
                Index += 1
                For Start As Integer = 0 To Frame.Length - 1 Step 20
                    Dim Part As Byte() = Frame.Skip(Start).Take(20).ToArray
                    SendEvent(&H51B, New Byte() {0, LinkHandle, 0, CByte(Part.Length + 2), ValueHandle, 0}.Concat(Part).ToArray)
                Next
            End If
        Loop
    End Sub

    ''' <summary>
    ''' A vendor event: 04 FF len evLo evHi params, where params start with the status.
    ''' </summary>
    Private Sub SendEvent(ByVal Code As Integer, ByVal ParamArray Params As Byte())
        Dim Packet As Byte() = New Byte() {4, &HFF, CByte(Params.Length + 2), CByte(Code And &HFF), CByte(Code >> 8)}.Concat(Params).ToArray
        SyncLock WriteLock
            Output.Write(Packet, 0, Packet.Length)
            Output.Flush()
        End SyncLock
    End Sub
End Module
