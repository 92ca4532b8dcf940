Namespace UI
Partial Class DialogBase
    Inherits System.Windows.Forms.Form

    Private pbImage As New PictureBox
    Private lblHeader As New Label
    Private lblHelp As New Label
    Private pnlContent As New Panel
    Private WithEvents lblCustom As New LinkLabel
    Private WithEvents btnOk As New Button
    Private btnCancel As New Button
End Class
End Namespace
