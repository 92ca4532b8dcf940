' Bridges a serial port to a CC2540 BLE dongle. Construction clears the dongle's link, starts a
' 120-second timeout and prepares a 3-second wait timer. DoConnect opens the port, starts the hal
' object's receive thread and sends GAP_DeviceInit. Bytes read from the port are queued to the hal
' object, whose events then drive connection state, scan results, the discovered-device list and
' incoming data. For incoming data, the selected device pre-processes the bytes and
' FrameConstructor turns them into a frame. SetChosenDevice hands the selected address to the hal
' object, and StartEstablishing and StartScan delegate to it.
Imports System.Threading
Imports TelviZa.Core

Namespace Connection
    Friend NotInheritable Class BLE
        Inherits Serial

        Friend Sub New(Form As Form)
            MyBase.New(Form)
            Initialization()
        End Sub

        Friend Sub New(Form As Form, dbgLevel As UInt16)
            MyBase.New(Form)
            Initialization(dbgLevel)
        End Sub

        ''' <summary>
        ''' Both constructors end here, and dbgLevel defaults to 0. The hal object is created and
        ''' its link terminated before any port is opened.
        ''' </summary>
        Private Sub Initialization(Optional dbgLevel As UInt16 = 0)
            halCC2540 = New CC2540.halCC2540(dbgLevel)
            halCC2540.TerminateBLEconn()
            halCC2540.TerminateBLEconn()
            halCC2540.TerminateBLEconn()

            ' Puts ChosenDevice into its unset form until SetChosenDevice replaces it.
            ChosenDevice.Number = Integer.MinValue
            ChosenDevice.Address = String.Empty
            ChosenDevice.Name = String.Empty

            ' The intervals are in seconds but Timers.Timer takes milliseconds, so 120 becomes
            ' 120000 ms. The timeout runs from construction, so an object that is still
            ' unconnected after 120 s is disposed.
            TimeOutTimer.Interval = TimeOutInterval * 1000
            TimeOutTimer.Start()
            ' Only the interval is set here; the first device added to DiscoveredDevices starts
            ' this timer.
            WaitForAdditionalDeviceTimer.Interval = WaitForAdditionalDeviceInterval * 1000
        End Sub

        ''' <summary>
        ''' Ends the BLE link on the dongle before the base class disposes.
        ''' </summary>
        Friend Overrides Sub Dispose()
            halCC2540.TerminateBLEconn()
            MyBase.Dispose()
        End Sub

        Protected Overrides Sub DoConnect(ByVal ConnectionString As String)
            _ConnectionString = ConnectionString
            MyBase.DoConnect(ConnectionString)
            ' The receive thread must be running before GAP_DeviceInit is sent, so the reply can
            ' be processed. The loop polls every 100 ms until the thread reports alive.
            halCC2540.thrdRxProc = New Thread(AddressOf halCC2540.ProcessRxProc)
            halCC2540.thrdRxProc.IsBackground = True
            halCC2540.thrdRxProc.Start()
            While (Not halCC2540.thrdRxProc.IsAlive)
                Thread.Sleep(100)
            End While

            ' The pending state is set before the command goes out, so it is already in place when
            ' the reply arrives.
            halCC2540.stateInit = CC2540.halCC2540.stateInitType.DevInit_GAP_DeviceInit_pending
            halCC2540.SendGAP_DeviceInit(GAP_DeviceInit)
        End Sub

        ''' <summary>
        ''' Bytes are not parsed here. They are queued into the hal command handler, and the decoded
        ''' results come back as halCC2540 events.
        ''' </summary>
        Friend Overrides Sub HandleDataReceived()
            Dim Data As Byte() = ReadExisting()
            If Data.Length Then halCC2540.CmdBLE.EnQueueData(Data)
        End Sub

#Region "Events"

#Region "halCC2540"
        Private WithEvents halCC2540 As CC2540.halCC2540

        Private Sub halCC2540_Connected(sender As Object, e As EventArgs) Handles halCC2540.Connected
            DeviceIsConnected = True
            RaiseConnected()
        End Sub

        Private Sub halCC2540_Disconnected(sender As Object, e As EventArgs) Handles halCC2540.Disconnected
            DeviceIsConnected = False
            ' Disposing is raised before Disconnected, so its listeners run while
            ' DeviceIsConnected is already False.
            RaiseEvent Disposing(Me, EventArgs.Empty)
            RaiseDisconnected()
        End Sub

        ''' <summary>
        ''' During a download, raw bytes go straight to OnDownloadDataReceived and skip
        ''' pre-processing and troubleshooting capture. Otherwise a Nothing pre-processing result
        ''' raises no DataReceived, but the raw bytes are still recorded.
        ''' </summary>
        Private Sub HandleRxDataEvent(sender As Object, e As CC2540.halCC2540.eventRxDataEventArgs) Handles halCC2540.eventRxData
            If App.SelectedDevice.IsDownloading Then
                OnDownloadDataReceived(e.Data)
                Return
            End If

            Dim PreProcessedData As Byte() = Nothing

            PreProcessedData = App.SelectedDevice.PreProcessData(e.Data)

            If TroubleshootReportModule.IsRunning Then
                TroubleshootReportModule.AddRawData(e.Data)
                TroubleshootReportModule.AddPreProcessedData(PreProcessedData)
            End If

            If PreProcessedData IsNot Nothing Then OnDataReceived(CType(FrameConstructor.Invoke(New Object() {PreProcessedData}), Devices.Device))
        End Sub

        Private Sub HandleEventScanDone(sender As Object, e As CC2540.halCC2540.eventScanDoneEventArgs) Handles halCC2540.eventScanDone
            OnDeviceListScanDone(sender, e.Data)
        End Sub

        ''' <summary>
        ''' Duplicate and invalid addresses are dropped, and Number is the list index. The first
        ''' device gets 0 and starts the wait timer; a second gets 1, and count 2 ends the wait at
        ''' once. Listeners are notified on every call, even when nothing was added.
        ''' </summary>
        Private Sub HandleEventAddDiscoveredDeviceToList(ByVal Sender As Object, deviceInfo As App.DiscoveredDeviceDescription) Handles halCC2540.AddDiscoveredDeviceToList
            If Not DiscoveredDeviceDescriptionListContainsAddress(deviceInfo.Address) And App.DiscoveredDeviceDescription.IsValidBleAddress(deviceInfo.Address) Then
                deviceInfo.Number = DiscoveredDevices.Count
                DiscoveredDevices.Add(deviceInfo)
            End If
            ' While the count stays above 1, each later call raises WaitedForAdditionalDevices
            ' again.
            If DiscoveredDevices.Count = 1 And WaitForAdditionalDeviceTimer IsNot Nothing And Not WaitForAdditionalDeviceTimerIsSet Then
                WaitForAdditionalDeviceTimer.Start()
                WaitForAdditionalDeviceTimerIsSet = True
            ElseIf DiscoveredDevices.Count > 1 Then
                HandleAdditionalDevicesDiscovered()
            End If
            RaiseEvent DiscoveredDevicesListUpdated(Me, EventArgs.Empty)
        End Sub
#End Region

#Region "From class MyTimer"
        Friend WithEvents TimeOutTimer As New Timers.Timer
        Friend DeviceIsConnected As Boolean = False
        Friend WithEvents WaitForAdditionalDeviceTimer As New Timers.Timer
        Friend WaitForAdditionalDeviceTimerIsSet As Boolean

        ''' <summary>
        ''' Fires once, because the timer is stopped and closed first. The timeout event is raised
        ''' whether or not a device connected, but only an unconnected object disposes itself.
        ''' </summary>
        Private Sub HandleTimeOutOccured() Handles TimeOutTimer.Elapsed
            TimeOutTimer.Stop()
            TimeOutTimer.Close()
            RaiseEvent TimeOutOccured(Me, EventArgs.Empty)
            If Not DeviceIsConnected Then Dispose()
        End Sub

        ''' <summary>
        ''' Runs either when the 3-second wait elapses or directly from the discovery handler once a
        ''' second device appears.
        ''' </summary>
        Private Sub HandleAdditionalDevicesDiscovered() Handles WaitForAdditionalDeviceTimer.Elapsed
            WaitForAdditionalDeviceTimer.Stop()
            WaitForAdditionalDeviceTimer.Dispose()
            RaiseEvent WaitedForAdditionalDevices(Me, EventArgs.Empty)
        End Sub
#End Region

        Public Event DiscoveredDevicesListUpdated(sender As Object, args As EventArgs)
        Public Event WaitedForAdditionalDevices(sender As Object, args As EventArgs)
        Public Event TimeOutOccured(sender As Object, args As EventArgs)
        Public Event Disposing(sender As Object, args As EventArgs)

#End Region

        Friend GAP_DeviceInit As New CC2540.HCICmds.GAPCmds.GAP_DeviceInit
        Friend UTIL_Reset As New CC2540.HCICmds.UTILCmds.UTIL_Reset

        Const TimeOutInterval As Double = 120
        Const WaitForAdditionalDeviceInterval As Double = 3

        Friend _ConnectionString As String
        ''' <summary>
        ''' Filled only by the discovery handler; each entry's Number equals its index.
        ''' </summary>
        Public ReadOnly DiscoveredDevices As New List(Of App.DiscoveredDeviceDescription)
        Private ChosenDevice As App.DiscoveredDeviceDescription

        Public Sub SetChosenDevice(Device As App.DiscoveredDeviceDescription)
            ChosenDevice = Device
            halCC2540.ChosenDeviceAddress = Device.Address
        End Sub
        Public Function IsChosenDeviceSet() As Boolean
            Return ChosenDevice.IsValid
        End Function
        Public ReadOnly Property ChosenDeviceName As String
            Get
                Return ChosenDevice.Name
            End Get
        End Property

        ''' <summary>
        ''' A linear scan using exact, case-sensitive string comparison of addresses.
        ''' </summary>
        Private Function DiscoveredDeviceDescriptionListContainsAddress(DeviceAddr As String) As Boolean
            For Each device As App.DiscoveredDeviceDescription In DiscoveredDevices
                If device.Address = DeviceAddr Then Return True
            Next
            Return False
        End Function

        Friend Sub StartEstablishing()
            halCC2540.StartEstablishing
        End Sub

        Friend Sub StartScan()
            halCC2540.AutoScan
        End Sub
    End Class
End Namespace
