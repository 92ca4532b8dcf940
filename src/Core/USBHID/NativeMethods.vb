Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports TelviZa.Core.USBHID.NativeTypes

Namespace Core.USBHID
    ''' <summary>
    ''' setupapi, kernel32, user32 and hid.dll calls of HidManager. Without these DLLs (Mono on
    ''' Linux) they throw, and HidManager's callers catch that.
    ''' </summary>
    <ComVisible(False)>
    Friend NotInheritable Class NativeMethods
        ''' <summary>
        ''' The device interface class of HID devices (what HidD_GetHidGuid returns).
        ''' </summary>
        Friend Shared ReadOnly HIDGuid As Guid = New Guid("4D1E55B2-F16F-11CF-88CB-001111000030")

        ''' <summary>
        ''' Filter type that asks for events of a single device interface class, the one given in
        ''' ClassGuid.
        ''' </summary>
        Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
        ''' <summary>
        ''' The recipient is a window, so events arrive as WM_DEVICECHANGE messages in that window's
        ''' procedure.
        ''' </summary>
        Private Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = 0

        ''' <summary>
        ''' DEV_BROADCAST_DEVICEINTERFACE as a filter; the name is not used.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure DevBroadcastDeviceInterface
            ''' <summary>
            ''' Marshal.SizeOf gives 32 here. Three Integers (12 bytes), the Guid (16) and the Short
            ''' (2) make 30, which is padded up to a multiple of 4.
            ''' </summary>
            Public Size As Integer
            Public DeviceType As Integer
            Public Reserved As Integer
            Public ClassGuid As Guid
            ''' <summary>
            ''' Stands for the start of a variable-length name. As a filter it stays 0.
            ''' </summary>
            Public Name As Short
        End Structure

        ''' <summary>
        ''' The handle of the last registration, for UnregisterForUsbEvents.
        ''' </summary>
        Private Shared NotificationHandle As IntPtr

        ''' <summary>
        ''' Asks for WM_DEVICECHANGE messages to hWnd for devices of the interface class. Returns
        ''' the notification handle, or zero on failure.
        ''' </summary>
        Friend Shared Function RegisterForUsbEvents(ByVal hWnd As IntPtr, ByVal classGuid As Guid) As IntPtr
            ' Only size, device type and class are set; Reserved and Name keep their zero
            ' defaults.
            Dim Filter As New DevBroadcastDeviceInterface With {
                .Size = Marshal.SizeOf(GetType(DevBroadcastDeviceInterface)),
                .DeviceType = DBT_DEVTYP_DEVICEINTERFACE,
                .ClassGuid = classGuid}
            ' The shared field keeps only the latest handle. A second registration replaces the
            ' first handle, and only the newer registration can then be ended here. A failed call
            ' stores zero.
            NotificationHandle = RegisterDeviceNotification(hWnd, Filter, DEVICE_NOTIFY_WINDOW_HANDLE)
            Return NotificationHandle
        End Function

        ''' <summary>
        ''' Ends the last registration. hWnd is not needed for that.
        ''' </summary>
        Friend Shared Function UnregisterForUsbEvents(ByVal hWnd As IntPtr) As Boolean
            ' Before any registration the field is still IntPtr.Zero.
            Return UnregisterDeviceNotification(NotificationHandle)
        End Function

        ''' <summary>
        ''' ByRef passes the filter structure by address, as the native call expects.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)>
        Private Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByRef NotificationFilter As DevBroadcastDeviceInterface, ByVal Flags As Integer) As IntPtr
        End Function

        <DllImport("user32.dll", SetLastError:=True)>
        Private Shared Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' CharSet.Auto selects the Unicode entry point on Windows NT. On failure the result is
        ''' InvalidHandleValue (-1), not zero. A list obtained here must later be freed with
        ''' SetupDiDestroyDeviceInfoList.
        ''' </summary>
        <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Friend Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As String, ByVal hwndParent As IntPtr, ByVal Flags As Integer) As IntPtr
        End Function

        ''' <summary>
        ''' Called with MemberIndex 0, 1, 2 and so on; False marks the end of the list or an error.
        ''' DeviceInterfaceData needs cbSize set, so create it with New(True).
        ''' </summary>
        <DllImport("setupapi.dll", SetLastError:=True)>
        Friend Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As UInteger, ByRef DeviceInterfaceData As DeviceInterfaceData) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' IntPtr form for the first call. Passed IntPtr.Zero and a size of 0, it fails but writes
        ''' RequiredSize, the buffer size the detail needs.
        ''' </summary>
        <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Friend Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As DeviceInterfaceData, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As UInteger, ByRef RequiredSize As UInteger, ByVal DeviceInfoData As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Structure form for the second call. A DeviceInterfaceDetailData made with New(True)
        ''' receives the device path. Its CharSet.Auto matches this declaration's, so both sides
        ''' agree on the character width.
        ''' </summary>
        <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Friend Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As DeviceInterfaceData, ByRef DeviceInterfaceDetailData As DeviceInterfaceDetailData, ByVal DeviceInterfaceDetailDataSize As UInteger, ByRef RequiredSize As UInteger, ByVal DeviceInfoData As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Frees the list that SetupDiGetClassDevs returned. Call it once the device interfaces
        ''' have been read.
        ''' </summary>
        <DllImport("setupapi.dll", SetLastError:=True)>
        Friend Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' DesiredAccess is UInteger because GENERIC_READ has the top bit set. The IntPtr result is
        ''' InvalidHandleValue on failure; any other handle must be closed with CloseHandle.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Friend Shared Function CreateFile(ByVal FileName As String, ByVal DesiredAccess As UInteger, ByVal ShareMode As Integer, ByVal SecurityAttributes As IntPtr, ByVal CreationDisposition As Integer, ByVal FlagsAndAttributes As Integer, ByVal TemplateFile As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll", SetLastError:=True)>
        Friend Shared Function CloseHandle(ByVal Handle As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Preparsed data obtained here must be given back with HidD_FreePreparsedData once
        ''' HidP_GetCaps has read it.
        ''' </summary>
        <DllImport("hid.dll", SetLastError:=True)>
        Friend Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As IntPtr, ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Returns a status code as an Integer, not a Boolean success flag.
        ''' </summary>
        <DllImport("hid.dll", SetLastError:=True)>
        Friend Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HidCaps) As Integer
        End Function

        <DllImport("hid.dll", SetLastError:=True)>
        Friend Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Takes a SafeFileHandle, unlike the IntPtr calls above. The first byte of ReportBuffer is
        ''' the report ID.
        ''' </summary>
        <DllImport("hid.dll", SetLastError:=True)>
        Friend Shared Function HidD_SetFeature(ByVal HidDeviceObject As SafeFileHandle, ByVal ReportBuffer As Byte(), ByVal ReportBufferLength As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function
    End Class
End Namespace
