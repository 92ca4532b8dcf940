Imports System.Collections.Concurrent
Imports System.Threading

Namespace Core.CC2540
    ''' <summary>
    ''' Talks to a CC2540 radio adapter in the vendor-specific HCI of its network-processor firmware
    ''' (little-endian). Commands are "01 opLo opHi len params". They go out through
    ''' App.Connection.Write and are send-and-forget. Replies are events "04 FF len evLo evHi status
    ''' ...", read from CmdBLE by ProcessRxProc. That thread drives device init, discovery, link
    ''' establishment and the switch-on of notifications, and it raises every event of this class.
    ''' </summary>
    Friend NotInheritable Class halCC2540

        Friend Enum stateInitType
            DevInit_GAP_DeviceInit_pending
            DevInit_GAP_DeviceInit_Done
        End Enum

        ''' <summary>
        ''' Phases of an established link, owned by the receive thread.
        ''' </summary>
        Private Enum LinkPhase
            None
            DiscoveringChars
            EnablingNotifications
            Up
        End Enum

        Friend Event Connected(sender As Object, e As EventArgs)
        Friend Event Disconnected(sender As Object, e As EventArgs)
        Friend Event eventRxData(sender As Object, e As eventRxDataEventArgs)
        Friend Event eventScanDone(sender As Object, e As eventScanDoneEventArgs)
        Friend Event AddDiscoveredDeviceToList(sender As Object, d As App.DiscoveredDeviceDescription)

        Friend thrdRxProc As Thread
        ''' <summary>
        ''' Set to pending by BLE before SendGAP_DeviceInit, and to done by the receive thread when
        ''' GAP_DeviceInitDone arrives.
        ''' </summary>
        Friend stateInit As stateInitType
        Friend ReadOnly CmdBLE As New DataQueue
        ''' <summary>
        ''' "XX:XX:XX:XX:XX:XX", most significant byte first. Nothing when no device is chosen.
        ''' </summary>
        Friend ChosenDeviceAddress As String

        Private ReadOnly dbgLevel As UInt16
        Private ReadOnly WriteLock As New Object
        ''' <summary>
        ''' Discovered devices, one row each: (0) address, (1) address type, (2) name or Nothing,
        ''' (3) RSSI in dBm, (4) True once reported in the current discovery. Guarded by SyncLock.
        ''' </summary>
        Private ReadOnly Devices As New DataGridMaster
        Private DeviceCount As Integer

        ''' <summary>
        ''' Guards Scanning, Establishing, LinkRequest and LinkHandle where they are read and set
        ''' together by the UI thread and the receive thread.
        ''' </summary>
        Private ReadOnly StateLock As New Object
        Private Scanning As Boolean
        Private Establishing As Boolean
        ''' <summary>
        ''' Parameters of a GAP_EstablishLinkRequest that waits for the cancelled discovery to end.
        ''' </summary>
        Private LinkRequest As Byte()
        ''' <summary>
        ''' Connection handle of the established link, -1 without one.
        ''' </summary>
        Private LinkHandle As Integer = -1
        Private Phase As LinkPhase
        ''' <summary>
        ''' Value handle of the meter's notifying characteristic, 0 until GATT discovery finds it.
        ''' </summary>
        Private ValueHandle As Integer
        Private Closing As Boolean

        Friend Sub New(ByVal dbgLevel As UInt16)
            Me.dbgLevel = dbgLevel
        End Sub

