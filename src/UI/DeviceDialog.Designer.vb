Namespace UI
Partial Class DeviceDialog
    Inherits DialogBase

    Private WithEvents lvSelector As New ListView()
    Private WithEvents pbImage As New PictureBox()
    Private WithEvents btnSetAsDefault As New Button()
    Private WithEvents btnInstallDriver As New Button()

    Private WithEvents btnManual As New Button()

    Private ToolTip As New ToolTip

End Class
End Namespace
