' Provides the report step of a troubleshooting flow: a panel with name and e-mail boxes and three
' buttons that show, save or upload the collected report. Each button reads report text from
' TroubleshootReportModule at click time. Show and Save use the report text itself, while Send
' checks that text is present but uploads the raw and preprocessed data along with system info and
' the entered contact fields.
Imports System.Text
Imports TelviZa.Core

Namespace UI
Class ReportView
    Inherits UserControl

    Private lblInfo As New Label
    Private WithEvents lblName, lblEmail As New Label
    Private WithEvents txtName, txtEmail As New TextBox
    Private WithEvents btnShow, btnSave, btnSend As New Button

    Sub New(ByRef Parent As GroupBox, ByVal Report As String)
        Location = New Point(Helper.OPadX, Helper.OPadY)
        ' The panel fills the parent group box, inset by the outer padding on each side.
        Size = New Size(Parent.Width - (2 * Helper.OPadX), Parent.Height - (2 * Helper.OPadX))
        BackColor = Color.Transparent
        Visible = True

        lblInfo.AutoSize = True
        lblInfo.Location = New Point(Helper.OPadX, Helper.OPadY)
        lblInfo.Text = App.L("TroubleshootDialog.Steps.6.Message")

        lblName.Text = App.L("TroubleshootDialog.Steps.6.Name") & ":"
        lblName.Location = New Point(Helper.OPadX, lblInfo.Bottom + Helper.IPadY)
        lblEmail.Text = App.L("TroubleshootDialog.Steps.6.Email") & ":"
        lblEmail.Location = New Point(Helper.OPadX, lblName.Bottom + Helper.IPadY)

        txtName.Location = New Point(lblName.Right + Helper.IPadX, lblName.Top)
        ' The box starts after the label and inner gap and stops one inner gap plus one outer pad
        ' short of the panel's right edge.
        txtName.Size = New Size(Width - lblName.Width - (Helper.IPadX * 2) - (Helper.OPadX * 2), lblName.Height)
        ' Prefilled from the last saved user so repeat reports need no retyping.
        txtName.Text = Settings.LastUser
        txtEmail.Location = New Point(lblEmail.Right + Helper.IPadX, lblEmail.Top)
        txtEmail.Size = New Size(Width - lblEmail.Width - (Helper.IPadX * 2) - (Helper.OPadX * 2), lblEmail.Height)
        txtEmail.Text = Settings.LastMail
        ' Half the panel width less padding, so two buttons side by side fit. For Width 400, OPadX
        ' 10 and IPadX 5, iWidth is 185: Save spans 10 to 195, Send spans 200 to 385, and Show
        ' (375 wide) spans 10 to 385, matching the pair below it.
        Dim iWidth As Integer = (Width \ 2) - Helper.OPadX - Helper.IPadX

        btnShow.Size = New Size(iWidth * 2 + Helper.IPadX, Helper.OPadY * 2)
        btnShow.Location = New Point(Helper.OPadX, lblEmail.Bottom + Helper.IPadY)
        btnShow.Text = App.L("TroubleshootDialog.Steps.6.Show")
        btnSave.Size = New Size(iWidth, btnShow.Height)
        btnSave.Location = New Point(Helper.OPadX, btnShow.Bottom + Helper.IPadY)
        btnSave.Text = App.L("TroubleshootDialog.Steps.6.Save")
        btnSend.Size = btnSave.Size
        btnSend.Location = New Point(btnSave.Right + Helper.IPadX, btnSave.Top)
        btnSend.Text = App.L("TroubleshootDialog.Steps.6.Send")

        Controls.AddRange({lblInfo, lblName, lblEmail, txtName, txtEmail, btnShow, btnSave, btnSend})
    End Sub

    Private Sub btnShow_Click() Handles btnShow.Click
        Dim sb As New StringBuilder

        sb.Append("Troubleshoot Report (" + App.GetCleanSelectedModelName + ")")
        ' The console is titled with the model name and shown before the report is written into
        ' it.
        Dim dg As New DebugConsoleForm(sb.ToString)
        dg.Show()
        dg.WriteRaw(TroubleshootReportModule.Report, False)
    End Sub

    Private Sub btnSave_Click() Handles btnSave.Click
        Dim sd As New SaveFileDialog

        sd.CheckFileExists = False
        sd.CheckPathExists = True
        sd.Title = App.L("TroubleshootDialog.Steps.6.SaveReportTitle")
        ' Appended to the chosen name when the user gives no extension.
        sd.DefaultExt = "log"
        sd.Filter = "Log (*.log)|*.log|Text (*.txt)|*.txt|All files (*.*)|*.*"

        Dim sb As New StringBuilder

        sb.Append("DMM")
        sb.Append("-Tool-Log_")
        sb.Append(App.GetCleanSelectedModelName.Replace(" ", "-"))
        sb.Append("_")
        ' The timestamp uses hyphens instead of colons so it is valid in a file name, and it is
        ' formatted with App.SCul.
        sb.Append(DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss", App.SCul))
        sd.FileName = sb.ToString

        If sd.ShowDialog() = DialogResult.OK Then
            SaveTroubleshootReport(sd.FileName)
        End If
    End Sub

    Private Sub SaveTroubleshootReport(ByVal Path As String)
        ' FileMode.Create replaces an existing file of the same name. Disposing the writer also
        ' closes this stream.
        Dim fsDump As New IO.FileStream(Path, IO.FileMode.Create)

        Using swDump As New IO.StreamWriter(fsDump)
            swDump.Write(TroubleshootReportModule.Report)
        End Using
    End Sub

    Private Sub btnSend_Click() Handles btnSend.Click
        SendTroubleshootData()
    End Sub

    Private Sub SendTroubleshootData()
        Dim Data As New Dictionary(Of String, String)

        ' Nothing is collected or sent when no report exists; the user gets a warning instead.
        If String.IsNullOrEmpty(TroubleshootReportModule.Report) Then
            MessageBox.Show(App.L("TroubleshootDialog.Steps.6.SendReport.NoData.Message"), App.L("TroubleshootDialog.Steps.6.SendReport.NoData.Header"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Data.Add("Raw", TroubleshootReportModule.RawData)
        Data.Add("Preprocessed", TroubleshootReportModule.PreprocessedData)

        ' Dictionary.Add throws on a repeated key, so the system info keys must differ from Raw,
        ' Preprocessed, Name and E-Mail.
        For Each KVP As KeyValuePair(Of String, String) In Online.GetSystemInfoCollection()
            Data.Add(KVP.Key, KVP.Value)
        Next

        Data.Add("Name", txtName.Text)
        Data.Add("E-Mail", txtEmail.Text)

        ' Starts empty so that after a WebException the check below fails and the error message is
        ' shown.
        Dim s As String = String.Empty
        Try
            ' The button stays disabled during the upload to block repeat sends. Finally
            ' re-enables it even if SendForm throws.
            btnSend.Enabled = False
            s = Online.SendForm(Data, New Uri("https://reports.example/test49576.php"))
        Catch ex As Net.WebException
            ' SendForm lets a server it cannot reach throw; that is a failed send too.
        Finally
            btnSend.Enabled = True
        End Try
        ' Success is judged only by the response text containing "200 OK"; any other reply,
        ' including none, shows the error box.
        If s.Contains("200 OK") Then
            MessageBox.Show(App.L("TroubleshootDialog.Steps.6.SendReport.Success.Message"), App.L("TroubleshootDialog.Steps.6.SendReport.Success.Header"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(App.L("TroubleshootDialog.Steps.6.SendReport.Error.Message"), App.L("TroubleshootDialog.Steps.6.SendReport.Error.Header"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
End Class
End Namespace
