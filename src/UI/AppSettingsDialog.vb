Namespace UI
''' <summary>
''' Edits the program settings that no other dialog writes: auto-save, the pause, trigger and
''' refresh keys, the time format, the update check and the debug values. OK stores them all;
''' "check now" asks the main window for an update search at once.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class AppSettingsDialog : Inherits DialogBase

    ''' <summary>
    ''' Raised by btnCheckNow with the dialog as sender. The dialog stays open and stores nothing at
    ''' that point, so the update check box takes effect only when OK is pressed.
    ''' </summary>
    Friend Event RequestForceUpdateSearch As EventHandler

    Private lblAutoSaveInterval As New Label
    Private nudAutoSaveInterval As New NumericUpDown
    Private lblAutoSavePath As New Label
    Private txtAutoSavePath As New TextBox

    Private lblPauseKey As New Label
    ''' <summary>
    ''' WithEvents lets KeyBox_KeyDown handle all three key boxes through its Handles clause.
    ''' </summary>
    Private WithEvents txtPauseKey As New TextBox
    Private lblTriggerKey As New Label
    Private WithEvents txtTriggerKey As New TextBox
    Private lblRefreshKey As New Label
    Private WithEvents txtRefreshKey As New TextBox
    Private WithEvents btnDefaultKeys As New Button

    Private chkShowMilliseconds As New CheckBox
    Private chkUpdateCheck As New CheckBox
    Private WithEvents btnCheckNow As New Button

    Private lblDebugHeader As New Label
    Private chkUseDefaultBleAddress As New CheckBox
    Private txtDefaultBleAddress As New TextBox
    Private chkUseCustomAlertSound As New CheckBox
    Private txtCustomAlertSound As New TextBox

    Friend Sub New()
        MyBase.New()

        Image = Helper.GetImage("Settings_128.png")
        Text = App.L("AppSettingsDialog.Title")
        Help = App.L("AppSettingsDialog.Message")

        Controls.AddRange(New Control() {lblAutoSaveInterval, nudAutoSaveInterval, lblAutoSavePath, txtAutoSavePath,
                                         lblPauseKey, txtPauseKey, lblTriggerKey, txtTriggerKey, lblRefreshKey, txtRefreshKey, btnDefaultKeys,
                                         chkShowMilliseconds, chkUpdateCheck, btnCheckNow,
                                         lblDebugHeader, chkUseDefaultBleAddress, txtDefaultBleAddress, chkUseCustomAlertSound, txtCustomAlertSound})

        ' Captions left, inputs in a column right of the widest caption (at least at
        ' DefaultLabelWidth).
        lblAutoSaveInterval.Text = App.L("AppSettingsDialog.AutoSaveInterval")
        lblAutoSavePath.Text = App.L("AppSettingsDialog.AutoSavePath")
        lblPauseKey.Text = App.L("AppSettingsDialog.PauseKey")
        lblTriggerKey.Text = App.L("AppSettingsDialog.TriggerKey")
        lblRefreshKey.Text = App.L("AppSettingsDialog.RefreshKey")
        chkUseDefaultBleAddress.Text = App.L("AppSettingsDialog.UseDefaultBleAddress")
        chkUseCustomAlertSound.Text = App.L("AppSettingsDialog.UseCustomAlertSound")
        ' Left edge of the input column. The loop below pushes it right of the widest caption. For
        ' example, with OPadX 10, IPadX 6 and a 150-pixel caption, the inputs start at 166 unless
        ' the scaled default is larger.
        Dim ColumnLeft As Integer = CInt(DefaultLabelWidth * Helper.MulX)
        For Each Caption As Control In New Control() {lblAutoSaveInterval, lblAutoSavePath, lblPauseKey, lblTriggerKey, lblRefreshKey, chkUseDefaultBleAddress, chkUseCustomAlertSound}
            ' AutoSize is set after the localized text has been assigned, so the Width read next
            ' is that text's width.
            Caption.AutoSize = True
            ColumnLeft = Math.Max(ColumnLeft, Helper.OPadX + Caption.Width + Helper.IPadX)
        Next
        Dim ColumnWidth As Integer = CInt(DefaultControlWidth * Helper.MulX)
        ' Heights are scaled by MulY just as widths are scaled by MulX, so the rows grow with the
        ' display scale.
        Dim RowHeight As Integer = CInt(21 * Helper.MulY)
        Dim ButtonHeight As Integer = CInt(24 * Helper.MulY)

        ' Auto-save

        lblAutoSaveInterval.Location = New Point(Helper.OPadX, Helper.OPadY + 2)

        nudAutoSaveInterval.Bounds = New Rectangle(ColumnLeft, Helper.OPadY, ColumnWidth, RowHeight)
        ' Milliseconds, used as the auto-save timer's interval, which must be above zero.
        nudAutoSaveInterval.Minimum = 1
        ' Integer.MaxValue keeps the value within Integer, so the CInt in OnOk cannot overflow.
        nudAutoSaveInterval.Maximum = Integer.MaxValue
        ' NumericUpDown rejects a Value outside Minimum..Maximum, so the stored interval must be
        ' at least 1 when the dialog opens.
        nudAutoSaveInterval.Value = Settings.AutoSaveInterval

        ' Each caption sits 2 pixels below the top of its row's input, and the same offset recurs
        ' for every caption row.
        lblAutoSavePath.Location = New Point(Helper.OPadX, nudAutoSaveInterval.Bottom + Helper.IPadY + 2)

        txtAutoSavePath.Bounds = New Rectangle(ColumnLeft, nudAutoSaveInterval.Bottom + Helper.IPadY, ColumnWidth, RowHeight)
        txtAutoSavePath.Text = Settings.AutoSavePath


        ' Keys: each box takes the next key pressed in it, with its modifiers, and keeps it in Tag.

        lblPauseKey.Location = New Point(Helper.OPadX, txtAutoSavePath.Bottom + Helper.OPadY + 2)

        ' OPadY instead of IPadY leaves the wider gap that separates the key group from the
        ' auto-save rows.
        txtPauseKey.Bounds = New Rectangle(ColumnLeft, txtAutoSavePath.Bottom + Helper.OPadY, ColumnWidth, RowHeight)
        ' Read-only, so the text changes only through SetKey.
        txtPauseKey.ReadOnly = True
        ' Key and modifier are joined here into one Keys value and split apart again in OnOk.
        SetKey(txtPauseKey, Settings.PauseKey Or Settings.PauseModifier)

        lblTriggerKey.Location = New Point(Helper.OPadX, txtPauseKey.Bottom + Helper.IPadY + 2)

        txtTriggerKey.Bounds = New Rectangle(ColumnLeft, txtPauseKey.Bottom + Helper.IPadY, ColumnWidth, RowHeight)
        txtTriggerKey.ReadOnly = True
        SetKey(txtTriggerKey, Settings.TriggerKey Or Settings.TriggerModifier)

        lblRefreshKey.Location = New Point(Helper.OPadX, txtTriggerKey.Bottom + Helper.IPadY + 2)

        txtRefreshKey.Bounds = New Rectangle(ColumnLeft, txtTriggerKey.Bottom + Helper.IPadY, ColumnWidth, RowHeight)
        txtRefreshKey.ReadOnly = True
        SetKey(txtRefreshKey, Settings.RefreshKey Or Settings.RefreshModifier)

        ' Placed in the same input column as the key boxes, one row below the refresh key.
        btnDefaultKeys.Bounds = New Rectangle(ColumnLeft, txtRefreshKey.Bottom + Helper.IPadY, ColumnWidth, ButtonHeight)
        btnDefaultKeys.Text = App.L("AppSettingsDialog.DefaultKeys")
        btnDefaultKeys.UseVisualStyleBackColor = True

        ' Display and update check

        chkShowMilliseconds.AutoSize = True
        chkShowMilliseconds.Text = App.L("AppSettingsDialog.ShowMilliseconds")
        chkShowMilliseconds.Location = New Point(Helper.OPadX, btnDefaultKeys.Bottom + Helper.OPadY)
        ' Only TriState.True checks the box. Since OK writes back only True or False, a stored
        ' UseDefault becomes False once OK is pressed.
        chkShowMilliseconds.Checked = (Settings.ShowMilliseconds = TriState.True)

        ' Right-aligned in the input column. It is 100 * MulX wide, with its left edge at the
        ' column's right edge minus that width; with MulX 1.5 the button is 150 wide.
        btnCheckNow.Bounds = New Rectangle(ColumnLeft + ColumnWidth - CInt(100 * Helper.MulX), chkShowMilliseconds.Bottom + Helper.IPadY, CInt(100 * Helper.MulX), ButtonHeight)
        btnCheckNow.Text = App.L("AppSettingsDialog.CheckNow")
        btnCheckNow.UseVisualStyleBackColor = True

        chkUpdateCheck.AutoSize = True
        chkUpdateCheck.Text = App.L("AppSettingsDialog.UpdateCheck")
        ' Placed after the button so it shares the button's row, 4 pixels lower than the button's
        ' top.
        chkUpdateCheck.Location = New Point(Helper.OPadX, btnCheckNow.Top + 4)
        chkUpdateCheck.Checked = (Settings.UpdateCheck = TriState.True)

        ' Debug values

        lblDebugHeader.AutoSize = True
        lblDebugHeader.Font = Helper.BoldFont
        lblDebugHeader.Text = App.L("AppSettingsDialog.Debug")
        ' The debug group starts one outer gap below the check-now button.
        lblDebugHeader.Location = New Point(Helper.OPadX, btnCheckNow.Bottom + Helper.OPadY)

        chkUseDefaultBleAddress.Location = New Point(Helper.OPadX, lblDebugHeader.Bottom + Helper.IPadY + 2)
        chkUseDefaultBleAddress.Checked = (Settings.UseDefaultBleAddress = TriState.True)

        txtDefaultBleAddress.Bounds = New Rectangle(ColumnLeft, lblDebugHeader.Bottom + Helper.IPadY, ColumnWidth, RowHeight)
        txtDefaultBleAddress.Text = Settings.DefaultBleAddress

        chkUseCustomAlertSound.Location = New Point(Helper.OPadX, txtDefaultBleAddress.Bottom + Helper.IPadY + 2)
        chkUseCustomAlertSound.Checked = (Settings.UseCustomAlertSound = TriState.True)

        txtCustomAlertSound.Bounds = New Rectangle(ColumnLeft, txtDefaultBleAddress.Bottom + Helper.IPadY, ColumnWidth, RowHeight)
        txtCustomAlertSound.Text = Settings.CustomAlertSound


        ' ApplyLayout of DialogBase is called last, after the bounds of every control above are
        ' set.
        ApplyLayout()
    End Sub

    ''' <summary>
    ''' Tag keeps the Keys value that OnOk reads back. The text is only for display, in the form
    ''' KeysConverter gives, such as Ctrl+F5.
    ''' </summary>
    Private Shared Sub SetKey(ByVal Box As TextBox, ByVal Key As Keys)
        Box.Tag = Key
        Box.Text = New KeysConverter().ConvertToString(Key)
    End Sub

    ''' <summary>
    ''' MainForm compares KeyCode and Modifiers with the stored pair, so KeyData is kept whole. A
    ''' modifier pressed alone is no key; Enter and Escape stay with the OK and Cancel buttons.
    ''' </summary>
    Private Sub KeyBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtPauseKey.KeyDown, txtTriggerKey.KeyDown, txtRefreshKey.KeyDown
        ' Set before the modifier check, so no key pressed in the box produces a character,
        ' including a lone modifier.
        e.SuppressKeyPress = True
        ' Keys.Menu is the Alt key. When a modifier is pressed alone, the box keeps its previous
        ' key, and the next key pressed together with the modifier is stored with it.
        If e.KeyCode = Keys.ShiftKey OrElse e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.Menu Then Return
        ' KeyData is KeyCode Or Modifiers; for example, Ctrl+F5 gives Keys.F5 Or Keys.Control.
        SetKey(DirectCast(sender, TextBox), e.KeyData)
    End Sub

    ''' <summary>
    ''' Only the boxes change here. The defaults reach Settings only in OnOk.
    ''' </summary>
    Private Sub btnDefaultKeys_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDefaultKeys.Click
        SetKey(txtPauseKey, Settings.DefaultPauseKey Or Settings.DefaultPauseModifier)
        SetKey(txtTriggerKey, Settings.DefaultTriggerKey Or Settings.DefaultTriggerModifier)
        SetKey(txtRefreshKey, Settings.DefaultRefreshKey Or Settings.DefaultRefreshModifier)
    End Sub

    Private Sub btnCheckNow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCheckNow.Click
        RaiseEvent RequestForceUpdateSearch(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnOk()
        ' Converts the Decimal value to Integer. The Maximum set in the constructor keeps it
        ' within range.
        Settings.AutoSaveInterval = CInt(nudAutoSaveInterval.Value)
        Settings.AutoSavePath = txtAutoSavePath.Text

        ' Keys.KeyCode masks the low 16 bits and Keys.Modifiers the high ones, so a Tag of Ctrl+F5
        ' yields PauseKey F5 and PauseModifier Control. Tag always holds a Keys value, because
        ' every box went through SetKey in the constructor.
        Settings.PauseKey = CType(txtPauseKey.Tag, Keys) And Keys.KeyCode
        Settings.PauseModifier = CType(txtPauseKey.Tag, Keys) And Keys.Modifiers
        Settings.TriggerKey = CType(txtTriggerKey.Tag, Keys) And Keys.KeyCode
        Settings.TriggerModifier = CType(txtTriggerKey.Tag, Keys) And Keys.Modifiers
        Settings.RefreshKey = CType(txtRefreshKey.Tag, Keys) And Keys.KeyCode
        Settings.RefreshModifier = CType(txtRefreshKey.Tag, Keys) And Keys.Modifiers

        ' The check boxes map only to True or False; UseDefault is never written here.
        Settings.ShowMilliseconds = If(chkShowMilliseconds.Checked, TriState.True, TriState.False)
        Settings.UpdateCheck = If(chkUpdateCheck.Checked, TriState.True, TriState.False)

        Settings.UseDefaultBleAddress = If(chkUseDefaultBleAddress.Checked, TriState.True, TriState.False)
        ' Both texts are stored exactly as typed, with no checks.
        Settings.DefaultBleAddress = txtDefaultBleAddress.Text
        Settings.UseCustomAlertSound = If(chkUseCustomAlertSound.Checked, TriState.True, TriState.False)
        Settings.CustomAlertSound = txtCustomAlertSound.Text
    End Sub
End Class
End Namespace
