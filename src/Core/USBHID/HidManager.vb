' Finds and talks to one USB HID device, identified by vendor and product ID, through Win32
' SetupDi, HID and file calls. The class inherits NativeWindow to get a hidden window handle that
' receives device-change messages. Creating that handle registers for USB notifications and scans
' once; each later arrival or removal message rescans. A match stores DevicePath and, with
' AutoConnect set, Connect opens the device, reads its report sizes and starts a read loop that
' raises DataReceived for each input report until Disconnect. Write sends data as a feature
' report. FileHandle, FileStream, DevicePath and _IsConnected are shared across these paths and
' reset together by Disconnect.
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports TelviZa.Core.USBHID.NativeMethods
Imports TelviZa.Core.USBHID.NativeTypes

Namespace Core.USBHID
    <ComVisible(False)>
    Friend NotInheritable Class HidManager
        Inherits NativeWindow
        Implements IDisposable
        ''' <summary>
        ''' This GUID is shared by all instances and used for both the notification registration and
        ''' the device enumeration.
        ''' </summary>
        Private Shared HidGuid As Guid = NativeMethods.HIDGuid

        Friend Event DeviceAttached As EventHandler
        Friend Event DeviceRemoved As EventHandler

        Friend Event Connected As EventHandler
        Friend Event Disconnected As EventHandler
        Friend Event DataReceived As EventHandler(Of DataEventArgs)
        Friend Event DataSend As EventHandler(Of DataEventArgs)

        Friend ReadOnly VendorID As UInteger
        Friend ReadOnly ProductID As UInteger
        ''' <summary>
        ''' When True, a matching device found by CheckForDevice is connected at once.
        ''' </summary>
        Friend AutoConnect As Boolean = True

        Private _IsConnected As Boolean
        Private DevicePath As String
        ''' <summary>
        ''' The handle starts out invalid, so Disconnect's validity check skips CloseHandle until
        ''' Connect has opened something.
        ''' </summary>
        Private FileHandle As IntPtr = NativeTypes.InvalidHandleValue
        Private InputReportLength As Integer
        Private OutputReportLength As Integer
        Private FileStream As IO.FileStream

        ''' <summary>
        ''' CreateHandle registers for notifications and scans, so a device that is already attached
        ''' may be connected during construction. Connected raised then reaches no handler, because
        ''' none can be attached before New returns.
        ''' </summary>
        Friend Sub New(ByVal VendorID As UInteger, ByVal ProductID As UInteger)
            MyBase.New()
            Me.VendorID = VendorID
            Me.ProductID = ProductID
            Me.CreateHandle(New CreateParams())
        End Sub

        ''' <summary>
        ''' Disconnect runs first so that the device handle and stream are closed before the window
        ''' handle is released.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
            ReleaseHandle()
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Registration needs the window handle, so the base call must come first. A zero or
        ''' invalid registration status throws before any scan is made.
        ''' </summary>
        Public Overrides Sub CreateHandle(ByVal cp As CreateParams)
            MyBase.CreateHandle(cp)
            Dim status As IntPtr = RegisterForUsbEvents(Handle, HidGuid)
            If status = IntPtr.Zero OrElse status = NativeTypes.InvalidHandleValue Then Throw New HidException("Can't register for USB events!")
            CheckForDevice()
        End Sub

        ''' <summary>
        ''' Unregistering uses the window handle, so it happens before the base call destroys that
        ''' handle.
        ''' </summary>
        Public Overrides Sub DestroyHandle()
            UnregisterForUsbEvents(Handle)
            MyBase.DestroyHandle()
        End Sub

        <DebuggerStepThrough()>
        Protected Overrides Sub WndProc(ByRef m As Message)
            MyBase.WndProc(m)

            If m.Msg = WM_DEVICECHANGE Then
                Select Case m.WParam.ToInt32
                    Case DBT_DEVICEARRIVAL
                        RaiseEvent DeviceAttached(Me, EventArgs.Empty)
                        CheckForDevice()
                    Case DBT_DEVICEREMOVECOMPLETE
                        RaiseEvent DeviceRemoved(Me, EventArgs.Empty)
                        CheckForDevice()
                End Select
            End If
        End Sub

        Friend ReadOnly Property DevicePresent() As Boolean
            Get
                Return Not String.IsNullOrEmpty(DevicePath)
            End Get
        End Property
        Friend ReadOnly Property IsConnected() As Boolean
            Get
                Return _IsConnected
            End Get
        End Property

        Friend Function CheckForDevice() As TriState
            ' IDs are written as four lowercase hex digits. For example, VendorID &H1234 and
            ' ProductID &HAB give "vid_1234&pid_00ab", which is later searched for
            ' case-insensitively inside each device path.
            Dim match As String = String.Format(App.ICul, "vid_{0:x4}&pid_{1:x4}", VendorID, ProductID)

            'Get the guid and give it to SetupDiGetClassDevs
            'Flags == Present devices & Device Interface (not device driver)
            Dim DeviceInfoSet As IntPtr = SetupDiGetClassDevs(HidGuid, Nothing, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
            Console.WriteLine("InfoSet:" & vbTab & DeviceInfoSet.ToString())

            Try
                'dll isn't c++ so we need to create a new DeviceInterfaceData param with dwSize, then loop until no more devices
                Dim found As Boolean = False
                ' Interfaces are enumerated from index 0 upward until SetupDiEnumDeviceInterfaces
                ' returns False.
                Dim MemberIndex As UInteger = 0
                Dim DevIntfData As DeviceInterfaceData = New DeviceInterfaceData(True)
                While (SetupDiEnumDeviceInterfaces(DeviceInfoSet, IntPtr.Zero, HidGuid, MemberIndex, DevIntfData))
                    'Create a structure for the device interface detail data
                    Dim interfaceDetail As DeviceInterfaceDetailData = New DeviceInterfaceDetailData(True)
                    ' The size query fills requiredSize, and the second call then uses it as the
                    ' buffer size.
                    Dim requiredSize As UInteger = 0
                    'First call to get the required size. This should "fail" and require size populated
                    'Second call to get the actual info
                    If Not SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, DevIntfData, IntPtr.Zero, 0, requiredSize, IntPtr.Zero) AndAlso
                       SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, DevIntfData, interfaceDetail, requiredSize, requiredSize, IntPtr.Zero) AndAlso
                       interfaceDetail.DevicePath.IndexOf(match, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        'There is one and we should just return the path
                        found = True
                        ' The first matching interface wins, and Connect opens its path.
                        DevicePath = interfaceDetail.DevicePath
                        Console.WriteLine("DevicePath:" & vbTab & interfaceDetail.DevicePath)
                        'Connect() on found device if AutoConnect is set to True
                        If AutoConnect Then
                            Connect()
                        End If
                        ' The Finally block still frees the device info list on this early return.
                        Return TriState.True
                    End If
                    MemberIndex += 1UI 'Try again.
                End While
                'No device found: a device that was connected has gone, so its link is closed.
                Disconnect()
                Return If(found, TriState.UseDefault, TriState.False)
            Catch ex As Exception
                ' Any failure in the scan, including one from Connect, is rethrown as a
                ' HidException with the last Win32 error appended.
                Throw HidException.GenerateWithWinError(ex.ToString)
            Finally
                SetupDiDestroyDeviceInfoList(DeviceInfoSet)
            End Try
        End Function

        Friend Sub Connect()
            ' When already connected, the call is a no-op, so repeated arrival scans never reopen
            ' the device.
            If _IsConnected Then Exit Sub

            ' Share mode 0 opens the device exclusively. The overlapped flag matches the
            ' asynchronous FileStream created below.
            FileHandle = CreateFile(DevicePath, GENERIC_READ Or GENERIC_WRITE, 0, _
                            IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_OVERLAPPED, IntPtr.Zero)

            ' A zero or invalid handle means the open failed, and the thrown message carries the
            ' Win32 error.
            If FileHandle = IntPtr.Zero OrElse FileHandle = NativeTypes.InvalidHandleValue Then
                Disconnect()
                Throw HidException.GenerateWithWinError("Failed to create device file. Did you call CheckForDevice first?")
            End If

            Dim ptrPreparsedData As IntPtr
            If Not HidD_GetPreparsedData(FileHandle, ptrPreparsedData) Then
                Disconnect()
                Throw HidException.GenerateWithWinError("GetPreparsedData failed")
            End If

            Try
                'Now that have the preparsed data we can have at the raw lengths
                Dim hidCapability As HidCaps = New HidCaps()
                ' The capabilities supply the input and output report sizes in bytes.
                HidP_GetCaps(ptrPreparsedData, hidCapability)

                InputReportLength = hidCapability.InputReportByteLength
                OutputReportLength = hidCapability.OutputReportByteLength

                ' Because ownsHandle is False, the stream does not own FileHandle; Disconnect
                ' closes it explicitly. The stream's buffer size equals one input report, and
                ' isAsync is True to match the overlapped open.
                FileStream = New IO.FileStream(New SafeFileHandle(FileHandle, False), IO.FileAccess.ReadWrite, InputReportLength, True)
                _IsConnected = True
                ' Connected is raised before the first read is queued.
                RaiseEvent Connected(Me, EventArgs.Empty)
                BeginAsyncRead()
            Catch ex As Exception
                Throw HidException.GenerateWithWinError("Failed to get the detailed data from the hid.")
            Finally
                ' The preparsed data is freed on every path once it has been obtained, including
                ' when an exception is thrown.
                HidD_FreePreparsedData(ptrPreparsedData)
            End Try
        End Sub

        Friend Sub Disconnect()
            If Not _IsConnected Then Exit Sub
            ' The raw handle is closed before the stream, so closing the stream may raise an
            ' IOException, which is swallowed below while any other exception is rethrown.
            If FileHandle <> IntPtr.Zero AndAlso FileHandle <> NativeTypes.InvalidHandleValue Then
                CloseHandle(FileHandle)
                FileHandle = NativeTypes.InvalidHandleValue
            End If

            Try
                If FileStream IsNot Nothing Then
                    FileStream.Close()
                    FileStream.Dispose()
                    FileStream = Nothing
                End If
            Catch ex1 As IO.IOException
            Catch
                Throw
            End Try

            _IsConnected = False
            ' Clearing the path makes DevicePresent False until a later scan finds the device
            ' again.
            DevicePath = String.Empty
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub

        Private Sub BeginAsyncRead()
            ' A new buffer of one input report is made for each read and passed as the async
            ' state. As a result, ReadCompleted gets that same array, and an array handed to
            ' DataReceived earlier is not overwritten.
            Dim iData(InputReportLength - 1) As Byte
            FileStream.BeginRead(iData, 0, InputReportLength, AddressOf ReadCompleted, iData)
        End Sub
        ''' <summary>
        ''' This callback runs on an I/O completion thread, so DataReceived and any Disconnected
        ''' raised here reach handlers off the window thread.
        ''' </summary>
        Private Sub ReadCompleted(ByVal iResult As IAsyncResult)
            'Grab the data passed in iResult

            Dim iData() As Byte = DirectCast(iResult.AsyncState, Byte())
            'Can happen during shutdown
            Try
                ' A read still pending when Disconnect ran completes here and is abandoned without
                ' EndRead.
                If Not _IsConnected OrElse FileStream Is Nothing Then
                    Exit Sub
                End If
                'Complete the pending read
                Try
                    FileStream.EndRead(iResult)
                    ' The whole input-report buffer is passed on, whatever byte count EndRead
                    ' returns.
                    RaiseEvent DataReceived(Me, New DataEventArgs(iData))
                Catch ex1 As OperationCanceledException
                    Disconnect()
                Finally
                    ' Re-arming here keeps exactly one read outstanding. The loop ends once a
                    ' disconnect has cleared _IsConnected.
                    If _IsConnected Then
                        BeginAsyncRead()
                    End If
                End Try
            Catch ex1 As IO.IOException
                ' IOExceptions from EndRead or from re-arming the read end the connection instead
                ' of propagating.
                Disconnect()
            End Try
        End Sub

        ''' <summary>
        ''' Data is sent through HidD_SetFeature as a feature report, not written through the
        ''' stream, and its whole length is the report size. When not connected, the IOException is
        ''' thrown outside the Try, so it reaches the caller.
        ''' </summary>
        Friend Sub Write(ByVal Data() As Byte)
            If Not _IsConnected Then
                Throw New IO.IOException("Not connected!")
            Else
                Try
                    If Not HidD_SetFeature(FileStream.SafeFileHandle, Data, Data.Length) Then
                        ' Win32Exception picks up the last Win32 error, and the general handler
                        ' below wraps it in a plain Exception.
                        Throw New ComponentModel.Win32Exception
                    End If
                Catch ex As IO.IOException
                    Disconnect()
                Catch ex As Exception
                    Throw New Exception("Problem with USB connection :(", ex)
                End Try
            End If
        End Sub
    End Class
End Namespace
