Imports System.Windows.Forms
Imports TelviZa
Imports TelviZa.Core

Public Class AppSettingsTests
    ''' <summary>
    ''' OK in File > Settings stores what the dialog holds and the main window acts on it: the pause
    ''' key only with its modifier, the auto-save folder and interval, milliseconds in the time column.
    ''' </summary>
    <Fact>
    Public Sub SettingsTakeEffectInTheMainWindow()
        Program.Start()
        ' Settings is shared by every test, so the old values are kept here and put back in the
        ' Finally, whatever fails in between.
        Dim OldKey As Keys = Settings.PauseKey, OldModifier As Keys = Settings.PauseModifier, OldInterval As Integer = Settings.AutoSaveInterval
        Dim OldPath As String = Settings.AutoSavePath, OldMilliseconds As TriState = Settings.ShowMilliseconds
        ' OK writes every value the dialog shows; an unset update check (asked at the first start) becomes False.
        Dim OldUpdateCheck As TriState = Settings.UpdateCheck
        Try
            Using Dialog As New UI.AppSettingsDialog()
                ' Control+F5 pressed in the key box gives both the pause key and its modifier, as
                ' the checks on the main window below show.
                Program.Call(Dialog, "KeyBox_KeyDown", Program.Member(Dialog, "txtPauseKey"), New KeyEventArgs(Keys.F5 Or Keys.Control))
                DirectCast(Program.Member(Dialog, "nudAutoSaveInterval"), NumericUpDown).Value = 1234
                DirectCast(Program.Member(Dialog, "txtAutoSavePath"), TextBox).Text = IO.Path.GetTempPath()
                DirectCast(Program.Member(Dialog, "chkShowMilliseconds"), CheckBox).Checked = True
                Program.Call(Dialog, "OnOk")
            End Using

            ' A new MainForm picks up the stored values; reading Handle makes it create its window
            ' handle.
            Using Form As New UI.MainForm()
                Assert.NotEqual(IntPtr.Zero, Form.Handle)
                ' F5 without Control leaves Pause off, and F5 with Control turns it on.
                Program.Call(Form, "MainForm_KeyDown", Form, New KeyEventArgs(Keys.F5))
                Assert.False(CBool(Program.Member(Form, "Pause")))
                Program.Call(Form, "MainForm_KeyDown", Form, New KeyEventArgs(Keys.F5 Or Keys.Control))
                Assert.True(CBool(Program.Member(Form, "Pause")))

                Program.Click(Form, "MenuFileAutoSave")
                Dim AutoSaveTimer As Timer = DirectCast(Program.Member(Form, "AutoSaveTimer"), Timer)
                ' Disposing the timer keeps it from firing during the test; its Interval can still
                ' be read and must be the 1234 set in the dialog.
                AutoSaveTimer.Dispose()
                Assert.Equal(1234, AutoSaveTimer.Interval)
                ' GetDirectoryName drops the trailing separator that GetTempPath ends with, so one
                ' is added back before comparing.
                Assert.Equal(IO.Path.GetTempPath(), IO.Path.GetDirectoryName(CStr(Program.Member(Form, "AutoSaveFile"))) & IO.Path.DirectorySeparatorChar)

                ' A reading timed at 678 ms must show those milliseconds in the time column,
                ' subitem 2 of the newest row.
                Program.Call(Form, "UpdateListView", New Devices.Simulator(New Byte() {}), New DateTime(2026, 1, 2, 3, 4, 5, 678))
                Dim Log As ListView = DirectCast(Program.Member(Form, "lvLog"), ListView)
                Assert.Equal("2026-01-02 03:04:05.678", Log.Items(Log.Items.Count - 1).SubItems(2).Text)
            End Using
        Finally
            Settings.PauseKey = OldKey
            Settings.PauseModifier = OldModifier
            Settings.AutoSaveInterval = OldInterval
            Settings.AutoSavePath = OldPath
            Settings.ShowMilliseconds = OldMilliseconds
            Settings.UpdateCheck = OldUpdateCheck
        End Try
    End Sub
End Class
