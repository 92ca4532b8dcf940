' Asks the user for permission to search for updates, with Yes and No on the OK and Cancel
' buttons. The custom link opens a privacy form.
Namespace UI
''' <summary>
''' The UpdateSearchDialog class opens a dialog asking for search permission
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class UpdateSearchDialog
    Inherits DialogBase

    Friend Sub New()
        Image = Helper.GetImage("Question_128.png")
        Text = App.L("UpdateSearchDialog.Title")
        ' The localized message's placeholder is filled with the application name.
        Help = String.Format(App.L("UpdateSearchDialog.Message"), "DMM Tool")
        OkText = App.L("UpdateSearchDialog.Yes")
        CancelText = App.L("UpdateSearchDialog.No")
        CustomLabel.Text = App.L("UpdateSearchDialog.Privacy")

        Controls.Add(lblInfo)

        lblInfo.AutoSize = True
        lblInfo.Text = String.Format(App.L("UpdateSearchDialog.Content"), "DMM Tool")
        lblInfo.Location = New Point(Helper.OPadX, Helper.OPadX + 2)

        ApplyLayout()
    End Sub

    ''' <summary>
    ''' Replaces the base behavior of starting a process with the link data and shows the privacy
    ''' form modally instead.
    ''' </summary>
    Protected Overrides Sub LinkClicked(e As LinkLabelLinkClickedEventArgs)
        Using Privacy As New PrivacyForm
            Privacy.ShowDialog()
        End Using
    End Sub

    Private lblInfo As New Label
End Class
End Namespace
