Namespace UI
''' <summary>
''' Shows the system information that update checks, feedback, bug reports and troubleshoot
''' reports send (Online.GetSystemInfoCollection). It needs no MainForm, so the first-start question
''' and the crash dialog can open it too.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class PrivacyForm : Inherits Form

    Private lblMessage As New Label
    Private txtData As New TextBox

    Friend Sub New()
        Font = Helper.DefaultFont
        FormBorderStyle = FormBorderStyle.FixedDialog
        Icon = Helper.DefaultIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Text = App.L("PrivacyForm.Title")

        Controls.AddRange(New Control() {lblMessage, txtData})

        lblMessage.AutoSize = True
        lblMessage.MaximumSize = New Size(CInt(400 * Helper.MulX), 0)
        lblMessage.Text = App.L("PrivacyForm.Message")
        lblMessage.Location = New Point(Helper.OPadX, Helper.OPadY)

        ' One line per field, exactly as sent. The names are padded to ten characters, so the
        ' fixed font lines the values up.
        txtData.Multiline = True
        txtData.ReadOnly = True
        txtData.WordWrap = False
        txtData.Font = Helper.FixedFont
        txtData.Text = String.Join(Environment.NewLine, Online.GetSystemInfoCollection().Select(Function(Field) Field.Key & " " & Field.Value))
        Dim TextSize As Size = TextRenderer.MeasureText(txtData.Text, txtData.Font)
        txtData.Bounds = New Rectangle(Helper.OPadX, lblMessage.Bottom + Helper.IPadY, Math.Max(lblMessage.Width, TextSize.Width + CInt(10 * Helper.MulX)), TextSize.Height + CInt(10 * Helper.MulY))

        Helper.SetFormSize(Me)
    End Sub
End Class
End Namespace
