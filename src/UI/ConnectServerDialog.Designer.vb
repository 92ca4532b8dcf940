Namespace UI
Partial Class ConnectServerDialog
    Inherits DialogBase

    Private lblHostOrIP As New Label()
    Private txtHostOrIP As New TextBox()

    Private lblPortText As New Label()
    Private WithEvents nudPort As New NumericUpDown()

    Private grpAD As New GroupBox()
    Private WithEvents lvAD As New ListView()

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If AD IsNot Nothing Then
            AD.Dispose()
            AD = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