#Region "Commands"

        ''' <summary>
        ''' Ends what is under way: the link (reason 0x13, remote user terminated), else a pending
        ''' establishment (handle 0xFFFE), else a discovery. Without any of them nothing is sent. BLE
        ''' calls this before the receive thread exists and from Dispose, so a running receive thread
        ''' is told to end here as well. Returns at once.
        ''' </summary>
        Friend Sub TerminateBLEconn()
            If LinkHandle >= 0 Then
                Send(&HFE0A, CByte(LinkHandle And &HFF), CByte(LinkHandle >> 8), &H13)
            ElseIf Establishing Then
                Send(&HFE0A, &HFE, &HFF, &H13)
            ElseIf Scanning Then
                Send(&HFE05)
            End If
            If thrdRxProc IsNot Nothing Then
                Closing = True
                ' Wakes the receive thread if it waits for bytes.
                CmdBLE.EnQueueData(New Byte() {})
            End If
        End Sub

        Friend Sub SendGAP_DeviceInit(ByVal cmd As HCICmds.GAPCmds.GAP_DeviceInit)
            Dim Params As New List(Of Byte) From {cmd.profileRole, cmd.maxScanRsps}
            Params.AddRange(cmd.irk)
            Params.AddRange(cmd.csrk)
            Params.AddRange(BitConverter.GetBytes(cmd.signCounter))
            Send(&HFE00, Params.ToArray)
        End Sub

        ''' <summary>
        ''' Starts a discovery of all devices, active scan, no white list. Devices found before are
        ''' reported again once this discovery sees them.
        ''' </summary>
        Friend Sub AutoScan()
            SyncLock Devices
                For i As Integer = 0 To DeviceCount - 1
                    Devices(i)(4).value = False
                Next
            End SyncLock
            Scanning = True
            Send(&HFE04, 3, 1, 0)
        End Sub

        ''' <summary>
        ''' Links to ChosenDeviceAddress with the address type seen in discovery (public if it was
        ''' not seen). A running discovery is cancelled first, and the request goes out when its
        ''' GAP_DeviceDiscoveryDone arrives. Does nothing without a chosen device or while a link
        ''' is pending or up.
        ''' </summary>
        Friend Sub StartEstablishing()
            Dim Address As String = ChosenDeviceAddress
            If String.IsNullOrEmpty(Address) Then Return
            Dim AddrType As Byte
            SyncLock Devices
                Dim Row As Row = DeviceRow(Address)
                AddrType = CByte(Row(1).value)
            End SyncLock
            Dim Params As New List(Of Byte) From {0, 0, AddrType}
            Params.AddRange(Address.Split(":"c).Reverse.Select(Function(b) Convert.ToByte(b, 16)))
            Dim AfterScan As Boolean
            SyncLock StateLock
                If Establishing OrElse LinkHandle >= 0 Then Return
                Establishing = True
                AfterScan = Scanning
                If AfterScan Then LinkRequest = Params.ToArray
            End SyncLock
            If AfterScan Then
                Send(&HFE05)
            Else
                Send(&HFE09, Params.ToArray)
            End If
        End Sub

        ''' <summary>
        ''' Sends one command. Writers are serialised, so packets from the UI thread and the receive
        ''' thread never interleave. Without a connection nothing is sent, and no failure leaves here.
        ''' </summary>
        Private Sub Send(ByVal OpCode As Integer, ByVal ParamArray Params As Byte())
            Dim Packet As New List(Of Byte) From {1, CByte(OpCode And &HFF), CByte(OpCode >> 8), CByte(Params.Length)}
            Packet.AddRange(Params)
            Try
                SyncLock WriteLock
                    Dim Port = App.Connection
                    If Port IsNot Nothing Then Port.Write(Packet.ToArray)
                End SyncLock
            Catch ex As Exception
                Log("send " & OpCode.ToString("X4") & ": " & ex.Message)
            End Try
        End Sub

#End Region

#Region "Receive thread"

        ''' <summary>
        ''' Reassembles events from the queued chunks and handles them one by one until
        ''' TerminateBLEconn ends it. A failing event, or a failing handler of an event raised for
        ''' it, is logged and skipped.
        ''' </summary>
        Friend Sub ProcessRxProc()
            Dim Buffer As New List(Of Byte)
            While Not Closing
                Buffer.AddRange(CmdBLE.DeQueueData())
                Dim Evt As Byte() = TakeEvent(Buffer)
                While Evt IsNot Nothing AndAlso Not Closing
                    Try
                        HandleEvent(Evt)
                    Catch ex As Exception
                        Log("event " & Word(Evt, 0).ToString("X4") & ": " & ex.ToString)
                    End Try
                    Evt = TakeEvent(Buffer)
                End While
            End While
        End Sub

        ''' <summary>
        ''' Takes the next vendor event off the front of the buffer and returns its bytes from the
        ''' event code on, or Nothing while it is incomplete. Only a plausible vendor header starts
        ''' a packet: 04 FF, a length that holds at least code and status, a code 0x04xx to 0x06xx.
        ''' Any other byte is dropped, so junk, standard events (04 code len ...) and ACL data
        ''' (02 ...) are skipped byte by byte and the stream resyncs on the next vendor event.
        ''' </summary>
        Private Shared Function TakeEvent(ByVal Buffer As List(Of Byte)) As Byte()
            While Buffer.Count > 0
                If Buffer(0) <> &H4 OrElse (Buffer.Count > 1 AndAlso Buffer(1) <> &HFF) OrElse (Buffer.Count > 2 AndAlso Buffer(2) < 3) OrElse (Buffer.Count > 4 AndAlso (Buffer(4) < 4 OrElse Buffer(4) > 6)) Then
                    Buffer.RemoveAt(0)
                ElseIf Buffer.Count < 5 OrElse Buffer.Count < 3 + Buffer(2) Then
                    Return Nothing
                Else
                    Dim Evt As Byte() = Buffer.GetRange(3, Buffer(2)).ToArray
                    Buffer.RemoveRange(0, 3 + Buffer(2))
                    Return Evt
                End If
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Evt(0..1) is the event code, Evt(2) the status; the offsets below count from there.
        ''' </summary>
        Private Sub HandleEvent(ByVal Evt As Byte())
            Dim Code As Integer = Word(Evt, 0)
            Dim Status As Byte = Evt(2)
            If dbgLevel > 1 Then Log("event " & Code.ToString("X4") & " status " & Status.ToString("X2"))
            Select Case Code
                Case &H600 ' GAP_DeviceInitDone: the first discovery starts here, whatever the status
                    stateInit = stateInitType.DevInit_GAP_DeviceInit_Done
                    AutoScan()
                Case &H60D ' GAP_DeviceInformation
                    If Status = 0 Then AddDeviceInformation(Evt)
                Case &H601 ' GAP_DeviceDiscoveryDone: n at 3, then n x (eventType, addrType, addr[6])
                    Dim Request As Byte()
                    SyncLock StateLock
                        Scanning = False
                        Request = LinkRequest
                        LinkRequest = Nothing
                    End SyncLock
                    If Request IsNot Nothing Then Send(&HFE09, Request)
                    Dim Addresses As New List(Of String)
                    For i As Integer = 4 To Evt.Length - 8 Step 8
                        Addresses.Add(FormatAddress(Evt, i + 2))
                    Next
                    RaiseEvent eventScanDone(Me, New eventScanDoneEventArgs(Addresses))
                Case &H605 ' GAP_LinkEstablished: connHandle at 10
                    SyncLock StateLock
                        Establishing = False
                        If Status = 0 Then LinkHandle = Word(Evt, 10)
                    End SyncLock
                    If Status = 0 Then
                        ValueHandle = 0
                        Phase = LinkPhase.DiscoveringChars
                        Send(&HFDB2, Evt(10), Evt(11), 1, 0, &HFF, &HFF)
                    End If
                Case &H606 ' GAP_LinkTerminated: connHandle at 3
                    Establishing = False
                    If LinkHandle >= 0 AndAlso Word(Evt, 3) = LinkHandle Then
                        LinkHandle = -1
                        Phase = LinkPhase.None
                        RaiseEvent Disconnected(Me, EventArgs.Empty)
                    End If
                Case &H509, &H501 ' ATT_ReadByTypeRsp, ATT_ErrorRsp
                    If Phase <> LinkPhase.DiscoveringChars Then
                        If Code = &H501 Then Log("GATT request refused")
                    ElseIf Code = &H509 AndAlso Status = 0 Then
                        FindNotifyingCharacteristic(Evt)
                    ElseIf Code = &H501 OrElse Status = &H1A Then
                        ' Discovery over: notifications are switched on through the client
                        ' configuration descriptor that follows the value.
                        If ValueHandle = 0 Then
                            Log("no notifying characteristic")
                        Else
                            Phase = LinkPhase.EnablingNotifications
                            Dim Descriptor As Integer = ValueHandle + 1
                            Send(&HFD92, CByte(LinkHandle And &HFF), CByte(LinkHandle >> 8), CByte(Descriptor And &HFF), CByte(Descriptor >> 8), 1, 0)
                        End If
                    End If
                Case &H513 ' ATT_WriteRsp
                    If Phase = LinkPhase.EnablingNotifications AndAlso (Status = 0 OrElse Status = &H1A) Then
                        Phase = LinkPhase.Up
                        RaiseEvent Connected(Me, EventArgs.Empty)
                    End If
                Case &H51B ' ATT_HandleValueNotification: handle at 6, value from 8
                    If Phase = LinkPhase.Up AndAlso Word(Evt, 6) = ValueHandle Then
                        RaiseEvent eventRxData(Me, New eventRxDataEventArgs(Evt.Skip(8).ToArray))
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Keeps the first characteristic whose properties have the notify bit (0x10). Entries of
        ''' Evt(6) bytes each start at 7: declaration handle(2), properties, value handle(2), UUID.
        ''' </summary>
        Private Sub FindNotifyingCharacteristic(ByVal Evt As Byte())
            Dim Length As Integer = Evt(6)
            If Length = 0 Then Return
            For i As Integer = 7 To Evt.Length - Length Step Length
                If ValueHandle = 0 AndAlso (Evt(i + 2) And &H10) <> 0 Then ValueHandle = Word(Evt, i + 3)
            Next
        End Sub

        ''' <summary>
        ''' eventType at 3, addrType at 4, addr at 5, RSSI at 11, AD data length at 12, AD data from
        ''' 13. The name comes from AD type 0x09 (complete) or 0x08 (shortened), usually in the scan
        ''' response. A device is reported once per discovery, as soon as its name is known.
        ''' </summary>
        Private Sub AddDeviceInformation(ByVal Evt As Byte())
            Dim Address As String = FormatAddress(Evt, 5)
            Dim Name As String = Nothing
            Dim DataEnd As Integer = Math.Min(13 + Evt(12), Evt.Length)
            Dim i As Integer = 13
            While i + 1 < DataEnd AndAlso Evt(i) > 0
                If Evt(i + 1) = &H9 OrElse Evt(i + 1) = &H8 Then Name = Text.Encoding.UTF8.GetString(Evt, i + 2, Evt(i) - 1)
                i += Evt(i) + 1
            End While

            Dim Report As Boolean
            SyncLock Devices
                Dim Row As Row = DeviceRow(Address)
                Row(1).value = Evt(4)
                Row(3).value = If(Evt(11) > 127, Evt(11) - 256, CInt(Evt(11)))
                If Name IsNot Nothing Then Row(2).value = Name
                Name = CStr(Row(2).value)
                Report = Name IsNot Nothing AndAlso Not CBool(Row(4).value)
                If Report Then Row(4).value = True
            End SyncLock
            If Report Then RaiseEvent AddDiscoveredDeviceToList(Me, New App.DiscoveredDeviceDescription With {.Name = Name, .Address = Address})
        End Sub

        ''' <summary>
        ''' The row of this address, added if the address is new. Call inside SyncLock Devices.
        ''' </summary>
        Private Function DeviceRow(ByVal Address As String) As Row
            For i As Integer = 0 To DeviceCount - 1
                If CStr(Devices(i)(0).value) = Address Then Return Devices(i)
            Next
            Devices(DeviceCount)(0).value = Address
            DeviceCount += 1
            Return Devices(DeviceCount - 1)
        End Function

        ''' <summary>
        ''' Six address bytes, least significant first, as "XX:XX:XX:XX:XX:XX" most significant
        ''' first.
        ''' </summary>
        Private Shared Function FormatAddress(ByVal Data As Byte(), ByVal Start As Integer) As String
            Return String.Join(":", Enumerable.Range(0, 6).Select(Function(i) Data(Start + 5 - i).ToString("X2")))
        End Function

        Private Shared Function Word(ByVal Data As Byte(), ByVal Start As Integer) As Integer
            Return Data(Start) + Data(Start + 1) * 256
        End Function

        Private Sub Log(ByVal Text As String)
            If dbgLevel > 0 Then Console.WriteLine("halCC2540: " & Text)
        End Sub

#End Region

        ''' <summary>
        ''' Byte chunks from the serial thread, in order, for the receive thread.
        ''' </summary>
        Friend NotInheritable Class DataQueue
            Private ReadOnly Chunks As New BlockingCollection(Of Byte())

            Friend Sub EnQueueData(ByVal Data As Byte())
                Chunks.Add(Data)
            End Sub

            ''' <summary>
            ''' Waits for the next chunk.
            ''' </summary>
            Friend Function DeQueueData() As Byte()
                Return Chunks.Take()
            End Function
        End Class

        Friend NotInheritable Class eventRxDataEventArgs
            Inherits EventArgs
            Friend ReadOnly Data As Byte()

            Friend Sub New(ByVal Data As Byte())
                Me.Data = Data
            End Sub
        End Class

        Friend NotInheritable Class eventScanDoneEventArgs
            Inherits EventArgs
            Friend ReadOnly Data As List(Of String)

            Friend Sub New(ByVal Data As List(Of String))
                Me.Data = Data
            End Sub
        End Class

    End Class
End Namespace
