' Carries one byte array as event data. ReadOnly fixes the reference, not the bytes inside it.
Namespace Core.USBHID
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend NotInheritable Class DataEventArgs
        Inherits EventArgs
        Friend ReadOnly Data() As Byte
        Friend Sub New(ByVal Data() As Byte)
            Me.Data = Data
        End Sub
    End Class
End Namespace
