#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Sockets
Imports TelviZa.Connection
Imports TelviZa.Core
Imports TelviZa.Core.NativeMethods
Imports TelviZa.Core.NativeTypes
Imports TelviZa.Devices
Imports TelviZa.Network
Imports TelviZa.UI
Imports TelviZa.UI.LCD

#End Region

Namespace UI
    ''' <summary>
    ''' The applications main form, containing all logic
    ''' </summary>
    <ComVisible(False)> Friend NotInheritable Class MainForm
        Inherits Form

#Region "Vars"
        Private Const MaxValuesProcessedByProgram As Integer = 12
        Private Const MinTimeDiffDataAvalanche As Integer = 83
#End Region

#Region "State Codes"

        ''' <summary>
        ''' Selects the two-line message shown by UpdateWarnRegion. Devices pass a Byte through
        ''' HandleChangeInWarnStateRequested, which casts it to this type, so these byte values are
        ''' shared with device code; a byte with no member here reaches Case Else in
        ''' UpdateWarnRegion and ends in an exception.
        ''' </summary>
        Friend Enum WarnState As Byte
#Region "Enum"
            ''' <summary>
            ''' The only state that hides the warning labels; in this state UpdateWarnRegion shows
            ''' the manual trigger button instead, but only when ManualTrigger is set.
            ''' </summary>
            NoWarn = &H0
            NotConnected = &H1
            NoData = &H2
            NoDataNetwork = &H3
            OpenFileLoading = &H10
            BeginConnect = &H11
            Connecting = &H12
            Processing = &H13
            RefreshingPortList = &H15
            ''' <summary>
            ''' The four Trigger states are set while Connection_DataReceived holds readings back;
            ''' TriggerIntervall also reads the last stored entry to show when the next one is due.
            ''' </summary>
            TriggerIntervall = &H20
            TriggerAuto = &H21
            TriggerRange = &H22
            TriggerTimeRange = &H23
            GeneralLoading = &H24
            ''' <summary>
            ''' Set and cleared by MenuPause_Click.
            ''' </summary>
            Paused = &H30
#End Region
        End Enum
#End Region

#Region "Delegates"

        ''' <summary>
        ''' Each delegate matches the signature of one method that may be called off the UI thread,
        ''' so that method can pass itself to Control.Invoke and run again on the UI thread;
        ''' changing such a method's parameters needs the matching delegate changed too.
        ''' </summary>
        Public Delegate Sub AbortEstablishingConnectionOfDeviceDelegate(ByVal sender As Object, ByVal e As EventArgs)
        Private Delegate Sub ChangeInWarnStateRequestedDelegate(ByVal State As Byte)
        Private Delegate Sub Connection_DataReceived_Delegate(ByVal sender As Object, ByVal args As TelviZa.Connection.DataReceivedEventArgs)
        Public Delegate Sub HandleDiscoveredBleDevicesDelegate(ByVal sender As Object, ByVal e As EventArgs)
        Private Delegate Sub LockGuiDelegate(ByVal Lock As Boolean)
        Private Delegate Sub LogViewResetRequestedDelegate(ByVal sender As Object, ByVal args As EventArgs)
        Public Delegate Sub OnBleChooserClosedDelegate(ByVal sender As Object, ByVal e As EventArgs)
        Private Delegate Sub RefreshLockDelegate(ByVal sender As Object, ByVal Locked As Boolean)
        Private Delegate Sub UpdateWarnRegionDelegate(ByVal State As WarnState, ByVal Progress As Integer)

#End Region

#Region "Declarations"

#Region "Controls"

        ''' <summary>
        ''' Kept as a field because LockGui walks its top-level items to enable or disable the whole
        ''' bar at once.
        ''' </summary>
        Private MainMenu As MainMenu

        ''' <summary>
        ''' WithEvents lets the Handles clauses below attach the Click and Popup handlers; items
        ''' that have children, such as MenuFileCopy and MenuFileLanguage, raise Popup when opened,
        ''' while leaf items raise Click.
        ''' </summary>
        Private WithEvents MenuFile As MenuItem
        Private WithEvents MenuFileNew As MenuItem
        Private WithEvents MenuFileOpen As MenuItem
        Private WithEvents MenuFileSave As MenuItem
        Private WithEvents MenuFileCopy As MenuItem
        Private WithEvents MenuFileCopyWithHeader As MenuItem
        Private WithEvents MenuFileCopyAll As MenuItem
        Private WithEvents MenuFileCopySelection As MenuItem
        Private WithEvents MenuFileDisableStandby As MenuItem
        Private WithEvents MenuFileAutoSave As MenuItem
        Private MenuSeparator1 As MenuItem
        Private WithEvents MenuFileLanguage As MenuItem
        Private WithEvents MenuFileSettings As MenuItem
        Private MenuSeparator2 As MenuItem
        Private WithEvents MenuFileExit As MenuItem

        Private WithEvents MenuConnection As MenuItem
        Private WithEvents MenuConnectionDevice As MenuItem
        Private WithEvents MenuConnectionDisConnect As MenuItem
        Private MenuSeparator3 As MenuItem
        Private WithEvents MenuConnectionConnectServer As MenuItem
        Private WithEvents MenuConnectionStartStopServer As MenuItem
        Private MenuSeparator4 As MenuItem
        Private WithEvents MenuConnectionCreateShortcut As MenuItem

        Private WithEvents MenuAdvanced As MenuItem
        Private WithEvents MenuAdvancedAlert As MenuItem
        Private WithEvents MenuAdvancedManual As MenuItem
        Private WithEvents MenuAdvancedTrigger As MenuItem
        Private WithEvents MenuAdvancedMinMax As MenuItem
        Private WithEvents MenuAdvancedInterval As MenuItem
        Private WithEvents MenuAdvancedTimeRegion As MenuItem

        Private WithEvents MenuFunction As MenuItem

        Private WithEvents MenuPause As MenuItem

        Private MenuHelp As MenuItem
        Private WithEvents MenuHelpHelp As MenuItem
        Private WithEvents MenuHelpFeedback As MenuItem
        Private WithEvents MenuHelpCreateTroubleshootReport As MenuItem
        Private WithEvents MenuHelpPrivacy As MenuItem
        Private WithEvents MenuHelpAbout As MenuItem

        Private WithEvents MenuUpdate As MenuItem

        ''' <summary>
        ''' Not created in the constructor: MenuFileAutoSave_Click builds a new timer each time
        ''' auto-save starts and disposes it on stop, and the WithEvents assignment attaches
        ''' AutoSaveTimer_Tick to each new instance.
        ''' </summary>
        Private WithEvents AutoSaveTimer As Timer
        ''' <summary>
        ''' The LCD control is replaced by CheckLCD whenever a reading or a device selection needs
        ''' another LCD type, so code must read this field afresh instead of keeping the instance.
        ''' </summary>
        Private Lcd As LcdBase

        Private lblCurrentText As Label
        Private lblCurrent As Label

        Private lblMinText As Label
        Private lblMin As Label

        Private lblMaxText As Label
        Private lblMax As Label

        Private lblAvgText As Label
        Private lblAvg As Label

        Private lblAvg1minText As Label
        Private lblAvg1min As Label

        ''' <summary>
        ''' Hidden by MainForm_Resize when it would reach into the warning area or below the window.
        ''' </summary>
        Private Logo As Logo
        ''' <summary>
        ''' Shown only in manual trigger mode (UpdateWarnRegion with NoWarn); enabled when a reading
        ''' arrives and disabled on disconnect or when the mode is toggled, so a click has a recent
        ''' App.LastFrame to log.
        ''' </summary>
        Private WithEvents btnTrigger As Button

        ''' <summary>
        ''' Header and message lines of the warning region; MainForm_Resize stacks them at the
        ''' bottom of the left column in the same rectangle the trigger button covers, and
        ''' UpdateWarnRegion decides which of the two is shown.
        ''' </summary>
        Private lblWarning1 As Label
        Private lblWarning2 As Label

        Private scLogContainer As SplitContainer
        ''' <summary>
        ''' Rows carry seven cells in column order: an empty dummy cell, index, time, primary value,
        ''' primary unit, secondary value, secondary unit. The dummy column is kept at width 0 by
        ''' lvLog_Resize and skipped by CopyToClipboard, which starts at column 1.
        ''' </summary>
        Private WithEvents lvLog As BufferedListView
        Private chDummy As ColumnHeader
        Private chIndex As ColumnHeader
        Private chTime As ColumnHeader
        Private chValue As ColumnHeader
        Private chUnit As ColumnHeader
        Private chSecValue As ColumnHeader
        Private chSecUnit As ColumnHeader
        ''' <summary>
        ''' Receives this form through its Form property; its DetailsViewChanged event drives the
        ''' selection in the log.
        ''' </summary>
        Private WithEvents Chart As ChartControl

        Private ToolTip As ToolTip

        ''' <summary>
        ''' Overlay docked over the client area while a Bluetooth LE connection is being set up;
        ''' Escape in MainForm_KeyDown aborts the attempt only while it is visible.
        ''' </summary>
        Private Wait As WaitControl
        Private WithEvents LogContext As ContextMenu
        Private WithEvents LogContextAutoScroll As MenuItem
        Private WithEvents LogContextClearSelection As MenuItem
        Private WithEvents LogContextSaveSelection As MenuItem
        Private WithEvents LogContextCopyAll As MenuItem
        Private WithEvents LogContextCopySelection As MenuItem
        Private WithEvents LogContextSaveAs As MenuItem


#End Region

#Region "Data"

        ''' <summary>
        ''' Target of every auto-save tick; a new name is made each time auto-save starts, so a
        ''' restart does not overwrite the earlier file.
        ''' </summary>
        Private AutoSaveFile As String

        ''' <summary>
        ''' Limits the low-battery message to one per connection; Connection_Connected clears it.
        ''' </summary>
        Private LowBattShown As Boolean

        ''' <summary>
        ''' Last answer of AutoScrollEnabled, kept as it is while the log is empty; it starts True
        ''' so the first rows are followed.
        ''' </summary>
        Private LogAutoScroll As Boolean

        ''' <summary>
        ''' Both triggers are one-shot: ShowAlert clears AlertTrigger after reporting, and
        ''' Connection_DataReceived clears StartTrigger once it fires. Nothing means off.
        ''' </summary>
        Private AlertTrigger As Trigger
        Private StartTrigger As Trigger
        ''' <summary>
        ''' Range filter bounds. Connection_DataReceived applies them only when MinValue &lt;
        ''' MaxValue, while the menu check mark and CheckServerWithTrigger treat any MinValue
        ''' &lt;&gt; MaxValue as on; turning the filter off sets both to 0.
        ''' </summary>
        Private MinValue As Double
        Private MaxValue As Double
        ''' <summary>
        ''' False holds back readings outside the range; True holds back readings strictly inside
        ''' it.
        ''' </summary>
        Private InvertMinMax As Boolean
        ''' <summary>
        ''' When set, readings only update App.LastFrame and the LCD; nothing is logged until
        ''' btnTrigger_Click.
        ''' </summary>
        Private ManualTrigger As Boolean
        ''' <summary>
        ''' Minimum gap between logged entries; TimeSpan.Zero means off.
        ''' </summary>
        Private IntervalTrigger As TimeSpan
        ''' <summary>
        ''' Daily logging window; both at Nothing means off. Connection_DataReceived compares them
        ''' with the current time of day placed on 1 January of year 1, so they compare as times of
        ''' day only when they carry that same date.
        ''' </summary>
        Private StartTime As Date
        Private EndTime As Date
        ''' <summary>
        ''' Stops logging only: the LCD keeps showing readings while paused.
        ''' </summary>
        Private Pause As Boolean
        ''' <summary>
        ''' Set during ResetListview so that Connection_NoDataReceived leaves the warning region to
        ''' the progress display.
        ''' </summary>
        Private HideNoData As Boolean

        ''' <summary>
        ''' Set by every received reading or store, and cleared by File &gt; New and by a save that
        ''' did not throw; Me_FormClosing asks before discarding.
        ''' </summary>
        Private UnsavedData As Boolean

        ''' <summary>
        ''' Whether the log currently uses the two-value column layout; UpdateListView reruns
        ''' lvLog_Resize only when App.Data.ContainsMultipleValues differs from it.
        ''' </summary>
        Private HadSecondary As Boolean

#End Region

