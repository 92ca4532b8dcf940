' Provides a read-only, resizable log window that other threads write to. Each public method
' passes its arguments to a private counterpart through a typed delegate. The writing methods use
' BeginInvoke and return at once, while Clear and Delay use Invoke and wait until the UI thread
' has run them. The constructor creates the window handle so these calls work before the form is
' ever shown, and closing by the user only hides the form.
Namespace UI
<System.Runtime.InteropServices.ComVisible(False)>
Partial Friend NotInheritable Class DebugConsoleForm : Inherits Form

    Friend Sub New(Optional ByVal Title As String = "TelviZa DMM Tool - Extern Debug Console")
        MyBase.New
        Font = Helper.DefaultFont
        Icon = Helper.DefaultIcon
        MinimizeBox = False
        MaximizeBox = False
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        Text = Title

        debugTextBox.Dock = DockStyle.Fill
        debugTextBox.BackColor = Color.White
        debugTextBox.Font = Helper.DefaultFont
        debugTextBox.ReadOnly = True

        Me.Controls.Add(debugTextBox)
        Me.Size = New Size(CInt((700 * Helper.MulX)), CInt((500 * Helper.MulY)))

        ' Without a handle, Invoke and BeginInvoke throw, so callers could not log anything until
        ' the form had been shown.
        MyBase.CreateHandle()
    End Sub

    ''' <summary>
    ''' Closing by the user is cancelled and the form only hidden, so the instance and its handle
    ''' stay usable. The log is cleared each time. Application exit and shutdown close it.
    ''' </summary>
    Private Sub LogForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason <> CloseReason.UserClosing Then Return
        debugTextBox.Clear()
        e.Cancel = True
        Me.Hide()
    End Sub

    Friend Sub WriteLine(Optional ByVal debugMessage As String = "", Optional ByVal appendCurrentSystemTime As Boolean = True)
        ' Queued calls run on the UI thread in the order they were posted, so lines keep their
        ' sequence.
        Me.BeginInvoke(New WriteLineDelegate(AddressOf Me.WriteLineInternal), New Object() {debugMessage, appendCurrentSystemTime})
    End Sub

    Friend Sub WriteRaw(ByVal debugMessage As String, Optional ByVal indent As Boolean = False)
        Me.BeginInvoke(New WriteRawDelegate(AddressOf Me.WriteRawInternal), New Object() {debugMessage, indent})
    End Sub


    Friend Sub DrawLine(Optional ByVal lineChar As Char = "="c, Optional ByVal lineWidth As Short = 80)
        Me.BeginInvoke(New DrawLineDelegate(AddressOf Me.DrawLineInternal), New Object() {lineChar, lineWidth})
    End Sub

    Friend Sub Clear()
        Me.Invoke(New ClearDelegate(AddressOf Me.ClearInternal))
    End Sub

    Friend Sub Delay(Optional ByVal milliseconds As Short = 500)
        ' The sleep runs on the UI thread, so it freezes the window and blocks the caller for the
        ' given time, which is at most 32767 ms because the parameter is a Short.
        Me.Invoke(New DelayDelegate(AddressOf Me.DelayIntern), New Object() {milliseconds})
    End Sub

    Private Sub WriteLineInternal(ByVal debugMessage As String, ByVal appendCurrentSystemTime As Boolean)
        SyncLock debugTextBox
            ' The line break is written before the message, not after it, so the line stays open
            ' for WriteRaw or DrawLine to continue.
            debugTextBox.AppendText(vbCrLf)
            If appendCurrentSystemTime Then
                debugTextBox.AppendText("[")
                ' Time of day in 24-hour form, for example 09:05:03, followed by a tab.
                debugTextBox.AppendText(String.Format("{0:D2}:{1:D2}:{2:D2}", DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second))
                debugTextBox.AppendText("]" & Global.Microsoft.VisualBasic.ChrW(9))
            End If

            debugTextBox.AppendText(debugMessage)
        End SyncLock
    End Sub

    Private Sub WriteRawInternal(ByVal debugMessage As String, Optional ByVal indent As Boolean = False)
        SyncLock debugTextBox
            ' Indent only starts a new line; no spaces or tabs are added.
            If indent Then
                debugTextBox.AppendText(vbCrLf)
            End If
            debugTextBox.AppendText(debugMessage)
        End SyncLock
    End Sub


    Private Sub DrawLineInternal(ByVal lineChar As Char, ByVal lineWidth As Short)
        SyncLock debugTextBox
            Dim i As Short
            ' The bound is inclusive, so lineWidth + 1 characters are written, which is 81 with
            ' the default; a negative width writes none.
            For i = 0S To lineWidth
                debugTextBox.AppendText(lineChar)
            Next
        End SyncLock
    End Sub


    Private Sub ClearInternal()
        SyncLock debugTextBox
            debugTextBox.Clear()
        End SyncLock
    End Sub

    Private Sub DelayIntern(ByVal milliseconds As Short)
        SyncLock debugTextBox
            System.Threading.Thread.Sleep(milliseconds)
        End SyncLock
    End Sub

    Private Delegate Sub WriteLineDelegate(ByVal debugMessage As String, ByVal appendCurrentSystemTime As Boolean)
    Private Delegate Sub WriteRawDelegate(ByVal debugMessage As String, ByVal indent As Boolean)
    Private Delegate Sub DrawLineDelegate(ByVal lineChar As Char, ByVal lineWidth As Short)
    Private Delegate Sub ClearDelegate()
    Private Delegate Sub DelayDelegate(ByVal milliseconds As Short)
End Class
End Namespace
