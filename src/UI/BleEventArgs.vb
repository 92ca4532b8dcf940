' Carries a BleAddress string with an event; the parameterless constructor leaves it Nothing.
Namespace UI
    Public Class BleEventArgs
        Inherits EventArgs

        Public BleAddress As String

        Public Sub New()
        End Sub

        Public Sub New(Address As String)
            BleAddress = Address
        End Sub
    End Class
End Namespace