#Region "BLE-Related"

        ''' <summary>
        ''' Set only when ConnectDevice picks a Bluetooth LE connection and cleared at the start of
        ''' each connect, so the BLE checks in Connection_DataReceived and DisconnectDevice run only
        ''' for such connections.
        ''' </summary>
        Friend BleConnection As BLE

        ''' <summary>
        ''' Cleared when the chooser closes and on disconnect.
        ''' </summary>
        Private BleChooserAlreadyOpen As Boolean

        ''' <summary>
        ''' Set once the BLE connection reports that it has finished waiting for further devices;
        ''' HandleDiscoveredBleDevices then connects to a single found device and clears it again.
        ''' </summary>
        Private _WaitedForAdditionalBleDevices As Boolean

        ''' <summary>
        ''' Keeps the dropped-connection message from appearing again for every reading while the
        ''' first one is still open; it is cleared when that box is confirmed.
        ''' </summary>
        Private ReplugRestartMessageAlreadyShown As Boolean

        ''' <summary>
        ''' Raised at the end of HandleDiscoveredBleDevices, only on the paths that do not exit
        ''' early.
        ''' </summary>
        Public Event BleDeviceListUpdated(ByVal sender As Object, ByVal args As EventArgs)

        ''' <summary>
        ''' Raised by NotifyWaitControl with each connection stage.
        ''' </summary>
        Public Event BleDeviceConnectingStageChanged(ByVal sender As Object, ByVal args As WaitControlEventArgs)

        ''' <summary>
        ''' Assigned on the chooser's own thread in StartChooseBleDeviceDialog; WithEvents routes
        ''' its FormClosed to OnBleChooserClosed.
        ''' </summary>
        Private WithEvents BleChooser As DiscoveredBleDevicesDialog

#End Region

        ''' <summary>
        ''' The progress percentage last shown; the warning is redrawn only when it changes.
        ''' </summary>
        Private LastPercent As Integer

        ''' <summary>
        ''' Times of the last minimum and maximum put into the tooltips, so UpdateLabels(Frame) sets
        ''' a tooltip only when that time changes.
        ''' </summary>
        Private LastTooltipLow As DateTime
        Private LastTooltipHigh As DateTime

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Creates the menus, the log's context menu and the controls, then sizes the window. The
        ''' left column holds the LCD, the five value rows, the logo and, at the bottom, the warning
        ''' labels that share their place with the trigger button (see MainForm_Resize); the log and
        ''' the chart fill the rest. SetText comes last because it uses every item.
        ''' </summary>
        Friend Sub New()
            ' KeyPreview sends key presses to MainForm_KeyDown before the focused control, so the
            ' shortcuts work while the log or the chart has focus.
            KeyPreview = True
            Icon = Helper.DefaultIcon
            Font = Helper.DefaultFont

            'Menus
            MenuFileNew = New MenuItem()
            MenuFileOpen = New MenuItem()
            MenuFileSave = New MenuItem()
            MenuFileCopyWithHeader = New MenuItem()
            MenuFileCopyAll = New MenuItem()
            MenuFileCopySelection = New MenuItem()
            ' The copy submenu: its items toggle the header option and copy all rows or only the
            ' selection.
            MenuFileCopy = New MenuItem("", {MenuFileCopyWithHeader, MenuFileCopyAll, MenuFileCopySelection})
            MenuFileDisableStandby = New MenuItem()
            MenuFileAutoSave = New MenuItem()
            MenuSeparator1 = New MenuItem("-")
            ' The placeholder makes the item a submenu, so Popup fires and builds the real list.
            MenuFileLanguage = New MenuItem("", {New MenuItem("dummy")})
            MenuFileSettings = New MenuItem()
            MenuSeparator2 = New MenuItem("-")
            MenuFileExit = New MenuItem()
            MenuFile = New MenuItem("", {MenuFileNew, MenuFileOpen, MenuFileSave, MenuFileCopy, MenuFileDisableStandby, MenuFileAutoSave, MenuSeparator1, MenuFileLanguage, MenuFileSettings, MenuSeparator2, MenuFileExit})

            MenuConnectionDevice = New MenuItem()
            ' Same placeholder idea as the language menu. MenuConnection_Popup and
            ' MenuConnectionDisConnect_Popup replace its children; when they clear them all, it
            ' becomes a plain item whose Click connects or disconnects.
            MenuConnectionDisConnect = New MenuItem("", {New MenuItem("dummy")})
            MenuSeparator3 = New MenuItem("-")
            MenuConnectionConnectServer = New MenuItem()
            MenuConnectionStartStopServer = New MenuItem()
            MenuSeparator4 = New MenuItem("-")
            MenuConnectionCreateShortcut = New MenuItem()
            MenuConnection = New MenuItem("", {MenuConnectionDevice, MenuConnectionDisConnect, MenuSeparator3, MenuConnectionConnectServer, MenuConnectionStartStopServer, MenuSeparator4, MenuConnectionCreateShortcut})

            MenuAdvancedManual = New MenuItem()
            MenuAdvancedAlert = New MenuItem()
            MenuAdvancedTrigger = New MenuItem()
            MenuAdvancedMinMax = New MenuItem()
            MenuAdvancedInterval = New MenuItem()
            MenuAdvancedTimeRegion = New MenuItem()
            MenuAdvanced = New MenuItem("", {MenuAdvancedManual, MenuAdvancedAlert, MenuAdvancedTrigger, MenuAdvancedMinMax, MenuAdvancedInterval, MenuAdvancedTimeRegion})

            MenuFunction = New MenuItem()
            ' Only devices with an extra function get a usable Function menu, and the device
            ' itself fills it; the same steps repeat whenever App.SelectedDevice changes.
            MenuFunction.Enabled = App.SelectedDevice.HasExtraFunction
            If App.SelectedDevice.HasExtraFunction Then App.SelectedDevice.CreateFunctionMenu(MenuFunction)

            MenuPause = New MenuItem()

            MenuHelpHelp = New MenuItem()
            MenuHelpCreateTroubleshootReport = New MenuItem()
            MenuHelpFeedback = New MenuItem()
            MenuHelpPrivacy = New MenuItem()
            MenuHelpAbout = New MenuItem()
            MenuHelp = New MenuItem("", {MenuHelpHelp, MenuHelpCreateTroubleshootReport, MenuHelpFeedback, MenuHelpPrivacy, MenuHelpAbout})

            ' Shown by OnNewUpdate once an update is found.
            MenuUpdate = New MenuItem()
            MenuUpdate.Visible = False

            ' The order here is the order on the menu bar; MenuUpdate is last so OnNewUpdate can
            ' right-align it.
            MainMenu = New MainMenu({MenuFile, MenuConnection, MenuAdvanced, MenuFunction, MenuPause, MenuHelp, MenuUpdate})
            Menu = MainMenu

            LogContextAutoScroll = New MenuItem()
            LogContextClearSelection = New MenuItem()
            LogContextCopyAll = New MenuItem()
            LogContextCopySelection = New MenuItem()
            LogContextSaveAs = New MenuItem()
            LogContext = New ContextMenu({LogContextAutoScroll, LogContextClearSelection, LogContextCopyAll, LogContextCopySelection, LogContextSaveAs})

            'Controls
            Lcd = New UI.LCD.TelviZa_2025()
            Lcd.Location = New Point(Helper.OPadX, Helper.OPadY)
            Controls.Add(Lcd)
            CheckLCD(App.SelectedDevice.GetType.FullName)

            lblCurrentText = New Label()
            lblCurrent = New Label()
            lblMinText = New Label()
            lblMin = New Label()
            lblMaxText = New Label()
            lblMax = New Label()
            lblAvgText = New Label()
            lblAvg = New Label()
            lblAvg1minText = New Label()
            lblAvg1min = New Label()

            ' One row per pair under the LCD: caption left, value right-aligned, together as wide
            ' as the LCD.
            Dim TextLabels() As Label = {lblCurrentText, lblMinText, lblMaxText, lblAvgText, lblAvg1minText}
            Dim ValueLabels() As Label = {lblCurrent, lblMin, lblMax, lblAvg, lblAvg1min}
            ' Row height scales with the display: with MulY = 1.25, 18 * 1.25 = 22.5, and CInt
            ' rounds half to even, giving 22.
            Dim RowHeight As Integer = CInt(18 * Helper.MulY)
            For I As Integer = 0 To TextLabels.Length - 1
                ' The caption is 130 * MulX wide and the value takes the rest of the LCD width:
                ' with MulX = 1 and a 300-pixel LCD, the caption is 130 and the value 170, both at
                ' top Lcd.Bottom + IPadY + I * RowHeight.
                TextLabels(I).Bounds = New Rectangle(Helper.OPadX, Lcd.Bottom + Helper.IPadY + I * RowHeight, CInt(130 * Helper.MulX), RowHeight)
                TextLabels(I).TextAlign = ContentAlignment.MiddleLeft
                ValueLabels(I).Bounds = New Rectangle(TextLabels(I).Right, TextLabels(I).Top, Lcd.Width - TextLabels(I).Width, RowHeight)
                ValueLabels(I).TextAlign = ContentAlignment.MiddleRight
                ' "-.---" is the text used throughout the form for "no value".
                ValueLabels(I).Text = "-.---"
            Next
            Controls.AddRange(TextLabels)
            Controls.AddRange(ValueLabels)

            Logo = New Logo()
            Logo.Location = New Point(Helper.OPadX, lblAvg1min.Bottom + Helper.IPadY)

            ' Bounds of the button and the warnings are set in MainForm_Resize; the warnings keep
            ' this height, two lines each.
            btnTrigger = New Button()
            btnTrigger.Visible = False
            btnTrigger.UseVisualStyleBackColor = True

            lblWarning1 = New Label()
            lblWarning1.Font = Helper.BoldFont
            ' Both warning labels get this height, which MainForm_Resize and the minimum window
            ' size depend on.
            lblWarning1.Height = CInt(32 * Helper.MulY)
            lblWarning1.TextAlign = ContentAlignment.BottomLeft
            lblWarning2 = New Label()
            lblWarning2.Height = lblWarning1.Height

            lvLog = New BufferedListView()
            lvLog.Dock = DockStyle.Fill
            lvLog.View = View.Details
            lvLog.FullRowSelect = True
            ' Multi-selection allows copying and saving a range; HideSelection = False keeps the
            ' chart-driven selection visible when the log loses focus.
            lvLog.MultiSelect = True
            lvLog.HideSelection = False
            lvLog.ContextMenu = LogContext
            chDummy = New ColumnHeader()
            chIndex = New ColumnHeader()
            chTime = New ColumnHeader()
            chValue = New ColumnHeader()
            chUnit = New ColumnHeader()
            chSecValue = New ColumnHeader()
            chSecUnit = New ColumnHeader()
            ' UpdateListView and ResetListview fill cells in exactly this order, and lvLog_Resize
            ' sets widths through these fields, so this order must stay in step with them.
            lvLog.Columns.AddRange({chDummy, chIndex, chTime, chValue, chUnit, chSecValue, chSecUnit})

            Chart = New ChartControl()
            Chart.Dock = DockStyle.Fill
            Chart.Form = Me

            ' Log above, chart below, right of the left column.
            scLogContainer = New SplitContainer()
            scLogContainer.Orientation = Orientation.Horizontal
            ' Anchored on all sides so it follows window resizes once its bounds are set below.
            scLogContainer.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            scLogContainer.Panel1.Controls.Add(lvLog)
            scLogContainer.Panel2.Controls.Add(Chart)

            ToolTip = New ToolTip()

            Controls.AddRange(New Control() {Logo, btnTrigger, lblWarning1, lblWarning2, scLogContainer})

            ' Added last: it docks over the whole client area while shown.
            Wait = New WaitControl(Me)
            Controls.Add(Wait)

            'Sizes
            ' The smallest window still fits the value rows above the trigger button (MainForm_Resize
            ' puts its top 2 * warning height + 14 + OPadX above the bottom) and a 200 px log.
            ClientSize = New Size(Lcd.Right + CInt(200 * Helper.MulX) + Helper.OPadX * 2, lblAvg1min.Bottom + Helper.IPadY + lblWarning1.Height * 2 + 14 + Helper.OPadX)
            ' MinimumSize takes the outer Size that results from the small client size just set,
            ' so the window cannot shrink below it; the next line then sets the usual starting
            ' size of 800 x 500, scaled.
            MinimumSize = Size
            ClientSize = New Size(CInt(800 * Helper.MulX), CInt(500 * Helper.MulY))
            ' Fills the area right of the LCD column with OPadX on both sides and OPadY above and
            ' below; anchoring keeps this relation when the window grows.
            scLogContainer.Bounds = New Rectangle(Lcd.Right + Helper.OPadX, Helper.OPadY, ClientSize.Width - Lcd.Right - Helper.OPadX * 2, ClientSize.Height - Helper.OPadY * 2)
            scLogContainer.SplitterDistance = scLogContainer.Height \ 2

            LogAutoScroll = True
            ' Runs last because it sets the text of every menu item, label and column created
            ' above, and it also sets the initial not-connected warning.
            SetText()
        End Sub

#End Region

#Region "Functions"

