' Shows an exception with its inner exceptions and asks for a name, an email and feedback, then on
' Send posts these together with system information to a bug-report web form. The details box
' shows a shortened trace that stops at the first framework frame. The report itself carries the
' full trace, with only the source path prefix removed. Name and email are saved in the settings
' and prefill the next dialog. OnValidate returns True only when the server's response starts with
' 200 OK, and returns False after showing any failure.
Namespace UI

    <System.Runtime.InteropServices.ComVisible(False)>
    Friend NotInheritable Class ErrorDialog
        Inherits DialogBase

        Private lblDetails As New Label
        Private txtDetails As New TextBox
        Private lblPrivateDataHeader As New Label
        Private lblUser As New Label
        Private txtUser As New TextBox
        Private lblEmail As New Label
        Private txtEmail As New TextBox
        Private lblFeedback As New Label
        Private txtFeedback As New TextBox
        Private ReadOnly ex As Exception

        Friend Sub New(ByVal ex As Exception)
            Me.ex = ex

            ' Set OSD Data
            Image = GetImage("Error_128.png")
            Text = L("ErrorDialog.Title")
            Help = L("ErrorDialog.Message")
            OkText = L("ErrorDialog.Send")
            ' Set Custom Label
            CustomLabel.Text = L("PrivacyForm.Label")
            ' The link covers the whole label text, so any click on it reaches LinkClicked and
            ' opens PrivacyForm.
            CustomLabel.Links.Add(0, CustomLabel.Text.Length)

            Controls.AddRange(New Control() {lblDetails, txtDetails, lblPrivateDataHeader, lblUser, txtUser, lblEmail, txtEmail, lblFeedback, txtFeedback})

            lblDetails.AutoSize = True
            lblDetails.Location = New Point(OPadX, OPadY)
            lblDetails.Text = L("ErrorDialog.ErrorDetails")

            txtDetails.Multiline = True
            ' With MulX and MulY at 1 and IPadX at 5, the box is 345 by 100 pixels.
            txtDetails.Bounds = New Rectangle(OPadX, lblDetails.Bottom + IPadY, CInt(350 * MulX) - IPadX, CInt(100 * MulY))
            txtDetails.ReadOnly = True
            txtDetails.ScrollBars = ScrollBars.Vertical

            lblPrivateDataHeader.AutoSize = True
            lblPrivateDataHeader.Location = New Point(OPadX, txtDetails.Bottom + IPadY)
            lblPrivateDataHeader.Text = L("ErrorDialog.PrivateDataHeader")

            lblUser.AutoSize = True
            lblUser.Location = New Point(OPadX, lblPrivateDataHeader.Bottom + IPadY + 2)
            lblUser.Text = L("ErrorDialog.YourName")

            ' Sits to the right of the label at 140 * MulX + IPadX and takes the label's height;
            ' the email box repeats this layout.
            txtUser.Bounds = New Rectangle(CInt(140 * MulX) + IPadX, lblUser.Top, CInt(210 * MulX), lblUser.Height)

            lblEmail.AutoSize = True
            lblEmail.Location = New Point(OPadX, txtUser.Bottom + IPadY + 2)
            lblEmail.Text = L("ErrorDialog.YourEmail")

            txtEmail.Bounds = New Rectangle(CInt(140 * MulX) + IPadX, lblEmail.Top, CInt(210 * MulX), lblEmail.Height)

            lblFeedback.AutoSize = True
            lblFeedback.Location = New Point(OPadX, txtEmail.Bottom + IPadY)
            lblFeedback.Text = L("ErrorDialog.FeedbackHeader")

            txtFeedback.Multiline = True
            txtFeedback.Bounds = New Rectangle(OPadX, lblFeedback.Bottom + IPadY, CInt(350 * MulX) - IPadX, CInt(100 * MulY))
            txtFeedback.AcceptsReturn = True

            ' Fill the TextBoxes
            txtDetails.Text = CreateExceptionMessage(ex, True)
            ' Prefilled with the values saved by the last report.
            txtUser.Text = TelviZa.Core.Settings.LastUser
            txtEmail.Text = TelviZa.Core.Settings.LastMail

            ApplyLayout()
        End Sub

        Private Sub ErrorDialog_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
            ' Focus only takes effect once the form is visible, which is why it is set here and
            ' not in the constructor.
            txtFeedback.Focus()
        End Sub

        Protected Overrides Function OnValidate() As Boolean
            Dim Data As Dictionary(Of String, String) = TelviZa.Core.Online.GetSystemInfoCollection()

            ' Keys are padded to 10 characters, for example Name plus six spaces, so the labels
            ' line up in the report.
            Data.Add("Name      ", txtUser.Text.Trim())
            Data.Add("EMail     ", txtEmail.Text.Trim())
            Data.Add("Feedback  ", txtFeedback.Text.Trim())
            ' Starts on a new line and keeps framework frames, unlike the trimmed text shown in
            ' the details box.
            Data.Add("Exception ", App.CrLf & CreateExceptionMessage(ex, False))

            ' Saved untrimmed and before sending, so the values are kept even when the send fails.
            TelviZa.Core.Settings.LastUser = txtUser.Text
            TelviZa.Core.Settings.LastMail = txtEmail.Text

            Try
                Dim response As String = TelviZa.Core.Online.SendForm(Data, New Uri("https://bugreports.example/mailer/bug.php"))

                ' A reply that does not start with 200 OK, in any letter case, is thrown so that
                ' the catch below reports it the same way as a transport failure.
                If Not response.StartsWith("200 OK", StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception(response)
                End If

                MsgBox(L("ErrorDialog.Success"), MsgBoxStyle.Information)

                Return True
            Catch ex As Exception
                ' Here ex is the caught exception, not the field holding the one being reported;
                ' its ToString carries the server reply or the send error.
                MsgBox(String.Format(L("ErrorDialog.Failure"), ex.ToString), MsgBoxStyle.Critical)

                Return False
            End Try
        End Function

        ''' <summary>
        ''' The Using block disposes the privacy form once its modal display closes.
        ''' </summary>
        Protected Overrides Sub LinkClicked(ByVal e As LinkLabelLinkClickedEventArgs)

            Using form As New PrivacyForm
                form.ShowDialog()
            End Using
        End Sub

        Private Shared Function CreateExceptionMessage(ByVal ex As Exception, ByVal RemoveDotNet As Boolean) As String
            Dim message As String = String.Empty
            Dim Indent As Integer = 0

            ' Each level adds a header with the type and message, showing a nested type's + as a
            ' dot, followed by its trace. The indent grows by 4 for each inner exception, so the
            ' first inner one starts at column 4 and the next at 8.
            Do Until ex Is Nothing 'Flatten the call stack
                'Put an arrow indicator at the start
                message &= New String(" "c, Indent) & "► " & _
                    ex.GetType.ToString().Replace("+"c, "."c) & _
                    " - " & ex.Message & App.CrLf

                ' An exception that was never thrown has no trace, so only its header line is
                ' written.
                If Not String.IsNullOrEmpty(ex.StackTrace) Then
                    'Place the stack trace slightly indented
                    message &= New String(" "c, Indent) & "  " & _
                    CleanUpStackTrace(ex.StackTrace, RemoveDotNet)
                End If

                'Go to inner exception 
                ex = ex.InnerException

                Indent += 4

            Loop

            Return message
        End Function

        Private Shared Function CleanUpStackTrace(ByVal Trace As String, ByVal RemoveDotNet As Boolean) As String
            ' 17 is the length of "TelviZa Software".
            Dim FromIndex As Integer = Trace.IndexOf("TelviZa Software")
            Dim StartIndex As Integer
            Dim CleanTrace As String = Trace.Replace(Trace.Substring(StartIndex, ((FromIndex + 17)) - StartIndex), String.Empty)

            If (FromIndex < 0) Then
                StartIndex = 0
                CleanTrace = Trace
            Else
                ' Starts one character before the last colon ahead of the marker, which is the
                ' drive letter. Replace then strips that prefix from every frame, so "in
                ' C:\Src\TelviZa Software\App\X.vb" becomes "in \App\X.vb".
                StartIndex = (Trace.Substring(0, FromIndex).LastIndexOf(":"c) - 1)
                ' The span ends at FromIndex + 17, one past the 16-character marker, so the
                ' separator after it is removed too: C:\Src\TelviZa Software\App\X.vb becomes
                ' App\X.vb.
                CleanTrace = Trace.Replace(Trace.Substring(StartIndex, ((FromIndex _
                                + 17)) - StartIndex), String.Empty)
            End If

            If RemoveDotNet Then
                ' Splits on CR and LF separately and drops empty entries, so each CRLF ends one
                ' line without leaving a blank one.
                Dim ManyLines() As String = CleanTrace.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim Buffer As String = String.Empty

                For i As Integer = 0 To ManyLines.Length - 1
                    'As soon as we hit a line from the framework, stop adding lines to the output 
                    If ManyLines(i).Contains(" System.") Then
                        Exit For
                    Else
                        Buffer &= ManyLines(i) & Environment.NewLine
                    End If
                Next
                ' Every kept line ends with a newline; if the first line is a framework frame, the
                ' result is empty.
                CleanTrace = Buffer
            End If

            Return CleanTrace
        End Function

    End Class
End Namespace
