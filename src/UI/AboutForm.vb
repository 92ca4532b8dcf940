Namespace UI
<System.Runtime.InteropServices.ComVisible(False)>
Partial Friend NotInheritable Class AboutForm : Inherits Form
    Private Shared ReadOnly Header As Bitmap

    Shared Sub New()
        ' The resource bitmap is copied into a new Bitmap, so the copy no longer depends on the
        ' stream, which is disposed at the end of this block.
        Using stream As System.IO.Stream = System.Reflection.[Assembly].GetExecutingAssembly().GetManifestResourceStream((App.RootNameSpace & ".Header.png"))
            If stream Is Nothing Then
                Throw New App.DeveloperOutOfCoffeeException("What?! Can't locate my own contents 0.o")
            Else
                Using bmp As Bitmap = New Bitmap(stream)
                    Header = New Bitmap(bmp)

                End Using

            End If

        End Using

        If (Header Is Nothing) Then
            Throw New App.DeveloperOutOfCoffeeException("What?! Can't locate my own contents 0.o")
        End If

    End Sub

    Friend Sub New()
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.[Assembly].GetExecutingAssembly().Location)
        Dim ver As Version = New Version(info.FileVersion)
        ' Build holds the year, and Revision packs month times 100 plus day. For example, Revision
        ' 1105 gives month 11 and day 5. A Revision that yields no valid month or day makes
        ' DateTime throw.
        Dim BuildDate = New DateTime(ver.Build, ver.Revision \ 100, ver.Revision Mod 100)
        MyBase.Font = Helper.DefaultFont
        FormBorderStyle = FormBorderStyle.FixedDialog
        Icon = Helper.DefaultIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Text = String.Format(App.ICul, App.L("AboutDialog.Title"), "TelviZa DMM Tool")

        ' The picture box is scaled by the helper's X and Y factors, and its Bottom is where the
        ' first label starts.
        pbHeader.Bounds = New Rectangle(0, 0, CInt((Header.Width * Helper.MulX)), CInt((Header.Height * Helper.MulY)))
        pbHeader.Image = Header
        pbHeader.SizeMode = PictureBoxSizeMode.StretchImage
        pbHeader.Cursor = Cursors.Hand
        
        With lblHeader
            .AutoSize = True
            .Text = "TelviZa DMM Tool"
            .Font = Helper.BoldFont
        End With

        With lblVersion
            .AutoSize = True
            .Text = String.Format(App.SCul, App.L("AboutDialog.Version"), ver.Major, ver.Minor, BuildDate)
        End With

        With lblRuntime
            .AutoSize = True
            .Text = "Runtime: " & OS.RuntimeName
        End With

        With lblCopyright
            .AutoSize = True
            .Text = info.LegalCopyright
        End With

        With lblMadeIn
            .AutoSize = True
            .Text = "Software: Made in Germany"
        End With

        Controls.AddRange(New Control() {pbHeader,
                          lblHeader, lblVersion, lblRuntime, lblCopyright, lblMadeIn})


        lblHeader.Location = New Point(Helper.OPadX, pbHeader.Bottom + Helper.OPadY)
        lblVersion.Location = New Point(Helper.OPadX, lblHeader.Bottom + Helper.IPadY)
        lblRuntime.Location = New Point(Helper.OPadX, lblVersion.Bottom + Helper.IPadY)
        lblCopyright.Location = New Point(Helper.OPadY, lblRuntime.Bottom + Helper.OPadY + Helper.IPadY)
        lblMadeIn.Location = New Point(Helper.OPadY, lblCopyright.Bottom + Helper.IPadY + Helper.IPadY)
        Helper.SetFormSize(Me)
    End Sub

    Private Sub pbHeader_Click(sender As Object, e As EventArgs) Handles pbHeader.Click
        ' Clicking the header opens the localized homepage address through the shell.
        Process.Start(App.L("Links.Homepage"))
    End Sub
End Class
End Namespace
