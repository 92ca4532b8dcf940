Namespace UI
''' <summary>
''' Shows the system information that update checks, feedback, bug reports and troubleshoot
''' reports send (Online.GetSystemInfoCollection). It needs no MainForm, so the first-start question
''' and the crash dialog can open it too.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class PrivacyForm : Inherits Form

    Private lblMessage As New Label
    Private lblData As New Label

    Friend Sub New()
        Font = Helper.DefaultFont
        FormBorderStyle = FormBorderStyle.FixedDialog
        Icon = Helper.DefaultIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Text = App.L("PrivacyForm.Title")

        Controls.AddRange(New Control() {lblMessage, lblData})

        lblMessage.AutoSize = True
        lblMessage.Text = App.L("PrivacyForm.Message")
        lblMessage.Location = New Point(Helper.OPadX, Helper.OPadY)

        ' One line per field, exactly as sent. The names are padded to ten characters, so the
        ' fixed font lines the values up.
        lblData.AutoSize = True
        lblData.Font = Helper.FixedFont
        lblData.Text = String.Join(Environment.NewLine, Online.GetSystemInfoCollection().Select(Function(Field) Field.Key & " " & Field.Value))
        lblData.Location = New Point(Helper.OPadX, lblMessage.Bottom + Helper.OPadY)

        Helper.SetFormSize(Me)
    End Sub
End Class
End Namespace
