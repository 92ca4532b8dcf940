Namespace UI
Partial Friend NotInheritable Class AboutForm
    Private WithEvents pbHeader As New PictureBox
    Private lblHeader, lblVersion, lblRuntime, lblCopyright, lblMadeIn As New Label
End Class
End Namespace