#Region "Worker-Functions"

        ''' <summary>
        ''' Shortcuts come from Settings, except Escape and Ctrl+C; each check runs on its own, so
        ''' one key press can match more than one if the settings overlap.
        ''' </summary>
        Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
            'Abort BLE-Connection on Escape
            If e.KeyCode = Keys.Escape And Wait.Visible Then
                AbortEstablishingConnectionOfDevice(Me, EventArgs.Empty)
            End If

            ' Ctrl+C copies the selected rows when there is a selection and the whole log
            ' otherwise.
            If e.Modifiers = Keys.Control OrElse e.Modifiers = Keys.ControlKey Then
                'Copy to clipboard
                If e.KeyCode = Keys.C Then
                    CopyToClipboard(lvLog.SelectedItems.Count > 0)
                End If
            End If

            'Pause
            If e.Modifiers = Settings.PauseModifier AndAlso e.KeyCode = Settings.PauseKey Then
                MenuPause_Click(sender, e)
            End If

            'Trigger
            If e.Modifiers = Settings.TriggerModifier AndAlso e.KeyCode = Settings.TriggerKey AndAlso btnTrigger.Visible AndAlso btnTrigger.Enabled Then
                btnTrigger_Click(sender, e)
                ' The focus leaves the button, whose own Space would log the value a second time.
                lvLog.Focus()
            End If

            'Refresh
            If e.Modifiers = Settings.RefreshModifier AndAlso e.KeyCode = Settings.RefreshKey Then
                If App.Connection IsNot Nothing Then
                    If MessageBox.Show(App.L("MainForm.Warning.RefreshDisconnect"), App.L("MainForm.Warning.Warning"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                        'Disconnect
                        DisconnectDevice()
                    End If
                End If

                If App.Connection Is Nothing Then
                    'Update ComPort list
                    ReloadComPorts()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stacks the warning labels at the bottom of the left column and lays the trigger button
        ''' over both. With warning height 32, client height 500 and OPadX = 10: lblWarning2 top is
        ''' 458, lblWarning1 top is 458 - 32 - 4 = 422, and the button top is 412 with height 32 +
        ''' 32 + 14 = 78, so the button ends at 490, the bottom of lblWarning2.
        ''' </summary>
        Private Sub MainForm_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
            'Adjust warning-bounds
            lblWarning2.Bounds = New Rectangle(Helper.OPadX, ClientSize.Height - Helper.OPadX - lblWarning1.Height, Lcd.Width, lblWarning1.Height)
            lblWarning1.Bounds = New Rectangle(Helper.OPadX, lblWarning2.Top - lblWarning1.Height - 4, Lcd.Width, lblWarning1.Height)
            btnTrigger.Bounds = New Rectangle(lblWarning1.Left, lblWarning1.Top - 10, lblWarning2.Width, (lblWarning1.Height + lblWarning2.Height) + 14)

            'Hide Logo
            If lblWarning1.Visible OrElse btnTrigger.Visible Then
                ' With anything shown at the bottom, the logo stays visible only if its bottom
                ' plus padding is above the button's top, which lies 10 pixels above the warnings;
                ' otherwise only the window bottom limits it.
                Logo.Visible = ((Logo.Bottom + Helper.IPadY) < btnTrigger.Top)
            Else
                Logo.Visible = ((Logo.Bottom + Helper.IPadY) < ClientSize.Height)
            End If
        End Sub

        ''' <summary>
        ''' On shown Start-Up logic
        ''' </summary>
        Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
            'Handle command-line-arguments
            Dim sDevice As String = String.Empty
            Dim sComPort As String = String.Empty
            Dim sConnectionString As String = String.Empty
            Dim bConnect As Boolean = False
            Dim sNetworkServer As String = String.Empty
            Dim sNetworkClient As String = String.Empty
            Dim bAutoSave As Boolean = False

            Try
                ' Element 0 is the program path, so the arguments start at index 1. More than two
                ' elements means flag mode, and exactly one argument that names an existing file
                ' loads it as a log; a lone flag such as -CONNECT gives length 2, is not a file,
                ' and is ignored.
                Dim args() As String = Environment.GetCommandLineArgs()
                If args.Length > 2 Then
                    Dim ArgIndex As Integer = 1
                    While ArgIndex < args.Length
                        args(ArgIndex) = args(ArgIndex).ToUpperInvariant
                        ' Only flags are upper-cased: a flag's value is read below and skipped, so
                        ' ports, addresses and device names keep their case. Re-encoding UTF-8
                        ' bytes as ASCII turns each non-ASCII byte into '?', so "Ü" becomes "??".
                        args(ArgIndex) = Encoding.ASCII.GetString(Encoding.UTF8.GetBytes(args(ArgIndex)))

                        Select Case args(ArgIndex).ToUpperInvariant
                            Case "-DEVICE", "/DEVICE"
                                'Default Device
                                sDevice = args(ArgIndex + 1)
                                ArgIndex += 2
                            Case "-COMPORT", "/COMPORT"
                                'Connect to Port
                                sComPort = args(ArgIndex + 1)
                                ArgIndex += 2
                            Case "-CONNECT", "/CONNECT"
                                'Connect now
                                bConnect = True
                                ArgIndex += 1
                            Case "-NETCONNECT", "/NETCONNECT"
                                'Connection-string
                                sConnectionString = args(ArgIndex + 1)
                                ArgIndex += 2
                            Case "-NETSERVER", "/NETSERVER"
                                'Start Server
                                sNetworkServer = args(ArgIndex + 1)
                                ArgIndex += 2
                            Case "-NETCLIENT", "/NETCLIENT"
                                'Start Client
                                sNetworkClient = args(ArgIndex + 1)
                                ArgIndex += 2
                            Case "-AUTOSAVE", "/AUTOSAVE"
                                bAutoSave = True
                                ArgIndex += 1
                            Case Else
                                ' Any other word stops parsing; the InvalidOperationException
                                ' catch below reports it, and none of the startup steps after the
                                ' loop run.
                                Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownArgument"), args(ArgIndex)))
                        End Select
                    End While
                ElseIf args.Length = 2 AndAlso IO.File.Exists(args(1)) Then
                    'Try to load external file
                    Try
                        ' A file that fails to load is skipped without a message; because the
                        ' exception jumps past them, the chart, labels and log are refreshed only
                        ' after a successful load.
                        App.Data.LoadFromXml(args(1))
                        Chart.Update()
                        UpdateLabels()
                        ResetListview()
                    Catch

                    End Try
                End If

                ' Auto-save starts before any connection, so the first readings already go to the
                ' file.
                If bAutoSave Then
                    'Start AutoSave functionality
                    MenuFileAutoSave_Click(Me, EventArgs.Empty)
                End If

                ' A network client replaces the whole device path: no device type is selected, and
                ' the -DEVICE, -COMPORT, -CONNECT and -NETSERVER values are not used.
                If String.IsNullOrEmpty(sNetworkClient) Then
                    'Use TelviZa 2025 if no default device given
                    If String.IsNullOrEmpty(sDevice) Then
                        'Get default device from settings
                        sDevice = Settings.DefaultDevice
                        If String.IsNullOrEmpty(sDevice) Then
                            sDevice = "TelviZa 2025"
                        End If
                        'Replace spaces with underscores
                        sDevice = sDevice.Replace(" "c, "_"c)
                    End If

                    If Not String.IsNullOrEmpty(sDevice) Then
                        'Try to find device-type defined by argument
                        Dim tDevice As Type = System.Reflection.Assembly.GetExecutingAssembly.GetType(App.RootNameSpace & ".Devices." & sDevice)

                        If tDevice Is Nothing Then
                            'No device-type found, throw error
                            Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownDevice"), sDevice))
                        Else
                            ' Only a public instance constructor taking a Byte array qualifies; it
                            ' is called below with an empty array.
                            Dim DeviceConstructor As Reflection.ConstructorInfo = tDevice.GetConstructor(
                                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance, Nothing,
                                Reflection.CallingConventions.Any, {GetType(Byte())}, Nothing)

                            If DeviceConstructor Is Nothing Then
                                'No device-type found, throw error
                                Throw New InvalidOperationException(String.Format(App.ICul, App.L("MainForm.Error.UnknownDevice"), sDevice))
                            End If

                            ' Replacing App.SelectedDevice means the Function menu and the LCD
                            ' must follow, the same steps as in MenuConnectionDevice_Click.
                            App.SelectedDevice = DirectCast(DeviceConstructor.Invoke(New Object() {New Byte() {}}), Devices.Device)
                            MenuFunction.Enabled = App.SelectedDevice.HasExtraFunction
                            If (App.SelectedDevice IsNot Nothing AndAlso App.SelectedDevice.HasExtraFunction) Then
                                App.SelectedDevice.CreateFunctionMenu(MenuFunction)
                            End If
                            CheckLCD(tDevice.FullName)
                        End If
                    End If

                    If bConnect Then
                        'Connect
                        If Not String.IsNullOrEmpty(sComPort) Then
                            ' A port from -COMPORT is joined with the device's serial settings,
                            ' the same form MenuConnectionConnectItem_Click builds; with neither a
                            ' port nor a connection string, the empty string lets ConnectDevice
                            ' choose USB HID or the simulator.
                            Me.ConnectDevice(sComPort & "," & App.SelectedDevice.ComSettings)
                        ElseIf Not String.IsNullOrEmpty(sConnectionString) Then
                            Me.ConnectDevice(sConnectionString)
                        Else
                            Me.ConnectDevice("")
                        End If

                        UpdateWarnRegion(WarnState.NoWarn, 0)
                    End If

                    If Not String.IsNullOrEmpty(sNetworkServer) Then
                        'Start server
                        Dim parts() As String = sNetworkServer.Split(":"c)
                        App.Server = New Server(parts(0), CInt(parts(1)))
                    End If
                Else
                    ConnectNetwork(sNetworkClient)
                End If
            Catch ioex As InvalidOperationException
                MsgBox(String.Format(App.ICul, App.L("MainForm.Error.ArgumentError"), ioex.Message), MsgBoxStyle.Critical)
                ' An argument error returns before the log is focused and before the update check.
                Return
            Catch iox As IndexOutOfRangeException
                MsgBox(String.Format(App.ICul, App.L("MainForm.Error.ArgumentError"), iox.Message), MsgBoxStyle.Critical)
                Return
            End Try

            lvLog.Focus()

            ' The check runs on the thread pool through StartUpdateSearch, so startup does not
            ' wait for it.
            If TelviZa.Core.Settings.UpdateCheck = TriState.True Then StartUpdateSearch(False)
        End Sub

        Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
            ' DefaultButton2 makes No the default answer; No cancels the close and keeps the
            ' unsaved log, and Yes carries on.
            If (UnsavedData) AndAlso (MsgBox(App.L("MainForm.Warning.UnsavedLog"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No) Then
                e.Cancel = True
                Return
            End If

            ' Clicking while checked stops auto-save, which first writes one last save.
            If MenuFileAutoSave.Checked Then
                MenuFileAutoSave_Click(sender, e)
            End If

            ' Closing the connection also stops a running server and resets the standby state.
            DisconnectDevice()

            ' Only this process ends here; other instances of the program keep running.
            Dim thisProc() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("DMM Tool")
            For Each proc In thisProc
                If proc.Id = System.Diagnostics.Process.GetCurrentProcess().Id Then proc.Kill()
            Next
        End Sub

        Private Sub Form_Unload(ByVal Cancel As Integer)
            Cancel = 1
            Application.ExitThread()
            Application.Exit()
            Me.Close()
        End Sub

        ''' <summary>
        ''' When the view follows the end, a size change keeps the last row in sight.
        ''' </summary>
        Private Sub lvLog_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles lvLog.Resize
            If LogAutoScroll AndAlso lvLog.Items.Count > 0 Then
                lvLog.EnsureVisible(lvLog.Items.Count - 1)
            End If

            Dim Width As Integer = lvLog.ClientSize.Width
            lvLog.BeginUpdate()
            ' The single-value layout shares the width 20/40/25 percent plus the remainder for the
            ' unit: 500 pixels give 100, 200, 125 and 75, with both secondary columns at 0.
            ' Width-0 columns are also left out by CopyToClipboard.
            If (App.Data Is Nothing) OrElse (Not App.Data.ContainsMultipleValues) Then
                chDummy.Width = 0
                chIndex.Width = CInt(Width * 0.2)
                chTime.Width = CInt(Width * 0.4)
                chValue.Width = CInt(Width * 0.25)
                chUnit.Width = Width - (chIndex.Width + chTime.Width + chValue.Width)
                chSecValue.Width = 0
                chSecUnit.Width = 0
            Else
                ' The two-value layout uses 20/30/15/10/15 percent plus the remainder, so 500
                ' pixels give 100, 150, 75, 50, 75 and 50.
                chDummy.Width = 0
                chIndex.Width = CInt(Width * 0.2)
                chTime.Width = CInt(Width * 0.3)
                chValue.Width = CInt(Width * 0.15)
                chUnit.Width = CInt(Width * 0.1)
                chSecValue.Width = CInt(Width * 0.15)
                chSecUnit.Width = Width - (chIndex.Width + chTime.Width + chValue.Width + chUnit.Width + chSecValue.Width)
            End If
            lvLog.EndUpdate()
        End Sub

        ''' <summary>
        ''' Reapplies every visible string from App.L in the current language; it runs at
        ''' construction and after each language change. The title shows the model name when a
        ''' connection exists.
        ''' </summary>
        Private Sub SetText()
            If App.Connection IsNot Nothing Then
                Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.ConnectedWith") & App.SelectedDevice.Model
            Else
                Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
            End If
            MenuFile.Text = App.L("MainForm.Menu.File")
            MenuFileNew.Text = App.L("MainForm.Menu.FileNew")
            MenuFileOpen.Text = App.L("MainForm.Menu.FileOpen")
            MenuFileSave.Text = App.L("MainForm.Menu.FileSave")
            MenuFileCopy.Text = App.L("MainForm.Menu.Copy")
            MenuFileCopyWithHeader.Text = App.L("MainForm.Menu.CopyWithHeader")
            MenuFileCopyAll.Text = App.L("MainForm.Menu.CopyAll")
            MenuFileCopySelection.Text = App.L("MainForm.Menu.CopySelection")
            MenuFileDisableStandby.Text = App.L("MainForm.Menu.FileDisableStandby")
            MenuFileAutoSave.Text = App.L("MainForm.Menu.FileAutoSave")
            MenuFileLanguage.Text = App.L("MainForm.Menu.FileLanguage")
            MenuFileSettings.Text = App.L("MainForm.Menu.FileSettings")
            MenuFileExit.Text = App.L("MainForm.Menu.FileExit")

            MenuConnection.Text = App.L("MainForm.Menu.Connection")
            ' Model names use underscores internally and are shown with spaces.
            MenuConnectionDevice.Text = String.Format(App.ICul, App.L("MainForm.Menu.ConnectionDevice"), App.SelectedDevice.Model.Replace("_"c, " "c))
            MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionUsb")
            MenuConnectionConnectServer.Text = App.L("MainForm.Menu.ConnectionConnectServer")
            MenuConnectionStartStopServer.Text = App.L("MainForm.Menu.ConnectionServer")
            MenuConnectionCreateShortcut.Text = App.L("MainForm.Menu.ConnectionCreateShortcut")

            MenuAdvanced.Text = App.L("MainForm.Menu.Advanced")
            MenuAdvancedManual.Text = App.L("MainForm.Menu.AdvancedManual")
            MenuAdvancedAlert.Text = App.L("MainForm.Menu.AdvancedAlert")
            MenuAdvancedTrigger.Text = App.L("MainForm.Menu.AdvancedTrigger")
            MenuAdvancedMinMax.Text = App.L("MainForm.Menu.AdvancedRange")
            MenuAdvancedInterval.Text = App.L("MainForm.Menu.AdvancedInterval")
            MenuAdvancedTimeRegion.Text = App.L("MainForm.Menu.AdvancedRegion")

            MenuFunction.Text = App.L("MainForm.Menu.Function")

            MenuPause.Text = App.L("MainForm.Menu.Pause")

            MenuHelp.Text = App.L("MainForm.Menu.Help")
            MenuHelpHelp.Text = App.L("MainForm.Menu.HelpHelp")
            MenuHelpCreateTroubleshootReport.Text = App.L("MainForm.Menu.HelpTroubleshootReport")
            MenuHelpFeedback.Text = App.L("MainForm.Menu.HelpSendFeedback")
            MenuHelpPrivacy.Text = App.L("MainForm.Menu.HelpPrivacy")
            MenuHelpAbout.Text = App.L("MainForm.Menu.HelpAbout")

            MenuUpdate.Text = "  " & App.L("MainForm.Menu.UpdateAvailable")

            lblCurrentText.Text = App.L("MainForm.Info.Current")
            lblMinText.Text = App.L("MainForm.Info.Min")
            lblMaxText.Text = App.L("MainForm.Info.Max")
            lblAvgText.Text = App.L("MainForm.Info.Avg")
            lblAvg1minText.Text = App.L("MainForm.Info.Avg1Min")

            UpdateWarnRegion(WarnState.NotConnected, 0)
            btnTrigger.Text = App.L("MainForm.ManualTrigger")

            chIndex.Text = App.L("MainForm.Log.Index")
            chTime.Text = App.L("MainForm.Log.Time")
            chValue.Text = App.L("MainForm.Log.Value")
            chUnit.Text = App.L("MainForm.Log.Unit")
            chSecValue.Text = App.L("MainForm.Log.Value")
            chSecUnit.Text = App.L("MainForm.Log.Unit")

            ' The LCD and the chart translate their own texts.
            Lcd.SetText()
            Chart.SetText()

            LogContextAutoScroll.Text = App.L("MainForm.Log.AutoScroll")
            LogContextClearSelection.Text = App.L("MainForm.Log.ClearSelection")
            LogContextCopyAll.Text = App.L("MainForm.Log.CopyAll")
            LogContextCopySelection.Text = App.L("MainForm.Log.CopySelection")
            LogContextSaveAs.Text = App.L("MainForm.Log.SaveAs")
        End Sub

#End Region

#Region "Controls-Events"

#Region "Form + Other"

        ''' <summary>
        ''' Logs App.LastFrame with the current time. The button is only enabled after
        ''' Connection_DataReceived has set that frame in the same call, and a running server gets
        ''' the update too.
        ''' </summary>
        Private Sub btnTrigger_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTrigger.Click
            App.Data.AddEntry(App.LastFrame)
            UpdateLabels(App.LastFrame)
            UpdateListView(App.LastFrame, DateTime.Now)
            Chart.Update()
            If App.Server IsNot Nothing Then App.Server.SendUpdate()
        End Sub

        ''' <summary>
        ''' Negative indices mean the chart has left its details view: the selection is dropped and
        ''' the log scrolls to the end.
        ''' </summary>
        Private Sub Chart_DetailsViewChanged(ByVal sender As Object, ByVal e As DetailsViewChangedEventArgs) Handles Chart.DetailsViewChanged
            If e.StartIndex < 0 OrElse e.EndIndex < 0 Then
                lvLog.SelectedIndices.Clear()
                lvLog.EnsureVisible(lvLog.Items.Count - 1)
            Else
                lvLog.BeginUpdate()

                lvLog.SelectedIndices.Clear()
                ' The chart range is clamped to existing rows: a start of 5 and an end of 50 with
                ' 30 rows select rows 5 to 29.
                For I As Integer = Math.Max(0, e.StartIndex) To Math.Min(e.EndIndex, lvLog.Items.Count - 1)
                    lvLog.SelectedIndices.Add(I)
                Next

                lvLog.EndUpdate()
                ' After EndUpdate, because Mono's list ignores EnsureVisible until then.
                lvLog.EnsureVisible(0)
                lvLog.EnsureVisible(Math.Min(e.EndIndex, lvLog.Items.Count - 1))
            End If
        End Sub

        ''' <summary>
        ''' Each tick saves the whole store over the same file, so the file always holds the current
        ''' log.
        ''' </summary>
        Private Sub AutoSaveTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles AutoSaveTimer.Tick
            'Autosave
            If App.Data IsNot Nothing Then
                Try
                    App.Data.SaveAsXml(AutoSaveFile)
                Catch ex As Exception
                    ' The timer waits while the message is open, so a failing path shows one
                    ' message at a time.
                    Dim Running As Boolean = AutoSaveTimer.Enabled
                    AutoSaveTimer.Enabled = False
                    MsgBox(String.Format(App.L("MainForm.Error.SaveFile"), ex.Message), MsgBoxStyle.Critical)
                    AutoSaveTimer.Enabled = Running
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Runs when the connection reports success. It subscribes to the device's requests to
        ''' clear the log, disconnect, lock the menus and change the warning;
        ''' Connection_Disconnected removes these handlers again.
        ''' </summary>
        Private Sub Connection_Connected(ByVal sender As Object, ByVal e As EventArgs)
            AddHandler App.SelectedDevice.RequestLogViewResetEvent, AddressOf LogViewResetRequested

            AddHandler App.SelectedDevice.RequestDeviceDisconnectEvent, Sub() DisconnectDevice()

            AddHandler App.SelectedDevice.RequestGuiLockEvent, AddressOf LockGui

            AddHandler App.SelectedDevice.RequestWarningStateChangeEvent, AddressOf HandleChangeInWarnStateRequested

            ' Once a connection is established, the chooser is closed and released.
            If BleChooser IsNot Nothing Then
                BleChooser.Close()
                BleChooser = Nothing
            End If

            LowBattShown = False

            'Unlock GUI
            UpdateWarnRegion(WarnState.NoWarn, 0)
            If (btnTrigger.Visible) Then btnTrigger.Enabled = True
            Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.ConnectedWith") & App.SelectedDevice.Model
            ' Re-runs the layout so the logo accounts for a trigger button that UpdateWarnRegion
            ' may have just shown.
            MainForm_Resize(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Central reading pipeline. Control.Invoke is synchronous, so the connection's thread
        ''' waits until the UI has handled the reading; readings are processed one at a time in
        ''' arrival order.
        ''' </summary>
        Private Sub Connection_DataReceived(ByVal sender As Object, ByVal e As TelviZa.Connection.DataReceivedEventArgs)
            'Invoke call if necessary
            If Me.InvokeRequired Then
                Me.Invoke(New Connection_DataReceived_Delegate(AddressOf Connection_DataReceived), {sender, e})
            Else
                'No invoke call necessary, execute code

                'Check if the old bluetooth connection still exists
                HandleOldBleDeviceConnection()

                Dim Frame As Devices.Device = e.Data

                If Frame IsNot Nothing Then
                    ' Set before any filtering, so even readings that triggers hold back mark the
                    ' log as unsaved.
                    UnsavedData = True
                    'Check for low battery
                    Dim autoTriggerWarn As Boolean = False
                    ' Frame.Batt reports low battery; the message appears once per connection.
                    If Frame.Batt AndAlso Not LowBattShown Then
                        LowBattShown = True
                        Helper.ShowExclamation(String.Format(App.SCul, App.L("MainForm.Warning.BattEmpty"), DateTime.Now))
                    End If

                    'Filter out doubles
                    Try
                        ' Duplicate filter: a reading equal to App.LastFrame is dropped when the
                        ' second-to-last stored entry is at most 91 ms older than it. With fewer
                        ' than two stored entries the index is out of range, and the catches below
                        ' let the reading through.
                        Dim ptLimit As New TimeSpan(0, 0, 0, 0, 91)
                        Dim ptTimeDiff As TimeSpan = e.Time - App.Data.Item(App.Data.Count - 2).DateTime
                        If Frame.Equals(App.LastFrame) AndAlso (ptTimeDiff <= ptLimit) Then
                            Exit Sub
                        End If
                    Catch ex As NullReferenceException
                    Catch ex As IndexOutOfRangeException
                    Catch ex As ArgumentOutOfRangeException
                    End Try

                    ' A reading from another device type swaps the LCD before it is shown.
                    CheckLCD(Frame.GetType.FullName)

                    ' A unit change returns False and drops this reading. CheckFrameUnit has
                    ' already started a new store, so the first reading in a new unit is neither
                    ' shown on the LCD nor logged; the next one is. A sample read back from the
                    ' meter's memory (its own time) is kept.
                    If CheckFrameUnit(Frame.Primary.Unit) OrElse e.TimeOverwritten Then
                        'Same unit
                        Lcd.Data = Frame

                        If Not Pause Then
                            If (App.LastFrame IsNot Nothing) Then
                                ' The alert compares the previous and the current unit value, so
                                ' it needs a previous frame; ShowAlert clears the trigger, so it
                                ' fires once.
                                If (AlertTrigger IsNot Nothing) AndAlso AlertTrigger.Check(App.LastFrame.Primary.UnitValue, Frame.Primary.UnitValue) Then
                                    ShowAlert(Frame)
                                End If
                            End If

                            ' From here on App.LastFrame holds a reading, so manual logging
                            ' becomes possible.
                            btnTrigger.Enabled = True

                            ' Manual mode stores the reading for btnTrigger_Click and logs
                            ' nothing.
                            If ManualTrigger Then
                                App.LastFrame = Frame
                                Exit Sub
                            End If

                            ' Time-window check, active when either bound is set.
                            If StartTime <> Nothing OrElse EndTime <> Nothing Then
                                Dim CurNow As Date = Date.Now
                                ' The current time of day placed on 1 January of year 1, the date
                                ' on which the window bounds are compared.
                                Dim CurTime As Date = New Date(1, 1, 1, CurNow.Hour, CurNow.Minute, CurNow.Second, CurNow.Millisecond)
                                Dim locStartTime As Date = StartTime
                                Dim locEndTime As Date = EndTime
                                'If EndTime < StartTime the StartTime is higher today than the EndTime. So the EndTime is the next day.
                                If EndTime < StartTime Then
                                    ' A window that passes midnight is split around the current
                                    ' time. With 22:00 to 06:00: at 23:30 the end becomes
                                    ' 23:59:59.999 and the reading is logged; at 03:00 the start
                                    ' becomes 00:00 and it is logged; at 12:00 the end becomes
                                    ' 23:59:59.999, 12:00 is before 22:00, and the reading is
                                    ' held.
                                    If CurTime > EndTime Then
                                        locEndTime = New Date(1, 1, 1, 23, 59, 59, 999)
                                    ElseIf CurTime < StartTime Then
                                        locStartTime = New Date(1, 1, 1, 0, 0, 0, 0)
                                    End If
                                End If
                                If CurTime < locStartTime OrElse CurTime > locEndTime Then
                                    App.LastFrame = Frame
                                    ' Held readings still update App.LastFrame, so the start
                                    ' trigger and the manual button see the latest value.
                                    UpdateWarnRegion(WarnState.TriggerTimeRange, 0)
                                    Exit Sub
                                Else
                                    ' A reading logged inside the window leaves the warning region
                                    ' as it is at the end of the method instead of hiding it.
                                    autoTriggerWarn = True
                                End If
                            End If

                            ' Interval check; with an empty store the first reading is logged at
                            ' once. With a 10-second interval and the last entry at 12:00:00,
                            ' readings before 12:00:10 are held and the first one at or after it
                            ' is logged.
                            If Not IntervalTrigger = TimeSpan.Zero AndAlso App.Data.Count > 0 Then
                                App.LastFrame = Frame
                                ' The TriggerIntervall message reads the last stored entry, which
                                ' the Count > 0 test above guarantees.
                                UpdateWarnRegion(WarnState.TriggerIntervall, 0)
                                ' The entry's time is the one the connection supplied to AddEntry,
                                ' while the comparison uses the current clock.
                                Dim LastEntry As TelviZa.Core.DataStore.DataEntry = App.Data(App.Data.Count - 1)
                                Dim NextAdd As DateTime = LastEntry.DateTime.Add(IntervalTrigger)
                                If NextAdd > Date.Now Then Exit Sub
                                autoTriggerWarn = True
                            End If

                            ' With no previous frame the start trigger cannot be evaluated, so the
                            ' reading waits. Once the trigger fires it is cleared, so all later
                            ' readings skip this check.
                            If StartTrigger IsNot Nothing Then
                                ' Like the alert, the start trigger compares the previous and the
                                ' current unit value; MenuAdvancedTrigger_Click clears
                                ' App.LastFrame, so after a new trigger is set the first reading
                                ' only becomes the previous value.
                                If App.LastFrame IsNot Nothing AndAlso StartTrigger.Check(App.LastFrame.Primary.UnitValue, Frame.Primary.UnitValue) Then
                                    StartTrigger = Nothing
                                Else
                                    App.LastFrame = Frame
                                    UpdateWarnRegion(WarnState.TriggerAuto, 0)
                                    Exit Sub
                                End If
                            End If

                            ' Range filter, active only when MinValue < MaxValue, with strict
                            ' comparisons. With 1 to 5, normal mode holds 6 and logs 3, inverted
                            ' mode holds 3 and logs 6, and the bounds 1 and 5 are logged in both
                            ' modes.
                            If (InvertMinMax) Then
                                If (MinValue < MaxValue) AndAlso (Frame.Primary.UnitValue < MaxValue) AndAlso (Frame.Primary.UnitValue > MinValue) Then
                                    App.LastFrame = Frame
                                    UpdateWarnRegion(WarnState.TriggerRange, 0)
                                    Exit Sub
                                End If
                            Else
                                If (MinValue < MaxValue) AndAlso ((Frame.Primary.UnitValue > MaxValue) OrElse (Frame.Primary.UnitValue < MinValue)) Then
                                    App.LastFrame = Frame
                                    UpdateWarnRegion(WarnState.TriggerRange, 0)
                                    Exit Sub
                                End If
                            End If

                            ' AddEntry must come before UpdateLabels, because the labels read min,
                            ' max and averages from App.Data. AddEntry and UpdateListView are passed
                            ' the connection's timestamp (a downloaded sample's logged time), while
                            ' btnTrigger_Click uses the current time.
                            App.LastFrame = Frame
                            App.Data.AddEntry(Frame, e.Time)
                            UpdateLabels(Frame)
                            UpdateListView(Frame, e.Time)
                            Chart.Update()
                            If (Not autoTriggerWarn) Then UpdateWarnRegion(WarnState.NoWarn, 0)
                            ' The server is told only about readings that were actually logged.
                            If App.Server IsNot Nothing Then App.Server.SendUpdate()
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' LastUnit is taken from the last entry (an empty store keeps it), so a following live
        ''' reading in the same unit is not treated as a unit change.
        ''' </summary>
        Private Sub Connection_StoreReceived(ByVal sender As Object, ByVal e As TelviZa.Connection.StoreReceivedEventArgs)
            ' A store received from the device replaces App.Data as a whole, including data not
            ' yet saved.
            UnsavedData = True
            App.Data = e.Data
            If e.Data.Count > 0 Then App.LastUnit = e.Data(e.Data.Count - 1).Unit
            ' ForceRedraw makes the chart redraw fully for the replaced data.
            Chart.ForceRedraw = True
            Chart.Update()
            ' The log is rebuilt from the new store, with progress shown in the warning region.
            ResetListview()
        End Sub

        Private Sub Connection_PacketLost(ByVal sender As Object, ByVal e As PacketLostEventArgs)
            ' e.Missing is the count shown in the message.
            Helper.ShowExclamation(String.Format(App.ICul, App.L("MainForm.PacketLoss"), e.Missing))
        End Sub

        ''' <summary>
        ''' Serves both as an event handler and as a cleanup step: DisconnectDevice calls it with
        ''' sender Nothing after it has already cleared App.Connection, so the dispose block below
        ''' runs only when the connection itself raised the event.
        ''' </summary>
        Private Sub Connection_Disconnected(ByVal sender As Object, ByVal e As EventArgs)
            'Cancel connecting
            If Wait.Visible Then
                LockGui(False)
                Wait.Hide()
            End If

            Try
                Dim removeEvent As New Devices.Device.RequestDeviceDisconnectEventEventHandler(Sub() DisconnectDevice())

                RemoveHandler App.SelectedDevice.RequestLogViewResetEvent, AddressOf LogViewResetRequested
                RemoveHandler App.SelectedDevice.RequestDeviceDisconnectEvent, removeEvent

                RemoveHandler App.SelectedDevice.RequestGuiLockEvent, AddressOf LockGui

                RemoveHandler App.SelectedDevice.RequestWarningStateChangeEvent, AddressOf HandleChangeInWarnStateRequested
            Catch
            End Try

            ' Clearing the LCD data and the current value shows that no live reading exists.
            Lcd.Data = Nothing

            lblCurrent.Text = "-.---"

            UpdateWarnRegion(WarnState.NotConnected, 0)

            ' A running server is stopped with its source; clicking the menu item while App.Server
            ' is set disposes it.
            If App.Server IsNot Nothing Then
                MenuConnectionStartStopServer_Click(sender, e)
            End If

            ' Disconnect and Dispose errors of an already disposed or half-built connection are
            ' ignored; the Finally clears App.Connection in every case, and other exceptions are
            ' rethrown after that.
            If App.Connection IsNot Nothing Then
                Try
                    If App.Connection.IsConnected Then
                        App.Connection.Disconnect()
                    End If
                    App.Connection.Dispose()
                Catch ex As ObjectDisposedException

                Catch ex As NullReferenceException

                Catch
                    Throw
                Finally
                    App.Connection = Nothing
                End Try
            End If

            If btnTrigger.Visible Then btnTrigger.Enabled = False
            Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
        End Sub

        Private Sub Connection_NoDataReceived(ByVal sender As Object, ByVal e As EventArgs)
            ' Shown only outside ResetListview; a network connection gets its own message.
            If Not HideNoData Then
                lblCurrent.Text = "-.---"
                If TypeOf (App.Connection) Is TelviZa.Connection.Network Then
                    UpdateWarnRegion(WarnState.NoDataNetwork, 0)
                Else
                    UpdateWarnRegion(WarnState.NoData, 0)
                End If
                lblWarning1.Visible = True
                lblWarning2.Visible = True
            End If
        End Sub

        ''' <summary>
        ''' Only ConnectNetwork subscribes to this. e.Percent is converted with CInt, which rounds
        ''' half to even, so 12.4 and 12.5 both give 12; the warning and the overlay are redrawn
        ''' only when the whole number changes.
        ''' </summary>
        Private Sub Connection_ProgressChanged(ByVal Sender As Object, ByVal e As ProgressEventArgs)
            Dim Progress As Integer = CInt(e.Percent)
            If LastPercent.Equals(Progress) = False Then
                UpdateWarnRegion(WarnState.Connecting, Progress)
                LastPercent = Progress
                ' Update repaints the overlay at once while it is shown.
                If (Wait.Visible) Then Wait.Update()
            End If
        End Sub

#End Region

#Region "Menu-File"

        ''' <summary>
        ''' Save and copy depend on rows in the log, not on App.Data.
        ''' </summary>
        Private Sub MenuFile_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFile.Popup
            MenuFileSave.Enabled = (lvLog.Items.Count > 0)
            MenuFileCopy.Enabled = (lvLog.Items.Count > 0)
        End Sub

        ''' <summary>
        ''' Two clicks restart auto-save: the first stops it with a last save of the current data to
        ''' the old file, and the second starts a new file. This has to come before App.Data.Clear,
        ''' or the final save would write the cleared store.
        ''' </summary>
        Private Sub MenuFileNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileNew.Click
            If MenuFileAutoSave.Checked Then
                'Restart AutoSave function with new file
                MenuFileAutoSave_Click(sender, e)
                MenuFileAutoSave_Click(sender, e)
            End If

            UnsavedData = False

            ' The log returns to the one-value layout through lvLog_Resize below.
            HadSecondary = False

            App.Data.Clear()
            lblCurrent.Text = "-.---"
            lblMin.Text = "-.---"
            lblMax.Text = "-.---"
            lblAvg.Text = "-.---"
            lblAvg1min.Text = "-.---"
            Chart.Update()
            lvLog.Items.Clear()
            lvLog_Resize(sender, e)
            ' Without a previous frame, the next alert or start-trigger check waits one reading.
            ' App.LastUnit is kept, so the next reading in another unit still starts a new store.
            App.LastFrame = Nothing
        End Sub

        Private Sub MenuFileOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileOpen.Click
            Using Dialog As New OpenFileDialog()
                ' Filter entry 1 reads XML and entry 2 uses LoadFromP4075; the filter text from
                ' OpenFilter must keep this order.
                Dialog.Filter = OpenFilter()
                Dialog.FilterIndex = 1
                If Dialog.ShowDialog = DialogResult.OK Then

                    'Disconnect
                    If App.Connection IsNot Nothing Then
                        ' A live connection is closed first so its readings cannot mix with the
                        ' loaded data.
                        MenuConnectionDisConnect_Click(sender, e)
                    End If

                    UpdateWarnRegion(WarnState.OpenFileLoading, 0)
                    Try
                        Select Case Dialog.FilterIndex
                            Case 1
                                'Xml
                                App.Data.LoadFromXml(Dialog.FileName)
                            Case 2
                                'Telviza 4075
                                App.Data.LoadFromP4075(Dialog.FileName)
                        End Select
                    Catch ex As Exception
                        MsgBox(String.Format(App.L("MainForm.Error.OpenFile"), ex.Message), MsgBoxStyle.Critical)
                    End Try
                    ' After a failed load, which is reported above, the chart, labels and log are
                    ' still refreshed from whatever App.Data holds.
                    Chart.Update()
                    UpdateLabels()
                    ResetListview()
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Filter entries 1, 2 and 3 are XML, CSV and TXT, the order SaveFilter produces. Any other
        ''' index throws and is reported by the Catch; UnsavedData is cleared only when the save
        ''' returned normally.
        ''' </summary>
        Private Sub MenuFileSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileSave.Click
            Using Dialog As New SaveFileDialog()
                Dialog.Filter = SaveFilter()

                Try
                    Dialog.FilterIndex = 1
                    If Dialog.ShowDialog = DialogResult.OK Then

                        Select Case Dialog.FilterIndex
                            Case 1
                                'XML'
                                App.Data.SaveAsXml(Dialog.FileName)
                            Case 2
                                'CSV
                                App.Data.SaveAsCsv(Dialog.FileName)
                            Case 3
                                'TXT'
                                App.Data.SaveAsTxt(Dialog.FileName)
                            Case Else
                                'Whoops'
                                Throw New App.DeveloperOutOfCoffeeException("Whoops! Unsupported file type selected!")
                        End Select
                        UnsavedData = False
                    End If
                Catch ex As Exception
                    MsgBox(String.Format(App.L("MainForm.Error.SaveFile"), ex.Message), MsgBoxStyle.Critical)
                End Try
            End Using
        End Sub

        Private Sub MenuFileCopy_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileCopy.Popup
            MenuFileCopySelection.Enabled = (lvLog.SelectedItems.Count > 0)
        End Sub

        Private Sub MenuFileCopyWithHeader_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileCopyWithHeader.Click
            ' Only a flag; CopyToClipboard reads it.
            MenuFileCopyWithHeader.Checked = Not MenuFileCopyWithHeader.Checked
        End Sub

        Private Sub MenuFileCopyAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileCopyAll.Click
            CopyToClipboard(False)
        End Sub

        Private Sub MenuFileCopySelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileCopySelection.Click
            CopyToClipboard(True)
        End Sub

        Private Sub MenuFileDisableStandby_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileDisableStandby.Click
            ' The state is applied at once, and again on every connect and disconnect.
            MenuFileDisableStandby.Checked = Not MenuFileDisableStandby.Checked
            ApplyStandbySetting()
        End Sub

        ''' <summary>
        ''' Checked is read before it is flipped at the end, so checked means stop: the timer is
        ''' halted, one final save is written and the timer is disposed. Starting builds a file name
        ''' from the auto-save folder and the current time to the millisecond, plus a timer whose
        ''' Interval, in milliseconds, comes from the settings. Two calls in a row restart auto-save
        ''' with a new file.
        ''' </summary>
        Private Sub MenuFileAutoSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileAutoSave.Click
            If MenuFileAutoSave.Checked Then
                AutoSaveTimer.Enabled = False
                AutoSaveTimer_Tick(sender, e)
                AutoSaveTimer.Dispose()
            Else
                AutoSaveFile = IO.Path.Combine(TelviZa.Core.Settings.AutoSavePath, "DMMTool_" & DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss_fff") & ".xml")
                AutoSaveTimer = New Timer()
                AutoSaveTimer.Interval = TelviZa.Core.Settings.AutoSaveInterval
                AutoSaveTimer.Enabled = True
            End If
            MenuFileAutoSave.Checked = Not MenuFileAutoSave.Checked
        End Sub

        Private Sub MenuFileLanguage_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileLanguage.Popup
            ' The list is rebuilt on every opening; old items are unhooked and disposed first.
            ' Disposing removes an item from the menu, so the loop walks a copy.
            For Each Item As MenuItem In MenuFileLanguage.MenuItems.Cast(Of MenuItem)().ToArray()
                If Item IsNot Nothing Then
                    RemoveHandler Item.Click, AddressOf MenuFileLanguageItem_Click
                    Item.Dispose()
                End If
            Next
            MenuFileLanguage.MenuItems.Clear()

            ' Each language code becomes an item captioned with the code followed by its display
            ' name in parentheses; MenuFileLanguageItem_Click reads the code back from that
            ' caption.
            For Each Language As String In App.L.Languages
                If Language = "" Then Language = "en"
                Dim Item As New MenuItem()
                Item.Text = Language & " (" & System.Globalization.CultureInfo.GetCultureInfo(Language).DisplayName & ")"

                'Check current Language
                If App.L.Language = Language Then Item.Checked = True

                AddHandler Item.Click, AddressOf MenuFileLanguageItem_Click
                MenuFileLanguage.MenuItems.Add(Item)
            Next
        End Sub

        Private Sub MenuFileLanguageItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            ' The first two characters of the caption are taken as the code, so "de (...)" gives
            ' "de"; this matches only two-letter codes, and a longer code such as "pt-BR" would
            ' come back as "pt".
            Dim Language As String = (CType(sender, MenuItem).Text).Substring(0, 2)
            App.L.Language = Language
            SetText()
        End Sub

        Private Sub MenuFileSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileSettings.Click
            Using myForm As New AppSettingsDialog
                ' The settings dialog can ask for an update search, which ForceUpdateSearch runs
                ' with the forced flag.
                AddHandler myForm.RequestForceUpdateSearch, AddressOf ForceUpdateSearch
                myForm.ShowDialog()
            End Using
        End Sub

        Private Sub MenuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFileExit.Click
            ' Application.Exit raises FormClosing, so the unsaved-data question and the cleanup in
            ' Me_FormClosing still run.
            Application.Exit()
        End Sub

#End Region

#Region "Menu-Device"

        ''' <summary>
        ''' Rebuilt each time the menu opens, from the current connection and server state.
        ''' </summary>
        Private Sub MenuConnection_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnection.Popup
            Dim Connected As Boolean = (App.Connection IsNot Nothing)
            Dim ServerActive As Boolean = (App.Server IsNot Nothing)

            'Device
            MenuConnectionDevice.Enabled = Not Connected
            MenuConnectionDevice.Text = String.Format(App.ICul, App.L("MainForm.Menu.ConnectionDevice"), App.SelectedDevice.Model.Replace("_"c, " "c))

            'USB
            If Connected Then
                MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionDisconnect")
            Else
                MenuConnectionDisConnect.Text = App.L("MainForm.Menu.ConnectionConnect")
            End If
            ' Connect/disconnect is blocked only while connected with a server running.
            MenuConnectionDisConnect.Enabled = Not Connected OrElse Not ServerActive

            ' A device that can use serial ports gets a placeholder child, so the item opens a
            ' submenu that lists them; other devices get none, so the item's Click connects
            ' directly. While connected, the children are removed so that Click disconnects.
            If (App.SelectedDevice.Connection And ConnectionType.Serial) <> 0 Then
                MenuConnectionDisConnect.MenuItems.Clear()
                MenuConnectionDisConnect.MenuItems.Add("dummy")
            Else
                MenuConnectionDisConnect.MenuItems.Clear()
            End If
            If App.Connection IsNot Nothing Then
                MenuConnectionDisConnect.MenuItems.Clear()
            End If

            'Server
            MenuConnectionConnectServer.Enabled = Not Connected

            If ServerActive Then
                MenuConnectionStartStopServer.Text = String.Format(App.SCul, App.L("MainForm.Menu.ConnectionCloseServer"), App.Server.ClientCount)
            Else
                MenuConnectionStartStopServer.Text = App.L("MainForm.Menu.ConnectionServer")
            End If
            ' A server can only relay a live connection that is not itself a network client.
            MenuConnectionStartStopServer.Enabled = (Connected AndAlso Not (TypeOf App.Connection Is TelviZa.Connection.Network))

        End Sub

        Private Sub MenuConnection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnection.Click

        End Sub

        ''' <summary>
        ''' Raised by Serial while it refreshes its port list on the background thread of
        ''' ReloadComPorts; on the UI thread it shows the refresh message and locks the Connection
        ''' menu until the refresh ends.
        ''' </summary>
        Private Sub MenuConnect_RefreshLock(ByVal sender As Object, ByVal Locked As Boolean)
            If Me.InvokeRequired Then
                Me.Invoke(New RefreshLockDelegate(AddressOf MenuConnect_RefreshLock), New Object() {Nothing, Locked})
            Else
                If Locked Then
                    UpdateWarnRegion(WarnState.RefreshingPortList, 0)
                Else
                    ' After a refresh, the warning goes back to match whether a connection exists.
                    If (App.Connection Is Nothing) Then
                        UpdateWarnRegion(WarnState.NotConnected, 0)
                    Else
                        UpdateWarnRegion(WarnState.NoWarn, 0)
                    End If
                End If
                MenuConnection.Enabled = Not Locked
            End If
        End Sub

        ''' <summary>
        ''' A new device choice updates the Function menu and the LCD, the same steps as at startup.
        ''' </summary>
        Private Sub MenuConnectionDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionDevice.Click
            Using Dlg As New DeviceDialog()
                Dlg.Device = App.SelectedDevice
                If Dlg.ShowDialog = DialogResult.OK Then
                    App.SelectedDevice = Dlg.Device
                    MenuFunction.Enabled = App.SelectedDevice.HasExtraFunction
                    If (App.SelectedDevice IsNot Nothing AndAlso App.SelectedDevice.HasExtraFunction) Then
                        App.SelectedDevice.CreateFunctionMenu(MenuFunction)
                    End If
                    CheckLCD(Dlg.Device.GetType.FullName)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Builds the connection choices for a device that can use serial ports and is not
        ''' connected: USB if it supports HID, LAN if it supports UDP, then every serial port, then
        ''' a refresh entry. In all other cases only the refresh entry is offered.
        ''' </summary>
        Private Sub MenuConnectionDisConnect_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionDisConnect.Popup
            If ((App.SelectedDevice.Connection And ConnectionType.Serial) <> 0) AndAlso (App.Connection Is Nothing) Then
                MenuConnectionDisConnect.MenuItems.Clear()

                If (App.SelectedDevice.Connection And ConnectionType.UsbHid) <> 0 Then
                    MenuConnectionDisConnect.MenuItems.Add(New MenuItem("USB", New EventHandler(AddressOf MenuConnectionConnectItem_Click)))
                End If

                If (App.SelectedDevice.Connection And ConnectionType.UdpNetwork) <> 0 Then
                    MenuConnectionDisConnect.MenuItems.Add(New MenuItem("LAN…", New EventHandler(AddressOf MenuConnectionConnectItem_Click)))
                End If

                For Each Port As String In Serial.ComPorts(False)
                    ' Ports with an empty description end in " ()", which is cut off: "COM3 ()"
                    ' becomes "COM3".
                    If Port.EndsWith(" ()", StringComparison.Ordinal) Then Port = Port.Substring(0, Port.Length - 3)
                    MenuConnectionDisConnect.MenuItems.Add(New MenuItem(Port, New EventHandler(AddressOf MenuConnectionConnectItem_Click)))
                Next

                ' With no choices at all, a disabled note says that no port was found.
                If MenuConnectionDisConnect.MenuItems.Count = 0 Then
                    Dim Item As New MenuItem()
                    Item.Text = App.L("MainForm.Menu.ConnectionRs232NotFound")
                    Item.Enabled = False
                    MenuConnectionDisConnect.MenuItems.Add(Item)
                End If

                MenuConnectionDisConnect.MenuItems.Add(New MenuItem("-"))
                MenuConnectionDisConnect.MenuItems.Add(New MenuItem(App.L("MainForm.Refresh"), New EventHandler(Sub() ReloadComPorts())))
            Else
                MenuConnectionDisConnect.MenuItems.Clear()
                MenuConnectionDisConnect.MenuItems.Add(New MenuItem(App.L("MainForm.Refresh"), New EventHandler(Sub() ReloadComPorts())))
            End If
        End Sub

        ''' <summary>
        ''' Each new connection gets its own auto-save file.
        ''' </summary>
        Private Sub MenuConnectionConnectItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            If MenuFileAutoSave.Checked Then
                'Restart AutoSave function with new file
                MenuFileAutoSave_Click(sender, e)
                MenuFileAutoSave_Click(sender, e)
            End If

            Dim Port As String = CType(sender, MenuItem).Text

            ' A port caption such as "COM3 (USB Serial)" is cut before " (", leaving "COM3".
            If Port.Contains("(") Then
                Port = Port.Substring(0, Port.IndexOf(" (", StringComparison.Ordinal))
            End If

            ' "USB" and "LAN…" must match the captions added in MenuConnectionDisConnect_Popup
            ' exactly.
            If Port = "USB" Then
                ConnectDevice("")
            ElseIf Port = "LAN…" Then
                Using Dialog As New NetworkDialog()
                    Dialog.Settings = App.SelectedDevice.LanSettings
                    If Dialog.ShowDialog() = DialogResult.OK Then
                        ConnectDevice(Dialog.Settings)
                    End If
                End Using
            Else
                ' Serial ports connect with "port,settings", the port joined with the device's
                ' ComSettings.
                ConnectDevice(Port & "," & App.SelectedDevice.ComSettings)
            End If
        End Sub

        ''' <summary>
        ''' With children the item opens its submenu instead of raising this. Select Case compares
        ''' the whole flag value, so a device that combines several connection types matches none of
        ''' the cases and nothing happens.
        ''' </summary>
        Private Sub MenuConnectionDisConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionDisConnect.Click
            If App.Connection IsNot Nothing Then
                DisconnectDevice()
            Else
                Select Case App.SelectedDevice.Connection
                    Case ConnectionType.Simulator, ConnectionType.UsbHid
                        'Immediately connect
                        ConnectDevice("")
                    Case ConnectionType.Serial
                        'Do nothing
                End Select
            End If
        End Sub

        Private Sub MenuConnectionConnectServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionConnectServer.Click
            Using Dialog As New ConnectServerDialog
                If Dialog.ShowDialog = DialogResult.OK Then
                    UpdateWarnRegion(WarnState.BeginConnect, 0)
                    ' The address is passed as "host:port", with the port formatted in the
                    ' invariant culture.
                    ConnectNetwork(Dialog.HostOrIP & ":" & Dialog.Port.ToString(App.ICul))
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Starting: a dialog supplies the interface and port, errors from the dialog or the Server
        ''' constructor are shown, and the user is warned if a trigger would hold readings back.
        ''' Stopping: dispose errors are ignored, and App.Server is cleared in any case.
        ''' </summary>
        Private Sub MenuConnectionStartStopServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionStartStopServer.Click
            If App.Server Is Nothing Then
                Try
                    Using Dialog As New StartServerDialog
                        If Dialog.ShowDialog = DialogResult.OK Then
                            App.Server = New Server(Dialog.IFaceIP, Dialog.Port)
                        End If
                    End Using
                Catch ex As Exception
                    MsgBox(App.L("MainForm.Menu.ConnectionServerError") & ControlChars.NewLine & ex.Message, MsgBoxStyle.Critical)
                End Try
                CheckServerWithTrigger()
            Else
                Try
                    App.Server.Dispose()
                Catch

                End Try
                App.Server = Nothing
            End If
        End Sub

        Private Sub MenuConnectionCreateShortcut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuConnectionCreateShortcut.Click
            Using Dialog As New ShortcutDialog()
                Dialog.ShowDialog()
            End Using
        End Sub

#End Region

#Region "Menu-Advanced"

        ''' <summary>
        ''' The check marks are computed from the trigger fields each time; every click handler
        ''' below reads its item's Checked to choose between turning the feature off and opening its
        ''' dialog.
        ''' </summary>
        Private Sub MenuAdvanced_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvanced.Popup
            MenuAdvancedAlert.Checked = (AlertTrigger IsNot Nothing)
            MenuAdvancedManual.Checked = ManualTrigger
            MenuAdvancedTrigger.Checked = (StartTrigger IsNot Nothing)

            MenuAdvancedMinMax.Checked = (MinValue <> MaxValue)

            MenuAdvancedInterval.Checked = (IntervalTrigger <> TimeSpan.Zero)

            MenuAdvancedTimeRegion.Checked = StartTime <> Nothing OrElse EndTime <> Nothing
        End Sub

        ''' <summary>
        ''' Checked means on, so the click turns it off. Otherwise the dialog starts from the
        ''' current trigger, and Cancel leaves it unset.
        ''' </summary>
        Private Sub MenuAdvancedAlert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedAlert.Click
            If MenuAdvancedAlert.Checked Then
                AlertTrigger = Nothing
            Else
                Using Dialog As New AlertDialog()
                    Dialog.Trigger = AlertTrigger
                    If Dialog.ShowDialog() = DialogResult.OK Then
                        AlertTrigger = Dialog.Trigger
                    End If
                End Using
            End If
        End Sub

        ''' <summary>
        ''' The button stays disabled until the next reading arrives; UpdateWarnRegion with NoWarn
        ''' shows or hides it for the new mode.
        ''' </summary>
        Private Sub MenuAdvancedManual_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedManual.Click
            ManualTrigger = Not ManualTrigger
            btnTrigger.Enabled = False
            UpdateWarnRegion(WarnState.NoWarn, 0)
            CheckServerWithTrigger()
        End Sub

        Private Sub MenuAdvancedTrigger_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedTrigger.Click
            If MenuAdvancedTrigger.Checked Then
                StartTrigger = Nothing
            Else
                Using Dialog As New TriggerDialog()
                    Dialog.Trigger = StartTrigger
                    If Dialog.ShowDialog() = DialogResult.OK Then
                        StartTrigger = Dialog.Trigger
                        ' Clearing the previous frame makes the trigger start from readings taken
                        ' after it was set.
                        App.LastFrame = Nothing
                    End If
                End Using
                CheckServerWithTrigger()
            End If
        End Sub

        Private Sub MenuAdvancedMinMax_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedMinMax.Click
            If MenuAdvancedMinMax.Checked Then
                ' Equal bounds mean off everywhere the range is checked.
                MinValue = 0
                MaxValue = 0
            Else
                Using Dialog As New RangeDialog()
                    Dialog.MinValue = MinValue
                    Dialog.MaxValue = MaxValue
                    Dialog.Invert = InvertMinMax
                    If (Dialog.ShowDialog() = DialogResult.OK) Then
                        MinValue = Dialog.MinValue
                        MaxValue = Dialog.MaxValue
                        InvertMinMax = Dialog.Invert
                        CheckServerWithTrigger()
                    End If
                End Using
            End If
        End Sub

        Private Sub MenuAdvancedInterval_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedInterval.Click
            If MenuAdvancedInterval.Checked Then
                IntervalTrigger = TimeSpan.Zero
            Else
                Using Dialog As New IntervalDialog()
                    Dialog.Trigger = IntervalTrigger
                    If Dialog.ShowDialog() = DialogResult.OK Then
                        IntervalTrigger = Dialog.Trigger
                    End If
                End Using
                ' Runs after the dialog whether or not it was confirmed, warning if a server is
                ' running with an active trigger.
                CheckServerWithTrigger()
            End If
        End Sub

        Private Sub MenuAdvancedTimeRegion_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAdvancedTimeRegion.Click
            If MenuAdvancedTimeRegion.Checked Then
                ' Both at Nothing is the off state tested by Connection_DataReceived and by the
                ' menu.
                StartTime = Nothing
                EndTime = Nothing
            Else
                Using Dialog As New TimeRegionDialog()
                    Dialog.StartTime = StartTime
                    Dialog.EndTime = EndTime
                    If Dialog.ShowDialog() = DialogResult.OK Then
                        StartTime = Dialog.StartTime
                        EndTime = Dialog.EndTime
                    End If
                End Using
                CheckServerWithTrigger()
            End If
        End Sub

#End Region

#Region "Menu-Function"

        ''' <summary>
        ''' Handles both Click and Popup, so the menu is cleared and refilled by the device on each
        ''' opening; right after Clear the count is 0, so only HasExtraFunction decides.
        ''' </summary>
        Private Sub MenuFunction_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuFunction.Click, MenuFunction.Popup
            MenuFunction.MenuItems.Clear()
            If (App.SelectedDevice.HasExtraFunction) AndAlso ((MenuFunction.MenuItems Is Nothing) Or (MenuFunction.MenuItems.Count <= 0)) Then App.SelectedDevice.CreateFunctionMenu(MenuFunction)
        End Sub

#End Region

#Region "Menu-Pause"
        Private Sub MenuPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuPause.Click
            ' Pause only stops logging; readings still reach the LCD. The pause shortcut in
            ' MainForm_KeyDown calls this too.
            Pause = Not Pause
            If (Pause) Then
                UpdateWarnRegion(WarnState.Paused, 0)
            Else
                UpdateWarnRegion(WarnState.NoWarn, 0)
            End If
        End Sub
#End Region

#Region "Menu-Help"

        Private Sub MenuHelpHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpHelp.Click
            ' Shown without ShowDialog, so it stays open beside the main window.
            Dim frmHelp As HelpForm = New HelpForm()
            frmHelp.Show()
        End Sub

        Private Sub MenuHelpFeedback_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpFeedback.Click
            Using Dialog As New FeedbackDialog()
                Dialog.ShowDialog()
            End Using
        End Sub

        Private Sub MenuHelpCreateTroubleshootReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpCreateTroubleshootReport.Click
            ' Also non-modal.
            Dim Form As New TroubleshootReportDialog()
            Form.Show()
        End Sub

        Private Sub MenuHelpPrivacy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpPrivacy.Click
            Using Dialog As New PrivacyForm()
                Dialog.ShowDialog()
            End Using
        End Sub

        Private Sub MenuHelpAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuHelpAbout.Click
            Using Dialog As New AboutForm()
                Dialog.ShowDialog()
            End Using
        End Sub

#End Region

#Region "Menu-Update"
        Private Sub MenuUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuUpdate.Click
            ' The localized string is handed to the shell, which opens it.
            Process.Start(App.L("Links.DMMTool"))
        End Sub
#End Region

#Region "Log-Context"
        ''' <summary>
        ''' The auto-scroll mark is computed now from the scroll position; saving and clearing the
        ''' selection need a selection.
        ''' </summary>
        Private Sub LogContext_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles LogContext.Popup
            LogContextAutoScroll.Checked = AutoScrollEnabled()
            LogContextClearSelection.Enabled = lvLog.SelectedIndices.Count > 0
            LogContextSaveAs.Enabled = lvLog.SelectedIndices.Count > 0
        End Sub


        Private Sub LogContextAutoScroll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextAutoScroll.Click
            ' Scrolling to the end is what turns auto-scroll on: AutoScrollEnabled then finds the
            ' view at the bottom, and new rows keep it there.
            If lvLog.Items.Count > 0 Then lvLog.EnsureVisible(lvLog.Items.Count - 1)
        End Sub

        Private Sub LogContextClearSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextClearSelection.Click
            lvLog.SelectedIndices.Clear()
        End Sub

        Private Sub LogContextSaveSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextSaveSelection.Click
            ' Same selection range and format mapping as LogContextSaveAs_Click.
            Dim Data As TelviZa.Core.DataStore = App.Data.GetRegionData(lvLog.SelectedIndices(0), lvLog.SelectedIndices(lvLog.SelectedIndices.Count - 1))

            Try
                Using Dialog As New SaveFileDialog()
                    Dialog.Filter = SaveFilter()

                    Dialog.FilterIndex = 1
                    If Dialog.ShowDialog = DialogResult.OK Then

                        Select Case Dialog.FilterIndex
                            Case 1
                                'XML'
                                Data.SaveAsXml(Dialog.FileName)
                            Case 2
                                'CSV
                                Data.SaveAsCsv(Dialog.FileName)
                            Case 3
                                'TXT'
                                Data.SaveAsTxt(Dialog.FileName)
                            Case Else
                                'Whoops'
                                Throw New App.DeveloperOutOfCoffeeException("Whoops! Unsupported file type selected!")
                        End Select

                    End If
                End Using
            Catch ex As Exception
                MsgBox(String.Format(App.L("MainForm.Error.SaveFile"), ex.Message), MsgBoxStyle.Critical)
            End Try
        End Sub

        Private Sub LogContextCopyAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextCopyAll.Click
            CopyToClipboard(False)
        End Sub

        Private Sub LogContextCopySelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextCopySelection.Click
            CopyToClipboard(True)
        End Sub

        Private Sub LogContextSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogContextSaveAs.Click
            ' The range runs from the first to the last selected index, so unselected rows between
            ' them are saved too. Filter entries 1 to 3 are XML, CSV and TXT, as in
            ' MenuFileSave_Click.
            Dim Data As TelviZa.Core.DataStore = App.Data.GetRegionData(lvLog.SelectedIndices(0), lvLog.SelectedIndices(lvLog.SelectedIndices.Count - 1))

            Try
                Using Dialog As New SaveFileDialog()
                    Dialog.Filter = SaveFilter()

                    Dialog.FilterIndex = 1
                    If Dialog.ShowDialog = DialogResult.OK Then

                        Select Case Dialog.FilterIndex
                            Case 1
                                'XML'
                                Data.SaveAsXml(Dialog.FileName)
                            Case 2
                                'CSV
                                Data.SaveAsCsv(Dialog.FileName)
                            Case 3
                                'TXT'
                                Data.SaveAsTxt(Dialog.FileName)
                            Case Else
                                'Whoops'
                                Throw New App.DeveloperOutOfCoffeeException("Whoops! Unsupported file type selected!")
                        End Select

                    End If
                End Using
            Catch ex As Exception
                MsgBox(String.Format(App.L("MainForm.Error.SaveFile"), ex.Message), MsgBoxStyle.Critical)
            End Try
        End Sub

#End Region

#End Region

#Region "Helper-Functions"

        ''' <summary>
        ''' The handler is attached only around the call, so refresh notifications raised while
        ''' listing the ports reach MenuConnect_RefreshLock.
        ''' </summary>
        Private Sub PreloadComPorts(Optional ByVal RefreshComPortListRequired As Boolean = False)
            AddHandler Serial.RefreshStateChanged, AddressOf MenuConnect_RefreshLock
            Dim ports As String() = Serial.ComPorts(RefreshComPortListRequired).ToArray()
            RemoveHandler Serial.RefreshStateChanged, AddressOf MenuConnect_RefreshLock
        End Sub

        ''' <summary>
        ''' The port list is refreshed on a separate thread so the window stays responsive; failures
        ''' are dropped, and MenuConnect_RefreshLock marshals the lock state back. The connection's
        ''' InvalidActionPerformedOnConnection event also lands here.
        ''' </summary>
        Private Sub ReloadComPorts()
            Dim f As Threading.ThreadStart = Sub()
                                                 Try
                                                     PreloadComPorts(True)
                                                 Catch ex As Exception

                                                 End Try
                                             End Sub
            Dim t As New Threading.Thread(f)
            t.Start()
        End Sub

        ''' <summary>
        ''' Locks the whole menu bar by disabling its top-level items; used while a BLE connection
        ''' is being set up and on device request.
        ''' </summary>
        Private Sub LockGui(ByVal Lock As Boolean)
            If (Me.InvokeRequired) Then
                Me.Invoke(New LockGuiDelegate(AddressOf LockGui), Lock)
            Else
                For Each item As MenuItem In MainMenu.MenuItems
                    item.Enabled = Not Lock
                Next
            End If
        End Sub

        ''' <summary>
        ''' Device code raises a Byte; the cast to WarnState keeps its value, and a value without a
        ''' member makes UpdateWarnRegion throw.
        ''' </summary>
        Private Sub HandleChangeInWarnStateRequested(ByVal State As Byte)
            If (Me.InvokeRequired) Then
                Me.Invoke(New ChangeInWarnStateRequestedDelegate(AddressOf HandleChangeInWarnStateRequested), State)
            Else
                Dim Current As WarnState = CType(State, WarnState)
                UpdateWarnRegion(Current, 0)
            End If
        End Sub

        Private Sub CheckServerWithTrigger()
            ' The alert is not counted because it never holds a reading back; every other trigger
            ' does, and the server is updated only for logged readings.
            If (App.Server IsNot Nothing) AndAlso ((ManualTrigger = True) OrElse (StartTrigger IsNot Nothing) OrElse (MinValue <> MaxValue) OrElse (IntervalTrigger <> TimeSpan.Zero) OrElse (StartTime <> Nothing) OrElse (EndTime <> Nothing)) Then
                Helper.ShowExclamation(App.L("MainForm.Warning.ServerWithTrigger"))
            End If
        End Sub

#End Region

#Region "Main-Form-Code"

#Region "Notification-Helper"

        Private Sub NotifyWaitControl(ByVal Stage As WaitControl.Stage)
            RaiseEvent BleDeviceConnectingStageChanged(Me, New WaitControlEventArgs(Stage))
        End Sub

        ''' <summary>
        ''' Clearing first makes the alert one-shot; the message carries the time, the unit value
        ''' and the unit.
        ''' </summary>
        Private Sub ShowAlert(ByVal Frame As Devices.Device)
            AlertTrigger = Nothing
            Helper.ShowExclamation(String.Format(App.SCul, App.L("MainForm.Alert.AlertReached"), DateTime.Now, Frame.Primary.UnitValue, Frame.Primary.Unit))
        End Sub

#End Region

#Region "Connection-Algorithms"

        ''' <summary>
        ''' Picks the connection class from the string and the device's connection flags, in this
        ''' order: an empty string gives USB HID if supported, or else the simulator; a string
        ''' starting with "UDP" gives UDP; any other string gives BLE if the device has that flag,
        ''' otherwise serial. A device with both BLE and serial flags therefore uses BLE for a port
        ''' string.
        ''' </summary>
        Private Sub ConnectDevice(ByVal ConnectionString As String)
            Try
                ' Cleared first so the BLE-specific checks do not apply to a non-BLE connection.
                BleConnection = Nothing
                If String.IsNullOrEmpty(ConnectionString) Then
                    If (App.SelectedDevice.Connection And ConnectionType.UsbHid) <> 0 Then
                        'HID
                        App.Connection = New TelviZa.Connection.UsbHid(Me)

                    Else
                        'Simulator
                        App.Connection = New TelviZa.Connection.Simulator(Me)
                    End If
                ElseIf ConnectionString.StartsWith("UDP") Then
                    'UDP
                    App.Connection = New UdpNet(Me)
                ElseIf (App.SelectedDevice.Connection And ConnectionType.BLE) = ConnectionType.BLE Then
                    'BT4
                    BleConnection = New BLE(Me)
                    App.Connection = BleConnection
                    AddHandler BleConnection.DiscoveredDevicesListUpdated, AddressOf HandleDiscoveredBleDevices
                    AddHandler BleConnection.WaitedForAdditionalDevices, AddressOf HandleWaitedForAdditionalDevices
                    AddHandler BleConnection.Disposing, AddressOf AbortEstablishingConnectionOfDevice
                    AddHandler BleConnection.TimeOutOccured, AddressOf HandleBleTimeOutOccured
                    ' The menus are locked and the wait overlay is shown until the link is up or
                    ' the attempt is aborted; the chooser opens on its own thread.
                    LockGui(True)
                    NotifyWaitControl(WaitControl.Stage.Initializing)
                    Wait.Show()
                    StartChooseBleDeviceDialog()
                ElseIf (App.SelectedDevice.Connection And ConnectionType.Serial) = ConnectionType.Serial Then
                    'Serial
                    App.Connection = New Serial(Me)
                End If

                ' No class matched: the generic Catch below disconnects without a message.
                If App.Connection Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("Unknown connection type!")

                ' Handlers are attached before Connect, so events raised during Connect already
                ' reach this form.
                AddHandler App.Connection.Connected, AddressOf Connection_Connected
                AddHandler App.Connection.DataReceived, AddressOf Connection_DataReceived
                AddHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
                AddHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
                AddHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
                AddHandler App.Connection.StoreReceived, AddressOf Connection_StoreReceived
                AddHandler App.Connection.InvalidActionPerformedOnConnection, AddressOf ReloadComPorts

                App.Connection.Connect(ConnectionString)
                ApplyStandbySetting()
            Catch ex As DeviceNotFoundException
                ' FoundAny tells a device that was found but is in use apart from no device found
                ' at all.
                If ex.FoundAny Then
                    MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), App.SelectedDevice.Model), MsgBoxStyle.Critical)
                Else
                    MsgBox(App.L("MainForm.Error.NoUsbDevice"), MsgBoxStyle.Critical)
                End If
                DisconnectDevice()
            Catch ex As TelviZa.Core.USBHID.HidException
                MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), App.SelectedDevice.Model), MsgBoxStyle.Critical)
                DisconnectDevice()
            Catch ex As UnauthorizedAccessException
                MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), ConnectionString), MsgBoxStyle.Critical)
                DisconnectDevice()
            Catch ex As SocketException
                MsgBox(String.Format(App.ICul, App.L("MainForm.Error.DeviceInUse"), ConnectionString), MsgBoxStyle.Critical)
                DisconnectDevice()
            Catch ex As IO.IOException
                MsgBox(ex.Message, MsgBoxStyle.Critical)
                DisconnectDevice()
            Catch ex As InvalidDeviceException
                MsgBox(App.L("InvalidDevice"), MsgBoxStyle.Critical)
                DisconnectDevice()
            Catch ex As TimeoutException
                MsgBox(App.L("InvalidDevice"), MsgBoxStyle.Critical)
                DisconnectDevice()
            Catch ex As Exception
                ' Any other failure disconnects without a message.
                DisconnectDevice()
            End Try

            ' After a failure DisconnectDevice has cleared App.Connection, so the title and the
            ' warning show "not connected".
            If App.Connection IsNot Nothing Then
                Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.ConnectedWith") & App.SelectedDevice.Model
                UpdateWarnRegion(WarnState.NoWarn, 0)
            Else
                Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
                UpdateWarnRegion(WarnState.NotConnected, 0)
            End If
        End Sub

        ''' <summary>
        ''' Connects to a server through the Network connection class; ProgressChanged reports the
        ''' incoming data as the Connecting percentage.
        ''' </summary>
        Private Sub ConnectNetwork(ByVal ConnectionString As String)
            Try
                BleConnection = Nothing
                App.Connection = New TelviZa.Connection.Network(Me)

                AddHandler App.Connection.Connected, AddressOf Connection_Connected
                AddHandler App.Connection.DataReceived, AddressOf Connection_DataReceived
                AddHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
                AddHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
                AddHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
                AddHandler App.Connection.StoreReceived, AddressOf Connection_StoreReceived
                AddHandler App.Connection.ProgressChanged, AddressOf Connection_ProgressChanged

                App.Connection.Connect(ConnectionString)
                ApplyStandbySetting()
            Catch ex As DeviceNotFoundException
                MsgBox(App.L("MainForm.Error.ConnectionFailed"), MsgBoxStyle.Critical)
                ' With App.Connection set, the menu click disconnects and cleans up.
                MenuConnectionDisConnect_Click(Me, EventArgs.Empty)
            Catch ex As SocketException
                MsgBox(App.L("MainForm.Error.ConnectionFailed") & Environment.NewLine & ex.Message, MsgBoxStyle.Critical)
                MenuConnectionDisConnect_Click(Me, EventArgs.Empty)
            Catch
                MenuConnectionDisConnect_Click(Me, EventArgs.Empty)
                ' Other failures are cleaned up the same way and then rethrown.
                Throw
            End Try

            If App.Connection IsNot Nothing Then
                Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.ConnectedWith") & ConnectionString
                ' The Connecting state stays until Connection_Connected sets NoWarn.
                UpdateWarnRegion(WarnState.Connecting, 0)
            Else
                Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
            End If
        End Sub

        ''' <summary>
        ''' Tears down in a fixed order: the server first, then the connection's handlers, then the
        ''' BLE state, then Dispose, and App.Connection is cleared before Connection_Disconnected
        ''' resets the UI. With no connection, it only resets the title and the standby state.
        ''' </summary>
        Private Sub DisconnectDevice()
            If (Me.InvokeRequired) Then
                Me.Invoke(New MethodInvoker(AddressOf DisconnectDevice))
            Else
                If App.Server IsNot Nothing Then
                    Try
                        App.Server.Dispose()
                        App.Server = Nothing
                    Catch
                    End Try
                End If
                If App.Connection IsNot Nothing Then
                    RemoveHandler App.Connection.Connected, AddressOf Connection_Connected
                    RemoveHandler App.Connection.DataReceived, AddressOf Connection_DataReceived
                    RemoveHandler App.Connection.Disconnected, AddressOf Connection_Disconnected
                    RemoveHandler App.Connection.NoDataReceived, AddressOf Connection_NoDataReceived
                    RemoveHandler App.Connection.PacketLost, AddressOf Connection_PacketLost
                    RemoveHandler App.Connection.StoreReceived, AddressOf Connection_StoreReceived
                    RemoveHandler App.Connection.ProgressChanged, AddressOf Connection_ProgressChanged
                    ' For BLE, the chooser is closed, the discovered list and the chosen device
                    ' are cleared, and the handlers are removed; the Disposing handler is removed
                    ' before Dispose, so disposing does not call
                    ' AbortEstablishingConnectionOfDevice back into this method.
                    If BleConnection IsNot Nothing Then
                        If BleChooser IsNot Nothing Then BleChooser.Close()
                        BleChooserAlreadyOpen = False
                        BleConnection.DiscoveredDevices.Clear()
                        BleConnection.SetChosenDevice(Nothing)
                        RemoveHandler BleConnection.DiscoveredDevicesListUpdated, AddressOf HandleDiscoveredBleDevices
                        RemoveHandler BleConnection.WaitedForAdditionalDevices, AddressOf HandleWaitedForAdditionalDevices
                        RemoveHandler BleConnection.Disposing, AddressOf AbortEstablishingConnectionOfDevice
                        RemoveHandler BleConnection.TimeOutOccured, AddressOf HandleBleTimeOutOccured
                        _WaitedForAdditionalBleDevices = False
                    End If
                    App.Connection.Dispose()
                    App.Connection = Nothing
                    ' Called directly because the handler was removed above, so the connection's
                    ' own Disconnected event no longer reaches it.
                    Connection_Disconnected(Nothing, EventArgs.Empty)
                End If


                Me.Text = "TelviZa DMM Tool - " & App.L("MainForm.NotConnected")
                ApplyStandbySetting()
            End If
        End Sub

        ''' <summary>
        ''' Clears the stored data, the log and the chart at the device's request; DoEvents lets the
        ''' cleared controls repaint at once.
        ''' </summary>
        Private Sub LogViewResetRequested(ByVal sender As Object, ByVal args As EventArgs)
            If Me.InvokeRequired Then
                Me.Invoke(New LogViewResetRequestedDelegate(AddressOf LogViewResetRequested), {sender, args})
            Else
                App.Data.Clear()
                lvLog.Items.Clear()
                lvLog.Refresh()
                Chart.Update()
                Chart.Refresh()
                Application.DoEvents()
            End If
        End Sub

        Private Sub TroubleshootReportModule_Done(ByVal sender As Object, ByVal e As EventArgs)

        End Sub

        ''' <summary>
        ''' Handles first bluetooth connection establishments and checks the state of subsequent connections
        ''' </summary>
        Private Sub HandleOldBleDeviceConnection()
            ' Runs for every reading. A BLE link that reports itself disconnected shows the replug
            ' message once and aborts; a connected link with the overlay still shown means the
            ' connect has finished, so the menus are unlocked.
            If Me.BleConnection IsNot Nothing Then
                'Device should be connected
                If Not Me.BleConnection.DeviceIsConnected Then
                    'Connection has been dropped
                    If Not Me.ReplugRestartMessageAlreadyShown Then
                        Me.ReplugRestartMessageAlreadyShown = True
                        ' The box is modal, so the flag stays set while it is open and is cleared
                        ' when it is confirmed.
                        If MessageBox.Show(App.L("Devices.BleReplugRestart.Message"), App.L("Devices.BleReplugRestart.Header"), MessageBoxButtons.OK, MessageBoxIcon.Hand) = DialogResult.OK Then
                            Me.ReplugRestartMessageAlreadyShown = False
                        End If
                    End If
                    AbortEstablishingConnectionOfDevice(Me, EventArgs.Empty)

                Else
                    If Wait.Visible Then
                        LockGui(False)
                        Wait.Hide()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs on each update of the discovered-device list. It does nothing while connected, with
        ''' an empty list, or after a device has been chosen. With the default-address setting, it
        ''' connects to each discovered device whose address matches the saved one; otherwise, once
        ''' the scan has finished waiting and exactly one device is found, it connects if the name
        ''' matches the selected model and aborts with the timeout message if not.
        ''' </summary>
        Private Sub HandleDiscoveredBleDevices(ByVal sender As Object, ByVal args As EventArgs)
            If Me.InvokeRequired Then
                Me.Invoke(New HandleDiscoveredBleDevicesDelegate(AddressOf HandleDiscoveredBleDevices), New Object() {Me, EventArgs.Empty})
            Else
                NotifyWaitControl(WaitControl.Stage.FoundDevice)
                If Me.BleConnection Is Nothing Then
                    Throw New NullReferenceException("BleConnection was not set!")
                ElseIf Not Me.BleConnection.DeviceIsConnected AndAlso Me.BleConnection.DiscoveredDevices.Count > 0 Then
                    If Not Me.BleConnection.IsChosenDeviceSet() Then
                        ' Only the Address of this description is compared below.
                        Dim DefaultBleDevice As New App.DiscoveredDeviceDescription With
                                {.Address = Settings.DefaultBleAddress,
                                 .Name = App.GetCleanSelectedModelName(),
                                 .Number = 0}
                        If Settings.UseDefaultBleAddress = TriState.True Then


                            For Each DDI As App.DiscoveredDeviceDescription In Me.BleConnection.DiscoveredDevices
                                ' If no discovered address matches, nothing happens, and later
                                ' list updates are checked again.
                                If DefaultBleDevice.Address = DDI.Address Then SafelyInitiateBleConnection(DDI)
                            Next
                        Else
                            NotifyWaitControl(WaitControl.Stage.SearchingForMoreDevices)
                            If (Not Me.BleChooserAlreadyOpen) And Me.BleConnection.DiscoveredDevices.Count > 1 Then
                                Try
                                    Me.BleChooserAlreadyOpen = True
                                Catch ex As Exception

                                End Try
                            ElseIf (Me._WaitedForAdditionalBleDevices) And (Me.BleConnection.DiscoveredDevices.Count = 1) Then
                                NotifyWaitControl(WaitControl.Stage.FoundDevice)
                                Me._WaitedForAdditionalBleDevices = False
                                Dim DDI As App.DiscoveredDeviceDescription = Me.BleConnection.DiscoveredDevices(0)
                                ' A lone device with another name is rejected instead of being
                                ' connected.
                                If App.GetCleanSelectedModelName() <> DDI.Name Then
                                    AbortEstablishingConnectionOfDevice(Me, EventArgs.Empty)
                                    MessageBox.Show(App.L("Devices.BleTimeOut.Message"), App.L("Devices.BleTimeOut.Header"), MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                    Exit Sub
                                Else
                                    SafelyInitiateBleConnection(DDI)
                                End If
                            End If
                        End If
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
            ' Reached only when none of the exits above were taken.
            RaiseEvent BleDeviceListUpdated(Me, EventArgs.Empty)
        End Sub

        Private Sub OnBleChooserClosed(ByVal sender As Object, ByVal e As EventArgs) Handles BleChooser.FormClosed
            Try
                If Me.InvokeRequired Then
                    Me.Invoke(New OnBleChooserClosedDelegate(AddressOf OnBleChooserClosed), New Object() {sender, e})
                Else
                    ' Closing without OK before a device was chosen aborts the connection attempt;
                    ' errors are rethrown with their full text.
                    Me.BleChooserAlreadyOpen = False
                    ' Connect closes the chooser before its thread passes on the chosen device.
                    If Me.BleConnection.IsChosenDeviceSet() = False AndAlso DirectCast(sender, Form).DialogResult <> DialogResult.OK Then
                        AbortEstablishingConnectionOfDevice(Me, EventArgs.Empty)
                        Me.BleConnection.SetChosenDevice(Nothing)
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("OnBleChooserClosed(...) ->" & App.CrLf & ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' The chooser runs its own ShowDialog on a separate thread, so it does not block the UI
        ''' thread (under Mono it runs on the UI thread, whose calls its modal loop keeps serving).
        ''' Every action it triggers goes through methods that marshal back with Invoke.
        ''' </summary>
        Private Sub StartChooseBleDeviceDialog()
            Dim f As Threading.ThreadStart = Sub()
                                                 ' The dialog is given the BLE connection's
                                                 ' discovered-device list itself, together with this
                                                 ' form.
                                                 Using Form As New DiscoveredBleDevicesDialog(Me, Me.BleConnection.DiscoveredDevices)
                                                     BleChooser = Form
                                                     AddHandler Form.RequestRescanForBleDevices, AddressOf OnRescanRequestIncoming
                                                     Me.NotifyWaitControl(WaitControl.Stage.BleChooserDialogOpen)
                                                     If Form.ShowDialog() = DialogResult.OK Then
                                                         Try
                                                             ' An OK with an invalid selection raises an
                                                             ' exception, which is rethrown wrapped with its full
                                                             ' text.
                                                             If Form.SelectedDevice.IsValid() Then
                                                                 SafelyInitiateBleConnection(Form.SelectedDevice)
                                                             Else
                                                                 Throw New ArgumentException("Selected device not valid!")
                                                             End If
                                                         Catch ex As Exception
                                                             Throw New Exception("ChooseBleDevice(...)" & App.CrLf & ex.ToString)
                                                         End Try
                                                     ElseIf Not Me.BleConnection.IsChosenDeviceSet() Then
                                                         ' After an automatic choice Connection_Connected closes the chooser.
                                                         AbortEstablishingConnectionOfDevice(Me, EventArgs.Empty)
                                                     End If
                                                 End Using
                                             End Sub
            Dim ChooserThread As New Threading.Thread(f)
            ' Mono's X11 layer fails when two threads run message loops: there the chooser runs
            ' modal on the UI thread once ConnectDevice has returned.
            If OS.Runtime = OS.Runtimes.Mono Then BeginInvoke(f) Else ChooserThread.Start()
        End Sub

        ''' <summary>
        ''' Ends a BLE connection attempt. From another thread it re-invokes itself, ignoring
        ''' InvalidAsynchronousStateException, which is raised when the UI thread is gone. On the UI
        ''' thread it disconnects and closes the chooser, then unlocks the menus and hides the
        ''' overlay even if the teardown threw.
        ''' </summary>
        Private Sub AbortEstablishingConnectionOfDevice(sender As Object, args As EventArgs)
            If Me.InvokeRequired Then
                Try
                    Me.Invoke(New AbortEstablishingConnectionOfDeviceDelegate(AddressOf AbortEstablishingConnectionOfDevice), New Object() {Me, EventArgs.Empty})
                Catch ex As System.ComponentModel.InvalidAsynchronousStateException
                    'Catch missing handles
                End Try
            Else
                'Take down devices
                Try
                    DisconnectDevice()
                    If BleChooser IsNot Nothing Then
                        BleChooser.Close()
                    End If
                    BleChooser = Nothing
                Catch ex As Exception

                End Try
                LockGui(False)
                Wait.Hide()
            End If
        End Sub

        Private Sub OnRescanRequestIncoming(ByVal sender As Object, ByVal args As EventArgs)
            NotifyWaitControl(WaitControl.Stage.SearchingForDevices)
            ' Rescans with the existing BLE connection; the results come back through
            ' DiscoveredDevicesListUpdated.
            BleConnection.StartScan()
        End Sub

        Private Sub HandleWaitedForAdditionalDevices(ByVal sender As Object, ByVal args As EventArgs)
            ' Marks the wait as finished before re-running the discovery handling, which needs
            ' this flag for the single-device case.
            Me._WaitedForAdditionalBleDevices = True
            HandleDiscoveredBleDevices(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Records the chosen device, then compares its lowercase name with the lowercase selected
        ''' model. Equal names connect. A result of 1, where the device name sorts after the model
        ''' name, connects only when the model name contains a fixed model string; otherwise the
        ''' user sees the mismatch message and the attempt is aborted. Other results do nothing
        ''' further.
        ''' </summary>
        Private Sub SafelyInitiateBleConnection(device As App.DiscoveredDeviceDescription)
            NotifyWaitControl(WaitControl.Stage.ConnectingToDevice)
            BleConnection.SetChosenDevice(device)
            Dim DeviceName As String = device.Name.ToLower()
            Dim ModelName As String = App.GetCleanSelectedModelName().ToLower()
            Dim Comparison As Integer = DeviceName.CompareTo(ModelName)
            ' InStrRev returns 0 when the text is not found.
            Dim ModelPosition As Integer = InStrRev(ModelName, "telviza 1670")
            Select Case Comparison
                Case 0
                    BleConnection.StartEstablishing()
                Case 1
                    If ModelPosition <> 0 Then
                        BleConnection.StartEstablishing()
                    Else
                        ' The third argument is the Connection menu caption after its '&':
                        ' "&Connection" gives "Connection".
                        MessageBox.Show(String.Format(App.L("Devices.NoMatch.Message"), BleConnection.ChosenDeviceName, App.GetCleanSelectedModelName(), App.L("MainForm.Menu.Connection").Split("&"c).ElementAt(1)),
                                        App.L("Devices.NoMatch.Header"), MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        AbortEstablishingConnectionOfDevice(Me, EventArgs.Empty)
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Acts only when the link never came up. The message runs on its own thread, so the abort
        ''' below does not wait for the user.
        ''' </summary>
        Private Sub HandleBleTimeOutOccured(ByVal sender As Object, ByVal args As EventArgs)
            If Not BleConnection.DeviceIsConnected Then
                Try
                    Dim tsStart As New Threading.ThreadStart(Sub() MessageBox.Show(App.L("Devices.BleTimeOut.Message"), App.L("Devices.BleTimeOut.Header"), MessageBoxButtons.OK, MessageBoxIcon.Hand))
                    Dim MessageThread As New Threading.Thread(tsStart)
                    MessageThread.Start()
                Catch ex As Threading.ThreadAbortException

                End Try
                AbortEstablishingConnectionOfDevice(Me, EventArgs.Empty)
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Maps a device type name to an LCD type name by swapping the namespace part:
        ''' "&lt;root&gt;.Devices.X" becomes "&lt;root&gt;.UI.LCD.X". When no such LCD class exists,
        ''' the default LCD is used.
        ''' </summary>
        Private Sub CheckLCD(ByVal FrameType As String)
            Dim DefaultLCD As String = App.RootNameSpace & ".UI.LCD.TelviZa_2025"
            Dim FrameLCD As String = FrameType.Replace(App.RootNameSpace & ".Devices.", App.RootNameSpace & ".UI.LCD.")

            ' Skips the reflection lookup for each reading whose type already matches the shown
            ' LCD.
            If FrameLCD.Equals(Lcd.GetType.FullName) Then
                'No change
                Exit Sub
            End If

            Dim FrameLCDType As Type = System.Reflection.Assembly.GetExecutingAssembly.GetType(FrameLCD)
            If FrameLCDType Is Nothing Then FrameLCDType = System.Reflection.Assembly.GetExecutingAssembly.GetType(DefaultLCD)

            'Only change if different Control
            If FrameLCDType.Equals(Lcd.GetType) Then Exit Sub

            'Replace
            Me.Controls.Remove(Lcd)
            ' The old control is removed and disposed before a new one is made with its
            ' parameterless constructor and placed at the same position.
            Lcd.Dispose()
            Lcd = DirectCast(Activator.CreateInstance(FrameLCDType), LcdBase)
            Lcd.Location = New Point(Helper.OPadX, Helper.OPadY)
            Me.Controls.Add(Lcd)
        End Sub

        ''' <summary>
        ''' Returns False on a unit change, after starting a new store; the caller drops that
        ''' reading. While App.LastUnit is Nothing, the first reading also counts as a change.
        ''' </summary>
        Private Function CheckFrameUnit(ByVal Unit As String) As Boolean
            If Not Unit.Equals(App.LastUnit) Then
                'Unit change, push entries
                If MenuFileAutoSave.Checked Then
                    'Restart AutoSave function with new file
                    MenuFileAutoSave_Click(Me, EventArgs.Empty)
                    ' Auto-save is restarted before App.Data is replaced, so the final save of the
                    ' old file still holds the readings in the old unit.
                    MenuFileAutoSave_Click(Me, EventArgs.Empty)
                End If
                App.Data = New TelviZa.Core.DataStore()

                lvLog.Items.Clear()
                App.LastUnit = Unit

                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' The value label shows the live reading; the other labels show App.Data statistics
        ''' formatted in this frame's unit, so App.Data must already contain the frame.
        ''' </summary>
        Private Sub UpdateLabels(ByVal Frame As Devices.Device)
            ' Infinity of either sign is shown as "OL".
            If Double.IsInfinity(Frame.Primary.Value) Then
                lblCurrent.Text = "OL"
            Else
                lblCurrent.Text = Core.DataStore.ValueToString(Frame.Primary.Value, Frame.Primary.Range, Frame.Primary.Unit)
            End If
            lblMin.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Min, Frame.Primary.Unit, -3)
            ' When App.IsNumeric rejects the maximum, it is shown as "∞ + " followed by the
            ' largest finite value.
            If App.IsNumeric(App.Data.Max) Then
                lblMax.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Max, Frame.Primary.Unit, -3)
            Else
                lblMax.Text = ChrW(8734) & " + " & TelviZa.Core.DataStore.UnitValueToString(App.Data.MaxNotInf, Frame.Primary.Unit, -3)
            End If

            lblAvg.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Average, Frame.Primary.Unit, -3)
            lblAvg1min.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Average1Min, Frame.Primary.Unit, -3)

            If Not LastTooltipLow.Equals(App.Data.MinOccoured) Then
                ToolTip.SetToolTip(lblMin, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MinOccoured))
                LastTooltipLow = App.Data.MinOccoured
            End If

            If Not LastTooltipHigh.Equals(App.Data.MaxOccoured) Then
                ToolTip.SetToolTip(lblMax, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MaxOccoured))
                LastTooltipHigh = App.Data.MaxOccoured
            End If
        End Sub

        ''' <summary>
        ''' Used after loading a file or a store. The unit comes from the last entry; an empty
        ''' store shows "-.---" everywhere. The current-value label is reset because no live
        ''' reading belongs to loaded data.
        ''' </summary>
        Private Sub UpdateLabels()
            lblCurrent.Text = "-.---"
            ' An empty store has no unit, so an empty unit is passed to the formatter.
            Dim Unit As String = If(App.Data.Count = 0, "", App.Data(App.Data.Count - 1).Unit)
            lblMin.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Min, Unit, -3)
            ' A NaN maximum is formatted like a number instead of taking the infinity branch.
            If App.IsNumeric(App.Data.Max) OrElse Double.IsNaN(App.Data.Max) Then
                lblMax.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Max, Unit, -3)
            Else
                lblMax.Text = ChrW(8734) & " + " & TelviZa.Core.DataStore.UnitValueToString(App.Data.MaxNotInf, Unit, -3)
            End If
            lblAvg.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Average, Unit, -3)
            lblAvg1min.Text = TelviZa.Core.DataStore.UnitValueToString(App.Data.Average1Min, Unit, -3)

            ' Both tooltips are set on every call, whatever time they held before.
            ToolTip.SetToolTip(lblMin, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MinOccoured))
            ToolTip.SetToolTip(lblMax, String.Format(App.SCul, App.L("MainForm.Info.At"), App.Data.MaxOccoured))
        End Sub

        ''' <summary>
        ''' Appends one row for a logged reading. AutoScrollEnabled is evaluated before the row is
        ''' added, because the new row extends the scroll range and the view would no longer count
        ''' as being at the bottom.
        ''' </summary>
        Private Sub UpdateListView(ByVal Frame As Devices.Device, ByVal inTime As DateTime)
            lvLog.BeginUpdate()
            Dim AutoScroll As Boolean = AutoScrollEnabled()
            Dim dateResult As String
            ' With milliseconds on, the time uses a fixed invariant pattern; otherwise the default
            ' format of App.SCul.
            If TelviZa.Core.Settings.ShowMilliseconds = TriState.True Then
                dateResult = inTime.ToString("yyyy-MM-dd HH:mm:ss.fff", App.ICul)
            Else
                dateResult = inTime.ToString(App.SCul)
            End If
            Dim primaryResult As String
            ' Infinite values become ∞ or -∞ in both value columns.
            If Double.IsPositiveInfinity(Frame.Primary.Value) Then
                primaryResult = ChrW(8734)
            ElseIf Double.IsNegativeInfinity(Frame.Primary.Value) Then
                primaryResult = "-" & ChrW(8734)
            Else
                primaryResult = Frame.Primary.Value.ToString(App.SCul)
            End If
            Dim secondaryResult As String
            If Double.IsPositiveInfinity(Frame.Secondary.Value) Then
                secondaryResult = ChrW(8734)
            ElseIf Double.IsNegativeInfinity(Frame.Secondary.Value) Then
                secondaryResult = "-" & ChrW(8734)
            Else
                secondaryResult = Frame.Secondary.Value.ToString(App.SCul)
            End If
            ' The index cell is the row count before adding, so rows are numbered from 0;
            ' secondary cells are filled for every frame, and only the column widths decide
            ' whether they show.
            lvLog.Items.Add(New ListViewItem(New String() {"", lvLog.Items.Count.ToString(App.SCul), dateResult, primaryResult, Frame.Primary.Range & Frame.Primary.Unit, secondaryResult, Frame.Secondary.Range & Frame.Secondary.Unit}))
            ' Mono's list ignores EnsureVisible until EndUpdate.
            lvLog.EndUpdate()
            If (AutoScroll) Then
                lvLog.EnsureVisible(lvLog.Items.Count - 1)
            End If
            ' The layout switches only when App.Data.ContainsMultipleValues changes, which
            ' HadSecondary tracks.
            If (Not HadSecondary) AndAlso (App.Data.ContainsMultipleValues) Then
                lvLog_Resize(Me, EventArgs.Empty)
                HadSecondary = True
            ElseIf (HadSecondary) AndAlso (Not App.Data.ContainsMultipleValues) Then
                lvLog_Resize(Me, EventArgs.Empty)
                HadSecondary = False
            End If
        End Sub

        ''' <summary>
        ''' Sets the two warning lines for a state and chooses between showing them and showing the
        ''' trigger button. Every state other than NoWarn shows the labels and hides the button.
        ''' </summary>
        Private Sub UpdateWarnRegion(ByVal State As WarnState, ByVal Progress As Integer)
            If Me.InvokeRequired Then
                Me.Invoke(New UpdateWarnRegionDelegate(AddressOf UpdateWarnRegion), State, Progress)
            Else
                Dim ShowWarning As Boolean = True
                Dim ShowTrigger As Boolean = False

                Try
                    Select Case State
                        Case WarnState.NoWarn
                            ShowTrigger = ManualTrigger
                            ShowWarning = False
                        Case WarnState.NotConnected
                            lblWarning1.Text = App.L("MainForm.Warning.NotConnected.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.NotConnected.Message")
                        Case WarnState.NoData
                            lblWarning1.Text = App.L("MainForm.Warning.NoData.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.NoData.Message")
                        Case WarnState.NoDataNetwork
                            lblWarning1.Text = App.L("MainForm.Warning.NoDataNetwork.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.NoDataNetwork.Message")
                        Case WarnState.OpenFileLoading
                            lblWarning1.Text = App.L("MainForm.Warning.OpenFile.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.OpenFile.Message")
                        Case WarnState.BeginConnect
                            lblWarning1.Text = App.L("MainForm.Warning.NetConnect.Header")
                            lblWarning2.Text = ""
                        Case WarnState.Connecting
                            lblWarning1.Text = App.L("MainForm.Warning.NetConnect.Header")
                            lblWarning2.Text = String.Format(App.ICul, App.L("MainForm.Warning.NetConnect.ReceivingData"), Progress)
                        Case WarnState.Processing
                            lblWarning1.Text = App.L("MainForm.Warning.NetConnect.ProcessingData.Header")
                            lblWarning2.Text = String.Format(App.ICul, App.L("MainForm.Warning.NetConnect.ProcessingData.Message"), Progress)
                        Case WarnState.TriggerIntervall
                            lblWarning1.Text = App.L("MainForm.Warning.IntervallTrigger.Header")
                            ' Reads the last stored entry, so callers may use this state only when
                            ' App.Data is not empty.
                            lblWarning2.Text = String.Format(App.SCul, App.L("MainForm.Warning.IntervallTrigger.Message"), App.Data(App.Data.Count - 1).DateTime.Add(IntervalTrigger).ToLongTimeString)
                        Case WarnState.TriggerAuto
                            lblWarning1.Text = App.L("MainForm.Warning.TriggerWaiting.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.TriggerWaiting.Message")
                        Case WarnState.TriggerRange
                            lblWarning1.Text = App.L("MainForm.Warning.RangeWaiting.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.RangeWaiting.Message")
                        Case WarnState.TriggerTimeRange
                            lblWarning1.Text = App.L("MainForm.Warning.RegionWaiting.Header")
                            lblWarning2.Text = String.Format(App.SCul, App.L("MainForm.Warning.RegionWaiting.Message"), StartTime, EndTime)
                        Case WarnState.Paused
                            lblWarning1.Text = App.L("MainForm.Warning.Paused.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.Paused.Message")
                        Case WarnState.RefreshingPortList
                            lblWarning1.Text = App.L("MainForm.Warning.RefreshingPortList.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.RefreshingPortList.Message")
                        Case WarnState.GeneralLoading
                            lblWarning1.Text = App.L("MainForm.Warning.GeneralLoading.Header")
                            lblWarning2.Text = App.L("MainForm.Warning.GeneralLoading.Message")
                        Case Else
                            Throw New ArgumentException("Unknown warning state!")
                    End Select
                Catch ex As Exception
                    ' Any failure while building the texts is rethrown with its full text.
                    Throw New App.DeveloperOutOfCoffeeException("UpdateWarnRegion::WarnState ___ " & ex.ToString)
                End Try

                Try
                    If MinValue <> MaxValue AndAlso App.LastFrame IsNot Nothing AndAlso (App.LastFrame.Primary.UnitValue > MaxValue) AndAlso (App.LastFrame.Primary.UnitValue < MinValue) Then
                        ShowWarning = True
                    End If
                Catch ex As Exception
                    Throw New App.DeveloperOutOfCoffeeException("UpdateWarnRegion::Value ___ " & ex.ToString & ControlChars.NewLine & String.Format("<[MinValue=({0})|MaxValue=({1})|LastFrame.Primary.UnitValue=({2})]>", MinValue, MaxValue, App.LastFrame.Primary.UnitValue))
                End Try

                btnTrigger.Visible = ShowTrigger
                lblWarning1.Visible = ShowWarning
                lblWarning2.Visible = ShowWarning
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the log from App.Data with primary values only; the store keeps no secondary
        ''' values, so each row's two secondary cells stay empty. HideNoData suppresses
        ''' no-data warnings during the rebuild. Progress is I/Count, so with 200 entries I = 100
        ''' gives 50%. The loop reaches at most 99%, and the warning is redrawn only when the
        ''' percentage changes.
        ''' </summary>
        Private Sub ResetListview()
            Dim Progress As Integer
            Dim LastProgress As Integer = -1
            ' Progress is shown from 0% before the rebuild starts.
            UpdateWarnRegion(WarnState.Processing, 0)
            HideNoData = True
            lvLog.BeginUpdate()

            lvLog.Items.Clear()
            For I As Integer = 0 To App.Data.Count - 1
                ' Each row is an empty dummy cell, the store's row text and two empty secondary
                ' cells, following the column order.
                lvLog.Items.Add(New ListViewItem({""}.Concat(App.Data.RowText(I)).Concat({"", ""}).ToArray()))
                Progress = CInt((I / App.Data.Count) * 100)
                If Progress <> LastProgress Then
                    UpdateWarnRegion(WarnState.Processing, Progress)
                    LastProgress = Progress
                End If
            Next
            lvLog.EndUpdate()
            If lvLog.Items.Count > 0 Then lvLog.EnsureVisible(lvLog.Items.Count - 1)
            HideNoData = False
            ' Afterwards the warning matches whether a connection exists.
            If (App.Connection Is Nothing) Then
                UpdateWarnRegion(WarnState.NotConnected, 0)
            Else
                UpdateWarnRegion(WarnState.NoWarn, 0)
            End If
            lvLog_Resize(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Reads the native vertical scroll bar: the view counts as being at the bottom when
        ''' position plus visible rows reaches the range maximum. With a 200-pixel client and
        ''' 17-pixel rows (11 visible), position 89 and maximum 100, 89 + 11 = 100 gives True. An
        ''' empty log returns the previous answer.
        ''' </summary>
        Private Function AutoScrollEnabled() As Boolean
            If lvLog.Items.Count > 0 Then
                Dim Minimum As Integer, Maximum As Integer
                NativeMethods.GetScrollRange(lvLog.Handle, NativeTypes.ScrollBar.Vertikal, Minimum, Maximum)
                Dim Current As Integer = NativeMethods.GetScrollPos(lvLog.Handle, NativeTypes.ScrollBar.Vertikal)
                Dim Visible As Integer = (lvLog.ClientSize.Height \ lvLog.GetItemRect(0).Height)
                LogAutoScroll = (Current + Visible) >= Maximum
            End If

            Return LogAutoScroll
        End Function

        Private Shared Function OpenFilter() As String
            ' The localized filter text is split into description|pattern pairs and joined again.
            Dim Filter As List(Of String) = SplitFilter(App.L("MainForm.File.OpenFilter"))
            Return String.Join("|", Filter.ToArray())
        End Function

        Private Shared Function SaveFilter() As String
            Dim Filter As List(Of String) = SplitFilter(App.L("MainForm.File.SaveFilter"))

            ' The second pair is dropped, and the save handlers map entries 1 to 3 of what remains
            ' to XML, CSV and TXT: pairs A, B, C, D become A, C, D.
            Filter.RemoveAt(1)

            Return String.Join("|", Filter.ToArray())
        End Function

        ''' <summary>
        ''' Splits on '|', dropping empty parts, then joins each two neighbours back into one pair:
        ''' "A|*.a|B|*.b" gives "A|*.a" and "B|*.b". An odd number of parts makes the last Items(I +
        ''' 1) throw ArgumentOutOfRangeException.
        ''' </summary>
        Private Shared Function SplitFilter(ByVal Data As String) As List(Of String)
            Dim Result As New List(Of String)
            Dim Items As New List(Of String)
            Items.AddRange(Data.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries))
            For I As Integer = 0 To Items.Count - 1 Step 2
                Result.Add(Items(I) & "|" & Items(I + 1))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Standby is held off only while the option is checked and a connection is live; in every
        ''' other case the execution state is reset.
        ''' </summary>
        Private Sub ApplyStandbySetting()
            ' Called after each connect, each disconnect and each toggle of the menu option.
            Dim PreventStandby As Boolean
            If Not MenuFileDisableStandby.Checked Then
                PreventStandby = False
            ElseIf App.Connection IsNot Nothing AndAlso App.Connection.IsConnected Then
                PreventStandby = True
            Else
                PreventStandby = False
            End If

            If PreventStandby Then
                NativeMethods.SetThreadExecutionState(NativeTypes.Execution_State.System_Required)
            Else
                NativeMethods.SetThreadExecutionState(NativeTypes.Execution_State.None)
            End If
        End Sub

        ''' <summary>
        ''' Builds tab-separated lines and puts them on the clipboard; an empty log leaves the
        ''' clipboard as it was.
        ''' </summary>
        Private Sub CopyToClipboard(ByVal SelectedOnly As Boolean)
            If lvLog.Items.Count = 0 Then Exit Sub

            Dim Data As New StringBuilder()

            If MenuFileCopyWithHeader.Checked Then
                ' Columns start at 1 to skip the dummy column, and width-0 columns are left out,
                ' so the hidden secondary columns are not copied in the one-value layout.
                For I As Integer = 1 To lvLog.Columns.Count - 1
                    If lvLog.Columns(I).Width > 0 Then
                        Data.Append(lvLog.Columns(I).Text & vbTab)
                    End If
                Next
                ' Each line loses its trailing tab before the line break, so index, time, value
                ' and unit give "index<tab>time<tab>value<tab>unit".
                Data = Data.Remove(Data.Length - vbTab.Length, vbTab.Length)
                Data.AppendLine()
            End If

            If SelectedOnly Then
                For I As Integer = 0 To lvLog.SelectedItems.Count - 1
                    For J As Integer = 1 To lvLog.Columns.Count - 1
                        If lvLog.Columns(J).Width > 0 Then
                            Data.Append(lvLog.SelectedItems(I).SubItems(J).Text & vbTab)
                        End If
                    Next
                    Data = Data.Remove(Data.Length - vbTab.Length, vbTab.Length)
                    Data.AppendLine()
                Next
            Else
                For I As Integer = 0 To lvLog.Items.Count - 1
                    For J As Integer = 1 To lvLog.Columns.Count - 1
                        If lvLog.Columns(J).Width > 0 Then
                            Data.Append(lvLog.Items(I).SubItems(J).Text & vbTab)
                        End If
                    Next
                    Data = Data.Remove(Data.Length - vbTab.Length, vbTab.Length)
                    Data.AppendLine()
                Next
            End If

            Clipboard.SetText(Data.ToString)
        End Sub

        ''' <summary>
        ''' Entry point for the settings dialog; the search runs with the forced flag.
        ''' </summary>
        Public Sub ForceUpdateSearch()
            StartUpdateSearch(True)
        End Sub

        Private Sub StartUpdateSearch(Optional ByVal ForcedUpdateCheck As Boolean = False)
            ' The search runs on the thread pool, and OnNewUpdate marshals its result back.
            Threading.ThreadPool.QueueUserWorkItem(Sub() PerformUpdateSearch(ForcedUpdateCheck))
        End Sub

        Private Sub PerformUpdateSearch(Optional ByVal ForcedUpdateCheck As Boolean = False)
            ' A True result from Online.UpdateCheck means an update is available.
            If (Online.UpdateCheck("https://updates.example/DMMTool.php", ForcedUpdateCheck)) Then
                OnNewUpdate()
            End If
        End Sub

        ''' <summary>
        ''' Shows the update item on the menu bar; DoEvents lets the bar process the visibility
        ''' change before RightAlignMenuItem moves the item to the right.
        ''' </summary>
        Private Sub OnNewUpdate()
            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf OnNewUpdate))
            Else
                MenuUpdate.Visible = True
                Application.DoEvents()
                Core.NativeMethods.RightAlignMenuItem(Me, MenuUpdate)
            End If
        End Sub

#End Region

#End Region

    End Class
End Namespace
