Imports System.Timers

Namespace Devices
Public NotInheritable Class TelviZa_8005
    Inherits Device

    Private Buffer As List(Of Byte)
    Private Messages As List(Of Byte())
    ''' <summary>
    ''' A data frame is 6 bytes and every other kept frame is 2. EXTRA_EVALUABLE_DATA only raises
    ''' the fill threshold in PreProcessData.
    ''' </summary>
    Private STD_MESSAGE_LENGTH As Integer = 6
    Private MIN_MESSAGE_LENGTH As Integer = 2
    Private EXTRA_EVALUABLE_DATA As Integer = 200

    Private Structure TelviZa_8005_LogData
        Public Time As DateTime
        Public DataPoint As Byte()
        Public Unit As Byte

        Public Sub New(ByVal Time As DateTime, ByVal Unit As Byte, ByVal DataPoint As Byte())
            Me.Time = Time
            Me.Unit = Unit
            Me.DataPoint = DataPoint
        End Sub
    End Structure

    'Protocoll Commands
    Private Enum Command As Byte
        ''' <summary>
        ''' These values are used both as frame type bytes in the 2-byte live frames and as the slot
        ''' values in the merged 9-byte frame.
        ''' </summary>
        Initializer = &HA5
        dBA = &H1B
        dBC = &H1C
        Fast = &H2
        Slow = &H3
        Max = &H4
        Min = &H5
        Time = &H6
        Over = &H7
        Under = &H8
        Hold = &HFF
        [Rec] = &HA
        CancelRec = &H1A
        DataRefresh = &HB
        BargraphRefresh = &HC
        Data = &HD
        CancelMinMax = &HE
        CancelOverUnder = &H11
        Range_30to80 = &H30
        Range_50to100 = &H4B
        Range_80to130 = &H4C
        Range_30to130_DisplayAuto = &H40
    End Enum

    ''' <summary>
    ''' In logger downloads, 0xAA and 0xCC start a record, 0xAC marks where the samples start and
    ''' 0xDD ends the transfer.
    ''' </summary>
    Private Enum DownloadCommand As Byte
        Initializer = &HBB
        dBA = &HAA
        dBC = &HCC
        DownloadDataStart = &HAC
        Stopper = &HDD
    End Enum

    Sub New(ByVal Data As Byte())
        MyBase.New(Data)
        Buffer = New List(Of Byte)
        Messages = New List(Of Byte())
    End Sub

    'Works similar as sub-constructor but was implemented to decrease
    'complexitiy of class constructor.
    Public Overrides Sub ApplyInfo()
        Me.Model = "TelviZa 8005"
        Me.Chipset = "(not set)"
        Me.Connection = ConnectionType.Serial
        Me.Type = DeviceType.Environment
        ' 9600 baud, 8 data bits, no parity, 1 stop bit.
        Me.ComSettings = "9600,8,N,1"
        Me.PacketSize = 0

        Me.HasExtraFunction = True

        ' IntPtr.Size reflects the bitness of the running process, not of Windows.
        If (IntPtr.Size = 4) Then
            Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_8005"), "CP210xVCPInstaller_x86.exe")
        Else
            Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_8005"), "CP210xVCPInstaller_x64.exe")
        End If

    End Sub

    ''' <summary>
    ''' Reads RawData indices 0 to 8, so the frame must have at least 9 bytes, as ProcessMessage
    ''' builds it. Index 6 is not read here.
    ''' </summary>
    Public Overrides Sub ApplyData()
        'Checks if Byte0 contains the type byte sent by the device
        If RawData(0) <> Command.Initializer Then
            Throw New UnknownDataException("Byte 0 must be 0xA5!", RawData)
        End If

        AdditionalData = New Dictionary(Of String, String)

        Primary.IsSet = True
        Primary.Range = ""

        'Gets the displayed primary value out of 2 Bytes (no scaling included)
        Primary.RawValue = ((DecodeBcd(RawData(2)) * 100) + DecodeBcd(RawData(3)))

        'Tells the function ToString how many decimals are present after scaling
        Primary.DecimalPos = 3

        BargraphVisible = True

        'Gets the unity out of byte1
        Select Case RawData(1)
            Case Command.dBA
                Primary.Unit = "dBA"
            Case Command.dBC
                Primary.Unit = "dBC"
        End Select

        'Get the speed fast/slow out of byte 4
        Select Case RawData(4)
            Case Command.Fast
                AdditionalData.Add("Speed", "Fast")
            Case Command.Slow
                AdditionalData.Add("Speed", "Slow")
            ' A 0 in this slot means no speed message arrived in the batch, so the previous
            ' frame's value is repeated.
            Case Else
                If TypeOf App.LastFrame Is TelviZa_8005 Then
                    AdditionalData.Add("Speed", App.LastFrame.AdditionalData("Speed"))
                Else
                    AdditionalData.Add("Speed", "None")
                End If
        End Select


        'Get the minmax cancle mode out of byte 5
        Select Case RawData(5)
            Case Command.Max
                AdditionalData.Add("MinMaxCancel", "Max")
            Case Command.Min
                AdditionalData.Add("MinMaxCancel", "Min")
            Case Command.CancelMinMax
                AdditionalData.Add("MinMaxCancel", "")
            Case Else
                If TypeOf App.LastFrame Is TelviZa_8005 Then
                    AdditionalData.Add("MinMaxCancel", App.LastFrame.AdditionalData("MinMaxCancel"))
                Else
                    AdditionalData.Add("MinMaxCancel", "None")
                End If
        End Select

        'Calculates the primary value multiplied with the scale given by the device (devided by 10)
        Primary.UnitValue = (((DecodeBcd(RawData(2)) * 100) + DecodeBcd(RawData(3))) / 10)
        'Equalize with primary
        Primary.Value = Primary.UnitValue

        ' Bargraph is derived from the value. For example, value bytes 0x06 0x54 give 6 * 100 + 54
        ' = 654, so the value is 65.4. Range 30to80 gives Convert.ToInt32(35.4) * 2 = 70, and
        ' 30to130 gives 65 - 30 = 35. Convert.ToInt32 rounds to nearest with ties to even, and the
        ' result is not clipped here.
        Select Case RawData(7)
            Case Command.Range_30to80
                AdditionalData.Add("Range", "30to80")
                Bargraph = Convert.ToInt32(Primary.Value - 30) * 2
            Case Command.Range_30to130_DisplayAuto
                AdditionalData.Add("Range", "30to130_DisplayAuto")
                Bargraph = Convert.ToInt32(Primary.Value) - 30
            Case Command.Range_80to130
                AdditionalData.Add("Range", "80to130")
                Bargraph = Convert.ToInt32(Primary.Value - 80) * 2
            Case Command.Range_50to100
                AdditionalData.Add("Range", "50to100")
                Bargraph = Convert.ToInt32(Primary.Value - 50) * 2
            Case Else
                If TypeOf App.LastFrame Is TelviZa_8005 Then
                    AdditionalData.Add("Range", App.LastFrame.AdditionalData("Range"))
                Else
                    AdditionalData.Add("Range", "None")
                End If
        End Select

        'Get if currently data recording is on
        Select Case RawData(8)
            Case Command.Rec
                AdditionalData.Add("CancelRec", "Rec")
            Case Command.CancelRec
                AdditionalData.Add("CancelRec", "CancelRec")
            Case Else
                If TypeOf App.LastFrame Is TelviZa_8005 Then
                    AdditionalData.Add("CancelRec", App.LastFrame.AdditionalData("CancelRec"))
                Else
                    AdditionalData.Add("CancelRec", "None")
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Any chunk that contains 0xBB switches to download mode, and that chunk is discarded.
    ''' Returning Nothing means no live frame is produced for this call.
    ''' </summary>
    Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
        Dim List_of_data As New List(Of Byte)(Data)

        'if an internal data logger read command is issued, the device sends  a lot of data
        'containing the logged data
        'look for the start command that starts the download
        If List_of_data.Contains(DownloadCommand.Initializer) Then
            IsDownloading = True
            Return Nothing
        End If

        Buffer.AddRange(Data)

        'Only if the buffer got enough data we dare to read it
        If Buffer.Count <= STD_MESSAGE_LENGTH + EXTRA_EVALUABLE_DATA Then
            Return Nothing
        End If

        'Cut the single messages out of the buffer/shifting buffer
        ChopBufferIntoMessages()

        'If there are any messages return the first one
        If Messages.Count <= 0 Then
            Return Nothing
        End If

        'Process and get the first message out of messages
        Return ProcessMessage()


    End Function


    Private Sub ChopBufferIntoMessages()
        Dim Start As Byte = Command.Initializer

        SyncLock Buffer
            'First look if there is something to process in Buffer
            Do While Buffer.Count >= STD_MESSAGE_LENGTH
                'Puffer.Contains works but if there is more than one message in puffer then only the index to the first one is given
                Dim LastIndex As Integer = Buffer.Count - 1
                For Index As Integer = 0 To LastIndex
                    'If Byte = Start-byte
                    If Buffer(Index) = Start Then
                        'Check if there are less bytes in Buffer than needed for one message
                        If Index + STD_MESSAGE_LENGTH > Buffer.Count - 1 Then
                            'If so stop and return results till yet, because the message isn't completly in buffer
                            Return
                        End If

                        Select Case Buffer(Index + 1)
                            Case Command.Data
                                Dim Amount_of_Bytes As Integer = STD_MESSAGE_LENGTH
                                If Buffer(Index + 5) = Command.DataRefresh Then
                                    'Add this message to messages
                                    Dim Bytes_to_cutout() As Byte = {Buffer(Index + 0), Buffer(Index + 1), Buffer(Index + 2), Buffer(Index + 3), Buffer(Index + 4), Buffer(Index + 5)}
                                    Messages.Add(Bytes_to_cutout)
                                End If
                                'Remove message from Buffer
                                Buffer.RemoveRange(Index, Amount_of_Bytes)

                            Case Command.Time
                                Dim Amount_of_Bytes As Integer = STD_MESSAGE_LENGTH - 1
                                Buffer.RemoveRange(Index, Amount_of_Bytes)

                            Case Else
                                Dim Amount_of_Bytes As Integer = MIN_MESSAGE_LENGTH
                                Dim Bytes_to_cutout() As Byte = {Buffer(Index + 0), Buffer(Index + 1)}
                                Messages.Add(Bytes_to_cutout)
                                Buffer.RemoveRange(Index, Amount_of_Bytes)

                        End Select

                        'Clean the buffer from unused bytes
                        Buffer.RemoveRange(0, Index)
                        'Go back to the first while loop
                        Continue Do
                    End If
                Next
                ' No start byte in the buffer: none of its bytes can be used.
                Buffer.Clear()
            Loop
        End SyncLock
    End Sub

    ''' <summary>
    ''' Merges every queued message into one fresh 9-byte frame in the layout ApplyData reads, then
    ''' empties the queue. A later message overwrites an earlier one in the same slot, and slots no
    ''' message touched stay 0. ApplyData's Case Else branches then carry the previous frame's
    ''' values forward for those slots.
    ''' </summary>
    Private Function ProcessMessage() As Byte()
        Dim Msg(8) As Byte

        'Pattern Matching table over all bytes

        Dim Init As Byte = Command.Initializer 'a5
        Dim dBA As Byte = Command.dBA '1b 27
        Dim dBC As Byte = Command.dBC '1c 28
        Dim Data As Byte = Command.Data '0d 13
        Dim Fast As Byte = Command.Fast '02 2
        Dim Slow As Byte = Command.Slow '03 3
        Dim Max As Byte = Command.Max '04 4
        Dim Min As Byte = Command.Min '05 5
        Dim CancelMinMax As Byte = Command.CancelMinMax '0e 14
        Dim Hold As Byte = Command.Hold 'ff 255
        Dim None As Byte = &H0 '00 0
        Dim Range30to80 As Byte = Command.Range_30to80 '30 48
        Dim Range50to100 As Byte = Command.Range_50to100 '4b 75
        Dim Range80to130 As Byte = Command.Range_80to130 '4c 76
        Dim Range30to130_DisplayAuto As Byte = Command.Range_30to130_DisplayAuto '40 64

        Dim [Rec] As Byte = Command.Rec '0A 10
        Dim CancelRec As Byte = Command.CancelRec '1A 26 00011010

        Do While Messages.Count > 0

            Dim Message As Byte() = Messages(0)

            'Pattern matching with message
            If Message(0) = Init Then
                Msg(0) = Init
                Select Case Message(1)
                    Case dBA
                        Msg(1) = dBA
                    Case dBC
                        Msg(1) = dBC
                    Case Data
                        'Copies the valuebytes from the message to the nes one
                        Msg(2) = Message(2)
                        Msg(3) = Message(3)
                    Case Fast
                        Msg(4) = Fast
                    Case Slow
                        Msg(4) = Slow
                    Case Max
                        Msg(5) = Max
                    Case Min
                        Msg(5) = Min
                    Case CancelMinMax
                        Msg(5) = CancelMinMax
                    Case Hold
                        Msg(6) = Hold
                    Case None
                        Msg(6) = None
                    Case Range30to80 : Msg(7) = Range30to80
                    Case Range50to100 : Msg(7) = Range50to100
                    Case Range80to130 : Msg(7) = Range80to130
                    Case Range30to130_DisplayAuto : Msg(7) = Range30to130_DisplayAuto
                    Case [Rec] : Msg(8) = [Rec]
                    Case CancelRec : Msg(8) = CancelRec
                End Select
            End If

            Messages.RemoveAt(0)
        Loop

        Return Msg
    End Function

    Private WithEvents ResponseTimer As New System.Timers.Timer

    Private ResponseTimerInterval As Integer = 50 'ms
    'the device is slow...it takes more than 4 seconds for the device to respond to the initiation command sent to it,
    'so the tool waits about 5 seconds before it tells the user that the device
    'didn't respond to its download command
    Private ResponseTimerTimeOutCount As Integer = 0
    Private Const ResponseTimerTimeOutCountValue As Integer = 100
    Private ReceivedResponse As Boolean = False
    'True after the user agreeed to clean the buffer

    Private AlreadyAgreedToRemoveAllEntries As Boolean = False
    Private Canceled As Boolean = False

    Public Overrides Function CreateReadInternalDeviceDataLoggerMenu() As MenuItem
        Me.InternalDeviceDataLoggerMenu.Visible = True
        Me.InternalDeviceDataLoggerMenu.Enabled = True
        Me.InternalDeviceDataLoggerMenu.Text = App.L("MainForm.Menu.Function.DataLogger")

        Return Me.InternalDeviceDataLoggerMenu
    End Function

    Public Overrides Function CreateRemoteControlMenu() As MenuItem
        'Commands known by now:
        'Turning on and off the internal data logger 0x55
        'Starting download of internal data logger 0xbb 0xaa 0xdd

        'Device possibilities
        ' 'switch from fast -> slow & vice versa
        ' 'switch from dBA -> dbC
        ' 'stop recording
        ' 'switch options min/max/disp 

        Me.RemoteControlMenu.Visible = False
        ' The menu is built disabled and hidden, but its items are still added below in the order
        ' shown.
        Me.RemoteControlMenu.Enabled = False
        Me.RemoteControlMenu.Text = App.L("MainForm.Menu.Function.RemoteControl")

        ApplyMenuItemText()

        Me.RemoteControlMenu.MenuItems.Add(Me.ToggleMinMaxCancel)
        Me.RemoteControlMenu.MenuItems.Add(Me.ToggleFastSlow)
        Me.RemoteControlMenu.MenuItems.Add(Me.SwitchRange)
        Me.RemoteControlMenu.MenuItems.Add(Me.ToggleDbAC)
        Me.RemoteControlMenu.MenuItems.Add(Me.ToggleInternalLoggerOnOff)
        Me.RemoteControlMenu.MenuItems.Add(Me.PowerOff)

        Return Me.RemoteControlMenu
    End Function

    Private WithEvents InternalDeviceDataLoggerMenu As New System.Windows.Forms.MenuItem
    Private WithEvents RemoteControlMenu As New System.Windows.Forms.MenuItem

    Private WithEvents ToggleMinMaxCancel As New System.Windows.Forms.MenuItem
    Private WithEvents ToggleFastSlow As New System.Windows.Forms.MenuItem
    Private WithEvents SwitchRange As New System.Windows.Forms.MenuItem
    Private WithEvents ToggleDbAC As New System.Windows.Forms.MenuItem
    Private WithEvents ToggleInternalLoggerOnOff As New System.Windows.Forms.MenuItem
    Private WithEvents PowerOff As New System.Windows.Forms.MenuItem

    Private Sub InternalDeviceDataLoggerMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InternalDeviceDataLoggerMenu.Click

        If Me.ConnectionIsIntact Then

            Dim response As DialogResult = 0

            response = MessageBox.Show(App.L("MainForm.Warning.UnsavedLog"), App.L("MainForm.Warning.Warning"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

            ' The warning is shown on every click, and a No always ends here, also after the user
            ' has agreed once. That flag is reset when a download starts to fill.
            If AlreadyAgreedToRemoveAllEntries = False OrElse response <> DialogResult.Yes Then

                If response <> DialogResult.Yes Then
                    Exit Sub
                Else
                    AlreadyAgreedToRemoveAllEntries = True
                End If

            End If

            Me.RequestGuiLock(True)
            Me.RequestWarningStateChange(36)

            ' The live buffer is emptied and a new download buffer is created before polling
            ' starts, so live bytes don't mix with logger data.
            Me.Buffer.Clear()
            Me.DownloadBuffer = New TelviZa.Core.DataDownloadBuffer()

            ' Polling runs every 50 ms for up to 100 ticks, which is 100 * 50 ms = 5 s.
            Me.ResponseTimerTimeOutCount = ResponseTimerTimeOutCountValue
            Me.ResponseTimer.Enabled = True
            Me.ResponseTimer.Interval = ResponseTimerInterval
            Me.ResponseTimer.AutoReset = True
            Me.ReceivedResponse = False


            Me.ResponseTimer.Start()
        Else
            ' tell user to get the app connected to the device before he can send commands.
            MessageBox.Show(App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Message"), App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Header"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub


    Private Sub ToggleMinMaxCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToggleMinMaxCancel.Click
        ' Toggles minimum/maximum/off
        Call SendCommand(Command.CancelOverUnder)
    End Sub

    Private Sub ToggleFastSlow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToggleFastSlow.Click
        Call SendCommand(&H77) 'toggle between fast and slow
    End Sub

    Private Sub SwitchRange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SwitchRange.Click
        Call SendCommand(&H88) 'just the code for changing the range of the PT-8005
    End Sub

    Private Sub ToggleDbAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToggleDbAC.Click
        Call SendCommand(&H99) 'toggle between dBA and dBC
    End Sub

    Private Sub ToggleInternalLoggerOnOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToggleInternalLoggerOnOff.Click
        Call SendCommand(&H55) ' toggle the internal data logger
    End Sub
    Private Sub PowerOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PowerOff.Click
        Call SendCommand(&H33) 'turn off device 
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, since this is a System.Timers.Timer. The countdown is
    ''' decremented before anything else, and until a response is seen each tick sends the download
    ''' start command 0xAC again.
    ''' </summary>
    Private Sub ResponseTimer_Elapsed(sender As Object, args As ElapsedEventArgs) Handles ResponseTimer.Elapsed

        ' if response timeout
        Me.ResponseTimerTimeOutCount -= 1
        If Me.ResponseTimerTimeOutCount <= 0 Then
            Me.StopAndResetTimer()
            ' The menus locked for the download are given back, so the user can try again.
            Me.RequestGuiLock(False)
            MessageBox.Show(App.L("Devices.TelviZa8005.CouldntStartDownload.Message"), App.L("Devices.TelviZa8005.CouldntStartDownload.Header"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Set by OnDownloadBufferFillingStarted, which also stops the timer directly.
        If Me.ReceivedResponse Then
            Me.StopAndResetTimer()
        Else
            Me.SendCommand(&HAC)
        End If

    End Sub

    ''' <summary>
    ''' Resetting the count gives the next download the full 5 s again.
    ''' </summary>
    Private Sub StopAndResetTimer()
        Me.ResponseTimer.Stop()
        Me.ResponseTimerTimeOutCount = ResponseTimerTimeOutCountValue
    End Sub

    ''' <summary>
    ''' Every command goes out as 0x5A followed by the command byte. 0xAC skips the connection check
    ''' so the polling timer never shows the connect dialog.
    ''' </summary>
    Private Sub SendCommand(ByVal CommandByte As Byte)

        'If the connection to the device isn't ok, or the current device isn't the right one
        'tell the user, unless the download start command is sent

        If Not Me.ConnectionIsIntact And Not CommandByte = &HAC Then
            MessageBox.Show(App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Message"), App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Header"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim Data() As Byte = {&H5A, CommandByte}

        App.Connection.Write(Data)
    End Sub

    ''' <summary>
    ''' Each text names the action the next press performs, based on the last frame. Min/max cycles
    ''' Max, then Min, then Cancel. A slot value that matches no case leaves that item's text
    ''' unchanged.
    ''' </summary>
    Private Sub ApplyMenuItemText()

        If TypeOf App.LastFrame Is TelviZa_8005 Then

            'Get the minmax cancle mode out of byte 5
            Select Case App.LastFrame.RawData(5)
                Case Command.Max
                    Me.ToggleMinMaxCancel.Text = "Display Min"
                Case Command.Min
                    Me.ToggleMinMaxCancel.Text = "Cancel Min/Max"
                Case Command.CancelMinMax
                    Me.ToggleMinMaxCancel.Text = "Display Max"

            End Select

            'Get the speed fast/slow out of byte 4

            Select Case App.LastFrame.RawData(4)
                Case Command.Fast
                    Me.ToggleFastSlow.Text = "Switch to Slow"
                Case Command.Slow
                    Me.ToggleFastSlow.Text = "Switch to Fast"
            End Select


            Select Case App.LastFrame.RawData(1)
                Case Command.dBA
                    Me.ToggleDbAC.Text = "Switch to dBC"
                Case Command.dBC
                    Me.ToggleDbAC.Text = "Switch to dBA"
            End Select

            'Get if currently data recording is on

            Select Case App.LastFrame.RawData(8)
                Case Command.Rec
                    Me.ToggleInternalLoggerOnOff.Text = "Internal data logger off"
                Case Else
                    Me.ToggleInternalLoggerOnOff.Text = "Internal data logger on"
            End Select
        Else
            Me.ToggleMinMaxCancel.Text = "Display Max"
            Me.ToggleFastSlow.Text = "Switch to Slow"
            Me.ToggleDbAC.Text = "Switch to dBC"
            Me.ToggleInternalLoggerOnOff.Text = "Internal data logger on" ' the meter is turned on when this tool runs
        End If

        ' the important stuff
        Me.SwitchRange.Text = "Switch Range"
        Me.PowerOff.Text = "Power off"

    End Sub

    ''' <summary>
    ''' Only checks that a device of this class is selected and that a connection object exists.
    ''' </summary>
    Private Function ConnectionIsIntact() As Boolean
        Return (Not (App.SelectedDevice Is Nothing) AndAlso TypeOf (App.SelectedDevice) Is TelviZa_8005 AndAlso Not (App.Connection Is Nothing))
    End Function

    ''' <summary>
    ''' Both bounds are inclusive.
    ''' </summary>
    Private Function ClipToBoundaries(ByVal Value As Integer, ByVal LowerBoundary As Integer, ByVal UpperBoundary As Integer) As Integer
        If Value > UpperBoundary Then
            Return UpperBoundary
        ElseIf Value < LowerBoundary Then
            Return LowerBoundary
        Else
            Return Value
        End If
    End Function

    ''' <summary>
    ''' The Finally block runs even when the exception is rethrown, so the GUI is always unlocked,
    ''' IsDownloading cleared and the device disconnected.
    ''' </summary>
    Friend Overrides Sub OnDownloadBufferFilled(ByVal Sender As Object, ByVal Args As TelviZa.Core.BufferEventArgs)
        Try
            Me.RequestLogViewReset()
            Me.ProcessDownloadBuffer()

        Catch ex As Exception
            MessageBox.Show(App.L("Devices.TelviZa8005.ProblemOccuredDuringDownload.Message"), App.L("Devices.TelviZa8005.ProblemOccuredDuringDownload.Header"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw
        Finally
            ' Close connection after aome time / or close it with menu Controls->disconnect Device
            Me.RequestGuiLock(False)
            Me.IsDownloading = False
            Me.RequestDeviceDisconnect()
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Marks the download as answered so the timer stops, and makes the next download ask again
    ''' before clearing entries.
    ''' </summary>
    Friend Overrides Sub OnDownloadBufferFillingStarted(ByVal Sender As Object, ByVal Args As TelviZa.Core.BufferEventArgs)
        Me.StopAndResetTimer()
        Me.ReceivedResponse = True
        Me.AlreadyAgreedToRemoveAllEntries = False
    End Sub

    ''' <summary>
    ''' Any 0xDD byte in a newly received chunk closes the download buffer and re-enables the logger
    ''' menu.
    ''' </summary>
    Friend Overrides Sub OnDownloadBufferFilling(ByVal Sender As Object, ByVal Args As TelviZa.Core.BufferEventArgs)
        Dim RecentlyAddedData As Byte() = Args.RecentlyAddedData

        For i As Integer = 0 To RecentlyAddedData.Length - 1
            'Check for Stopper-byte (0xDD)
            If RecentlyAddedData(i) = DownloadCommand.Stopper Then
                'Stop reading from device because there is no more data to read
                'Re-enable the log menu so it can be clicked again
                InternalDeviceDataLoggerMenu.Enabled = True
                Me.DownloadBuffer.IsOpen = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' A record starts at 0xAA (dBA) or 0xCC (dBC) and ends just before the next 0xAA or 0xCC, or
    ''' at 0xDD. The end byte is not part of the record. For example, a 0xAA at 0 followed by a 0xCC
    ''' at 20 gives a 20-byte record, and after RemoveRange the 0xCC is at 0. Whatever is left when
    ''' the loop ends is cleared.
    ''' </summary>
    Private Function ChopDownloadBufferIntoMessages() As List(Of Byte())
        ' chops the downloadBuffer into single messages
        ' and returns them as list

        ' delete processed data out of buffer
        Dim msgs As New List(Of Byte())
        Dim gotMessageStart As Boolean
        Dim gotMessageEnd As Boolean
        Dim msgStart As Integer
        Dim msgEnd As Integer

        SyncLock Me.DownloadBuffer
            ' exit if there are not at last 4 bytes left....
            Do While Me.DownloadBuffer.Count >= 4

                gotMessageStart = False
                gotMessageEnd = False

                ' get message start
                For index As Integer = 0 To Me.DownloadBuffer.Count - 1
                    If Me.DownloadBuffer(index) = DownloadCommand.dBA Or Me.DownloadBuffer(index) = DownloadCommand.dBC Then
                        msgStart = index
                        gotMessageStart = True
                        Exit For
                    End If
                Next

                ' get message end
                For index As Integer = msgStart + 1 To Me.DownloadBuffer.Count - 1
                    If Me.DownloadBuffer(index) = DownloadCommand.dBA Or Me.DownloadBuffer(index) = DownloadCommand.dBC Then
                        msgEnd = index
                        gotMessageEnd = True
                        Exit For
                    ElseIf Me.DownloadBuffer(index) = DownloadCommand.Stopper Then ' this is the end in our case
                        msgEnd = index
                        gotMessageEnd = True
                        Exit For
                    End If
                Next

                ' Do we got a full message?
                If gotMessageStart And gotMessageEnd Then

                    ' Yes, so create message
                    Dim lockedBuffer As Byte() = Me.DownloadBuffer.ToArray
                    Dim messageLength As Integer = msgEnd - msgStart
                    Dim message(messageLength - 1) As Byte

                    ' copy message from buffer
                    System.Buffer.BlockCopy(lockedBuffer, msgStart, message, 0, messageLength)
                    msgs.Add(message)
                    Me.DownloadBuffer.RemoveRange(msgStart, messageLength)
                End If

                If Me.DownloadBuffer.Count < 4 OrElse Not (gotMessageStart And gotMessageEnd) Then
                    Exit Do ' while loop
                End If

            Loop

            ' clear buffer, everything is fine...
            Me.DownloadBuffer.RemoveRange(0, Me.DownloadBuffer.Count)
        End SyncLock

        Return msgs
    End Function

    ''' <summary>
    ''' Filters the given list in place and returns that same list. Records of the unit being
    ''' dropped and records shorter than 11 bytes are removed. A record that starts with neither
    ''' 0xAA nor 0xCC throws.
    ''' </summary>
    Private Function SortOutMessages(ByVal iMessages As List(Of Byte()), ByVal delete_dBA_values As Boolean) As List(Of Byte())
        Dim dbChar As Byte
        Dim oMessages As List(Of Byte()) = iMessages

        ' AA = dBA   CC = dbC
        If delete_dBA_values Then
            dbChar = DownloadCommand.dBA
        Else
            dbChar = DownloadCommand.dBC
        End If

        ' check if processed data is ok:
        For index As Integer = 0 To oMessages.Count - 1
            ' A VB For loop evaluates its upper bound only once, so after removals the index can
            ' pass the end of the list; this check stops the loop before it reads past the last
            ' element.
            If index > oMessages.Count - 1 Then
                Exit For
            End If

            Dim msg() As Byte = oMessages(index)
            If msg(0) <> DownloadCommand.dBA And msg(0) <> DownloadCommand.dBC Then
                Throw New UnknownDataException(String.Format("Messages weren't parsed correctly. Message(0) = {0}", msg(0)))
            End If

            If msg(0) = dbChar Or msg.Length < 11 Then
                ' remove last message
                oMessages.RemoveAt(index)
                ' now correct index as we removed on element
                index -= 1
            End If
        Next

        Return oMessages
    End Function

    ''' <summary>
    ''' delete_dBA_values True keeps only dBC records, False keeps only dBA records. Record layout:
    ''' byte 0 is the unit, bytes 1 to 6 are the start date and time, byte 7 is the interval, and
    ''' the samples follow the first 0xAC.
    ''' </summary>
    Private Function PreProcessDownloadBuffer(ByVal delete_dBA_values As Boolean) As List(Of TelviZa_8005_LogData)

        Dim oListOfLogData As New List(Of TelviZa_8005_LogData)
        Dim iMessages As List(Of Byte()) = SortOutMessages(ChopDownloadBufferIntoMessages(), delete_dBA_values)

        ' Process the messages...
        For index As Integer = 0 To iMessages.Count - 1

            Dim msg As Byte() = iMessages(index)
            Dim msgTime As DateTime = Me.ExtractTime(msg)
            Dim unit As Byte
            Dim Interval As Byte

            ' default value
            If msg(0) = DownloadCommand.dBA Then
                unit = Command.dBA
            ElseIf msg(0) = DownloadCommand.dBC Then
                unit = Command.dBC
            Else
                Throw New UnknownDataException(String.Format("Unknown unit detected! Message(0) = ""{0}"" is not a valid unit.", msg(0)))
            End If

            ' the value which was logged every 2 seconds
            ' or whatever value is configured...
            Interval = msg(7)

            ' search for the download data start (0xAC) in this message
            Dim HasDataStart As Boolean = False
            Dim DataStart As Integer
            ' Position of the data start
            For position As Integer = 0 To (msg.Length - 1)
                ' look if there is an AC in this message as indicator for the data splitting
                If msg(position) = DownloadCommand.DownloadDataStart Then
                    HasDataStart = True
                    DataStart = position
                    Exit For
                End If
            Next

            ' yes, we have the data start position!
            If HasDataStart Then

                ' Values come in pairs after the first 0xAC. A trailing single byte is skipped by
                ' the check below.
                For position As Integer = DataStart + 1 To (msg.Length - 1) Step 2
                    If (position + 1) > (msg.Length - 1) Then
                        Exit For
                    End If

                    ' add increasing time for each different log value 
                    ' and make an according message
                    ' (send this data as a new message to client like in original software)

                    Dim logData As Byte() = {&HA5, unit, msg(position), msg(position + 1), 2, 14, 17, 64, 26}

                    ' The interval is added before the first sample is stored, so with a start of
                    ' 12:00:00 and an interval of 2 the samples get 12:00:02, 12:00:04, and so on.
                    msgTime = msgTime.AddSeconds(Interval)

                    Dim logDatagram As New TelviZa_8005_LogData(msgTime, unit, logData)
                    oListOfLogData.Add(logDatagram)

                Next

            End If

        Next

        Return oListOfLogData
    End Function

    Private Function ExtractTime(ByVal Message As Byte()) As DateTime

        Dim year As Integer
        Dim month As Integer
        Dim day As Integer
        Dim hour As Integer
        Dim minute As Integer
        Dim second As Integer

        ' The year is 2000 plus the BCD byte. Only Mod 4 is used for February, and months without
        ' a case get 30 days.
        year = ClipToBoundaries(2000 + DecodeBcd(Message(1)), 0, 9999)
        month = ClipToBoundaries(DecodeBcd(Message(2)), 1, 12)
        day = DecodeBcd(Message(3))
        Dim lastDayOfMonth As Integer = 30 ' lastDayOfMonth set to 30 by default
        If month = 2 Then
            If year Mod 4 = 0 Then
                lastDayOfMonth = 29
            Else
                lastDayOfMonth = 28
            End If
        ElseIf (month = 1) Or (month = 3) Or (month = 5) Or (month = 7) Or (month = 8) Or (month = 10) Or (month = 12) Then
            lastDayOfMonth = 31
        End If

        day = ClipToBoundaries(day, 0, lastDayOfMonth)

        ' hour
        ' don't know why but it is:
        Dim startTimeHour As Byte = Message(4)

        ' The hour byte is not plain BCD: bits 0 to 3 give the units, bit 4 adds 10 and bit 5 adds
        ' 12. For example 0x11 gives 1 + 10 = 11, 0x21 gives 1 + 12 = 13 and 0x31 gives 1 + 10 +
        ' 12 = 23.
        hour = ((startTimeHour And 15) + ((startTimeHour And 16) >> 4) * 10 + ((startTimeHour And 32) >> 5) * 12)
        hour = ClipToBoundaries(hour, 0, 23)

        minute = ClipToBoundaries(DecodeBcd(Message(5)), 0, 59)
        second = ClipToBoundaries(DecodeBcd(Message(6)), 0, 59)

        Return (New DateTime(year, month, day, hour, minute, second))
    End Function

    Private Sub ProcessDownloadBuffer()

        Dim oListOfLogData As List(Of TelviZa_8005_LogData)
        Dim found_dBA_start As Boolean = False
        Dim found_dBC_start As Boolean = False
        Dim d As Byte

        ' This unit scan has to run before PreProcessDownloadBuffer, because
        ' ChopDownloadBufferIntoMessages empties DownloadBuffer. Any 0xAA or 0xCC byte anywhere in
        ' the buffer counts here.
        For Each d In Me.DownloadBuffer
            If Not found_dBA_start AndAlso (d = DownloadCommand.dBA) Then
                found_dBA_start = True
            End If
            If Not found_dBC_start AndAlso (d = DownloadCommand.dBC) Then
                found_dBC_start = True
            End If
        Next

        If found_dBA_start And found_dBC_start Then

            Dim response As DialogResult = 0
            response = MessageBox.Show(App.L("Devices.TelviZa8005.FoundBothUnits.Message"), App.L("Devices.TelviZa8005.FoundBothUnits.Header"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
            Me.RequestWarningStateChange(36)

            ' Cancel drops the whole download, Yes keeps dBC, and any other answer keeps dBA.
            If (response = DialogResult.Cancel) Then
                oListOfLogData = Nothing
                Canceled = True
            ElseIf (response = DialogResult.Yes) Then
                oListOfLogData = PreProcessDownloadBuffer(True)
            Else
                oListOfLogData = PreProcessDownloadBuffer(False)
            End If

        Else
            ' With only one unit present, the other unit is dropped. With neither present, False
            ' is passed and 0xCC records are dropped.
            oListOfLogData = PreProcessDownloadBuffer(found_dBC_start)
        End If

        If Not Canceled Then

            For Each logData As TelviZa_8005_LogData In oListOfLogData
                Me.RequestWarningStateChange(36)

                ' Each sample gets its own device instance, because a device is constructed from
                ' its raw frame bytes.
                Dim newDevice As New TelviZa_8005(logData.DataPoint)

                Me.ManualDataEntry(newDevice, logData.Time)
            Next
            Application.DoEvents()
        Else
            ' Reset so the next download is not skipped.
            Canceled = False
        End If
    End Sub

End Class
End Namespace
