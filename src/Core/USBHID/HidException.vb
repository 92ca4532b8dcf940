' Exception type for HID failures, with a helper that appends the last Win32 error code to the
' message.
Namespace Core.USBHID
    <Serializable>
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend Class HidException
        Inherits ApplicationException

        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
        Friend Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        ''' <summary>
        ''' The error is formatted as eight uppercase hex digits. For example, code 5 gives "Msg:
        ''' &lt;message&gt; WinEr: 00000005".
        ''' </summary>
        Friend Shared Function GenerateWithWinError(ByVal message As String) As HidException
            Return New HidException("Msg: " + message + " WinEr: " + System.Runtime.InteropServices.Marshal.GetLastWin32Error().ToString("X8", App.ICul))
        End Function
    End Class
End Namespace
