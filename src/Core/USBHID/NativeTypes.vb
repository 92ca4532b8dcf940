Imports System.Runtime.InteropServices

Namespace Core.USBHID
    ''' <summary>
    ''' Constants and structures of setupapi, kernel32, user32 and hid.dll that HidManager uses.
    ''' </summary>
    <ComVisible(False)>
    Friend NotInheritable Class NativeTypes
        ''' <summary>
        ''' The -1 handle that CreateFile and SetupDiGetClassDevs return on failure. Test their
        ''' results against this value, not against IntPtr.Zero.
        ''' </summary>
        Friend Shared ReadOnly InvalidHandleValue As IntPtr = New IntPtr(-1)

        ''' <summary>
        ''' The wParam of this message carries the event. The two DBT_ values below mark the arrival
        ''' of a device and its completed removal.
        ''' </summary>
        Friend Const WM_DEVICECHANGE As Integer = &H219
        Friend Const DBT_DEVICEARRIVAL As Integer = &H8000
        Friend Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
        ''' <summary>
        ''' Combined with Or when listing devices, to get only present devices, by interface class.
        ''' </summary>
        Friend Const DIGCF_PRESENT As Integer = &H2
        Friend Const DIGCF_DEVICEINTERFACE As Integer = &H10
        ''' <summary>
        ''' The value is above Integer.MaxValue, hence UInteger. GENERIC_READ Or GENERIC_WRITE gives
        ''' &amp;HC0000000UI for read-write access.
        ''' </summary>
        Friend Const GENERIC_READ As UInteger = &H80000000UI
        Friend Const GENERIC_WRITE As UInteger = &H40000000UI
        Friend Const OPEN_EXISTING As Integer = 3
        Friend Const FILE_FLAG_OVERLAPPED As Integer = &H40000000

        ''' <summary>
        ''' SP_DEVICE_INTERFACE_DATA. New(True) sets cbSize, which setupapi checks.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure DeviceInterfaceData
            ''' <summary>
            ''' Marshal.SizeOf gives 28 in a 32-bit process (4 + 16 + 4 + 4). In a 64-bit process it
            ''' gives 32, where Reserved takes 8 bytes.
            ''' </summary>
            Public cbSize As Integer
            Public Guid As Guid
            Public Flags As Integer
            Public Reserved As IntPtr
            ''' <summary>
            ''' A VB structure cannot declare a parameterless constructor. The argument only selects
            ''' this one and is never read.
            ''' </summary>
            Friend Sub New(ByVal init As Boolean)
                cbSize = Marshal.SizeOf(GetType(DeviceInterfaceData))
            End Sub
        End Structure

        ''' <summary>
        ''' SP_DEVICE_INTERFACE_DETAIL_DATA with room for a 256-character path. cbSize is the size
        ''' of the fixed part: 8 on x64, else 4 plus one character.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
        Friend Structure DeviceInterfaceDetailData
            Public cbSize As Integer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)>
            Public DevicePath As String
            Friend Sub New(ByVal init As Boolean)
                ' In a 32-bit Unicode process this gives 4 + 2 = 6. The value is the size of the
                ' fixed part, not of this whole structure.
                cbSize = If(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize)
            End Sub
        End Structure

        ''' <summary>
        ''' HIDP_CAPS.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure HidCaps
            ''' <summary>
            ''' These Shorts stand for unsigned 16-bit fields, so values from &amp;H8000 up read as
            ''' negative. For example, a usage page of &amp;HFF00 reads as -256.
            ''' </summary>
            Public Usage As Short
            Public UsagePage As Short
            Public InputReportByteLength As Short
            Public OutputReportByteLength As Short
            Public FeatureReportByteLength As Short
            ''' <summary>
            ''' The 17 reserved Shorts keep the counts below at their native offsets, making the
            ''' whole structure 64 bytes.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)>
            Public Reserved() As Short
            Public NumberLinkCollectionNodes As Short
            Public NumberInputButtonCaps As Short
            Public NumberInputValueCaps As Short
            Public NumberInputDataIndices As Short
            Public NumberOutputButtonCaps As Short
            Public NumberOutputValueCaps As Short
            Public NumberOutputDataIndices As Short
            Public NumberFeatureButtonCaps As Short
            Public NumberFeatureValueCaps As Short
            Public NumberFeatureDataIndices As Short
        End Structure
    End Class
End Namespace
