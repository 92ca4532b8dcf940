' Drives a bench multimeter over a serial or UDP link. It builds the remote-control menus, sends
' CRLF-terminated text commands, splits the incoming byte stream into lines, turns reading lines
' into the inherited Primary and Secondary values, and imports the meter's own log files into a
' DataStore. Every query follows one pattern: set CurrentCommand, reset CommandLock, write the
' command, then wait up to Timeout milliseconds for PreProcessData to store a reply line in
' CommandResult and signal the lock. Lines starting with "+", "-" or "M " are returned from
' PreProcessData as readings, and ApplyData parses RawData by measurement mode. Replies are
' matched to requests only by arrival order, so one query must finish before the next is sent.
Imports TelviZa.UI
Imports TelviZa.Connection
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Namespace Devices
''' <summary>
''' Module for the TelviZa 4075 DMM
''' </summary>
Public NotInheritable Class TelviZa_4075
    Inherits Device

    ''' <summary>
    ''' Milliseconds each request waits on CommandLock. When it expires, the request shows the
    ''' timeout message and returns a fallback value (Nothing, IPAddress.None, DateTime.MinValue or
    ''' Unknown) instead of throwing.
    ''' </summary>
    Private Const Timeout As Integer = 3000

#Region "Nested types"

    ''' <summary>
    ''' Measurement kind that ExtractMode picks from the text of a reading. None sends ApplyData to
    ''' its final branch, which throws UnknownDataException.
    ''' </summary>
    Private Enum Mode
        Voltage
        Current
        Temperature
        Frequency
        Resistance
        Capacity
        Diode
        None
    End Enum

    ''' <summary>
    ''' Assigned before each request and set back to Read after it. This class only assigns it and
    ''' never branches on its value.
    ''' </summary>
    Private Enum CommandType
        Read = 0
        Identification
        Measure
        [Config]
        MMemory
        Memory
        Time
        Unit
        IpAddress
        MacAddress
    End Enum

    ''' <summary>
    ''' Meter functions that Config sends and reports. Unknown (0) is what the getter returns on a
    ''' timeout and for the bare "Voltage mV" reply, and the setter rejects it.
    ''' </summary>
    Public Enum ConfigType
        Unknown = 0
        VoltDC
        VoltAC
        MVoltDC
        MVoltAC
        CurrentDC
        CurrentAC
        Resistance
        Frequency
        Capacitance
        Diode
        Continuity
        MCurrentDC
        MCurrentAC
        uCurrentDC
        uCurrentAC
        TCK
        TCJ
        TCR
        TCN
        TCB
        TCS
        TCT
        PT100
        PT500
        PT1000
        CU50
        NI120
    End Enum

    ''' <summary>
    ''' Chooses the command family in LoggingConfig: Internal uses the MEM commands, while
    ''' ExternalSD and ExternalUSB use MMEM with different target words.
    ''' </summary>
    Public Enum LoggingTarget
        Internal
        ExternalSD
        ExternalUSB
    End Enum

    ''' <summary>
    ''' Parameters for LoggingConfig. Samples and Interval are written as decimal integers after the
    ''' target command, separated by a comma.
    ''' </summary>
    Public Structure LogInfo
        Public Target As TelviZa_4075.LoggingTarget
        Public Samples As Integer
        Public Interval As Integer
    End Structure

    ''' <summary>
    ''' Result of the ID query. Valid is True only when a reply was parsed, so the default value
    ''' returned on a timeout has Valid False and null strings.
    ''' </summary>
    Public Structure IdInfo
        Public Manufacturer As String
        Public Model As String
        Public Serial As String
        Public Version As String
        Public Valid As Boolean
    End Structure

#End Region

#Region "Remote Control"

    ''' <summary>
    ''' Item returned by CreateInternalDeviceSettingsMenu. Its Click handler opens the settings
    ''' dialog when a connection exists.
    ''' </summary>
    Private WithEvents MenuRCDeviceSettings As New MenuItem

    Private WithEvents MenuRCLogging As New MenuItem

    ''' <summary>
    ''' Items declared WithEvents get their Click or Popup handlers through the Handles clauses
    ''' below. The group items declared without it (volt, millivolt, amp, milliamp, microamp,
    ''' temperature) only hold submenus.
    ''' </summary>
    Private WithEvents MenuRCMeasure As New MenuItem
    Private MenuRCMeasVolt As New MenuItem
    Private WithEvents MenuRCMeasVoltAC As New MenuItem
    Private WithEvents MenuRCMeasVoltDC As New MenuItem
    Private MenuRCMeasMVolt As New MenuItem
    Private WithEvents MenuRCMeasMVoltAC As New MenuItem
    Private WithEvents MenuRCMeasMVoltDC As New MenuItem
    Private MenuRCMeasAmp As New MenuItem
    Private WithEvents MenuRCMeasAmpAC As New MenuItem
    Private WithEvents MenuRCMeasAmpDC As New MenuItem
    Private WithEvents MenuRCMeasRes As New MenuItem
    Private WithEvents MenuRCMeasFreq As New MenuItem
    Private WithEvents MenuRCMeasCap As New MenuItem
    Private WithEvents MenuRCMeasDiode As New MenuItem
    Private WithEvents MenuRCMeasCont As New MenuItem
    Private MenuRCMeasMCur As New MenuItem
    Private WithEvents MenuRCMeasMCurDC As New MenuItem
    Private WithEvents MenuRCMeasMCurAC As New MenuItem
    Private MenuRCMeasUCur As New MenuItem
    Private WithEvents MenuRCMeasUCurDC As New MenuItem
    Private WithEvents MenuRCMeasUCurAC As New MenuItem
    Private MenuRCMeasTemp As New MenuItem
    Private WithEvents MenuRCMeasTempK As New MenuItem
    Private WithEvents MenuRCMeasTempJ As New MenuItem
    Private WithEvents MenuRCMeasTempR As New MenuItem
    Private WithEvents MenuRCMeasTempN As New MenuItem
    Private WithEvents MenuRCMeasTempB As New MenuItem
    Private WithEvents MenuRCMeasTempS As New MenuItem
    Private WithEvents MenuRCMeasTempT As New MenuItem
    Private WithEvents MenuRCMeasTempPT100 As New MenuItem
    Private WithEvents MenuRCMeasTempPT500 As New MenuItem
    Private WithEvents MenuRCMeasTempPT1000 As New MenuItem
    Private WithEvents MenuRCMeasTempCU50 As New MenuItem
    Private WithEvents MenuRCMeasTempNI120 As New MenuItem

    ''' <summary>
    ''' Builds the measurement-function menu from the item fields: eleven top-level entries, five of
    ''' which hold a DC/AC pair, plus one that holds twelve temperature sensors. The items are
    ''' fields of this instance, so a click sets Config on this device object. The returned root is
    ''' new on every call, but the child items are the same field objects each time.
    ''' </summary>
    Public Overrides Function CreateRemoteControlMenu() As MenuItem
        Dim RemoteControlMenu As New MenuItem
        ' The root is a local, not a WithEvents field, so AddHandler wires it. When connected,
        ' each popup costs one CONFIG? round trip of up to Timeout milliseconds before the menu
        ' shows.
        AddHandler RemoteControlMenu.Popup, AddressOf MenuRCMeasure_Popup

        RemoteControlMenu.Text = App.L("MainForm.Menu.Function.RemoteControl")
        RemoteControlMenu.MenuItems.AddRange(New MenuItem() {
                                         MenuRCMeasVolt,
                                         MenuRCMeasMVolt,
                                         MenuRCMeasAmp,
                                         MenuRCMeasMCur,
                                         MenuRCMeasUCur,
                                         MenuRCMeasRes,
                                         MenuRCMeasFreq,
                                         MenuRCMeasCap,
                                         MenuRCMeasDiode,
                                         MenuRCMeasCont,
                                         MenuRCMeasTemp
                                         })
        ' Each AddRange lists DC before AC, so the two symbol captions set below appear in that
        ' order in every pair.
        MenuRCMeasVolt.MenuItems.AddRange(New MenuItem() {
                                          MenuRCMeasVoltDC,
                                          MenuRCMeasVoltAC
                                          })
        MenuRCMeasMVolt.MenuItems.AddRange(New MenuItem() {
                                           MenuRCMeasMVoltDC,
                                           MenuRCMeasMVoltAC
                                           })
        MenuRCMeasAmp.MenuItems.AddRange(New MenuItem() {
                                         MenuRCMeasAmpDC,
                                         MenuRCMeasAmpAC
                                         })
        MenuRCMeasMCur.MenuItems.AddRange(New MenuItem() {
                                          MenuRCMeasMCurDC,
                                          MenuRCMeasMCurAC
                                          })
        MenuRCMeasUCur.MenuItems.AddRange(New MenuItem() {
                                          MenuRCMeasUCurDC,
                                          MenuRCMeasUCurAC
                                          })
        MenuRCMeasTemp.MenuItems.AddRange(New MenuItem() {
                                          MenuRCMeasTempK,
                                          MenuRCMeasTempJ,
                                          MenuRCMeasTempR,
                                          MenuRCMeasTempN,
                                          MenuRCMeasTempB,
                                          MenuRCMeasTempS,
                                          MenuRCMeasTempT,
                                          MenuRCMeasTempPT100,
                                          MenuRCMeasTempPT500,
                                          MenuRCMeasTempPT1000,
                                          MenuRCMeasTempCU50,
                                          MenuRCMeasTempNI120
                                          })

        MenuRCMeasure.Text = App.L("MainForm.Menu.RCMeas")
        MenuRCMeasVolt.Text = App.L("MainForm.Menu.RCMeasVolt")
        ' Only the DC and AC sub-items use fixed symbol captions. Every other caption comes from
        ' App.L so it follows the application language.
        MenuRCMeasVoltDC.Text = "= DC"
        MenuRCMeasVoltAC.Text = "≈ AC"
        MenuRCMeasMVolt.Text = App.L("MainForm.Menu.RCMeasMVolt")
        MenuRCMeasMVoltDC.Text = "= DC"
        MenuRCMeasMVoltAC.Text = "≈ AC"
        MenuRCMeasAmp.Text = App.L("MainForm.Menu.RCMeasAmp")
        MenuRCMeasAmpDC.Text = "= DC"
        MenuRCMeasAmpAC.Text = "≈ AC"
        MenuRCMeasMCur.Text = App.L("MainForm.Menu.RCMeasMAmp")
        MenuRCMeasMCurDC.Text = "= DC"
        MenuRCMeasMCurAC.Text = "≈ AC"
        MenuRCMeasUCur.Text = App.L("MainForm.Menu.RCMeasUAmp")
        MenuRCMeasUCurDC.Text = "= DC"
        MenuRCMeasUCurAC.Text = "≈ AC"
        MenuRCMeasRes.Text = App.L("MainForm.Menu.RCMeasResistance")
        MenuRCMeasFreq.Text = App.L("MainForm.Menu.RCMeasFrequency")
        MenuRCMeasCap.Text = App.L("MainForm.Menu.RCMeasCapacity")
        MenuRCMeasDiode.Text = App.L("MainForm.Menu.RCMeasDiode")
        MenuRCMeasCont.Text = App.L("MainForm.Menu.RCMeasContinuity")
        MenuRCMeasTemp.Text = App.L("MainForm.Menu.RCMeasTemp")
        MenuRCMeasTempK.Text = App.L("MainForm.Menu.RCMeasTempK")
        MenuRCMeasTempJ.Text = App.L("MainForm.Menu.RCMeasTempJ")
        MenuRCMeasTempR.Text = App.L("MainForm.Menu.RCMeasTempR")
        MenuRCMeasTempN.Text = App.L("MainForm.Menu.RCMeasTempN")
        MenuRCMeasTempB.Text = App.L("MainForm.Menu.RCMeasTempB")
        MenuRCMeasTempS.Text = App.L("MainForm.Menu.RCMeasTempS")
        MenuRCMeasTempT.Text = App.L("MainForm.Menu.RCMeasTempT")
        MenuRCMeasTempPT100.Text = App.L("MainForm.Menu.RCMeasTempPT100")
        MenuRCMeasTempPT500.Text = App.L("MainForm.Menu.RCMeasTempPT500")
        MenuRCMeasTempPT1000.Text = App.L("MainForm.Menu.RCMeasTempPT1000")
        MenuRCMeasTempCU50.Text = App.L("MainForm.Menu.RCMeasTempCU50")
        MenuRCMeasTempNI120.Text = App.L("MainForm.Menu.RCMeasTempNI120")

        ' The menu is disabled only for the Network connection type. UdpNet is a different type
        ' and keeps the menu enabled; the settings item refuses UdpNet separately in its handler.
        RemoteControlMenu.Enabled = Not (TypeOf App.Connection Is TelviZa.Connection.Network)

        Return RemoteControlMenu
    End Function

    ''' <summary>
    ''' Returns the same field item on every call, with only its caption refreshed, so its Click
    ''' handler stays attached.
    ''' </summary>
    Public Overrides Function CreateReadInternalDeviceDataLoggerMenu() As MenuItem
        MenuRCLogging.Text = App.L("MainForm.Menu.RCLogging")

        Return MenuRCLogging
    End Function

    Public Overrides Function CreateInternalDeviceSettingsMenu() As MenuItem
        MenuRCDeviceSettings.Text = App.L("MainForm.Menu.RCDeviceSettings")

        Return MenuRCDeviceSettings
    End Function

    Private Function ConnectionIntact() As Boolean
        ' True only when the selected device is a TelviZa_4075 and a connection exists. It sends
        ' nothing to the meter.
        Return (Not App.SelectedDevice Is Nothing AndAlso (TypeOf App.SelectedDevice Is TelviZa_4075) AndAlso (Not App.Connection Is Nothing))
    End Function

    ''' <summary>
    ''' Opens the modal settings dialog only for a connection that is not UdpNet. Without a
    ''' connection it shows the connect-first message instead.
    ''' </summary>
    Private Sub MenuRCDeviceSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCDeviceSettings.Click
        If ConnectionIntact() Then
            If TypeOf App.Connection Is TelviZa.Connection.UdpNet Then
                ' The same localized string serves as both the message text and the caption.
                MessageBox.Show(App.L("Devices.TelviZa4075.CantOpenInUdpNetMode"), App.L("Devices.TelviZa4075.CantOpenInUdpNetMode"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Using Dialog As New UI.P4075SettingsDialog
                    ' ShowDialog blocks until the dialog closes, and the Using block then disposes
                    ' it.
                    Dialog.ShowDialog()
                End Using
            End If
        Else
            MessageBox.Show(App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Message"), App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Header"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Opens the modal logging dialog. Unlike the settings item, it also allows UdpNet connections
    ''' and only requires ConnectionIntact.
    ''' </summary>
    Private Sub MenuRCLogging_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCLogging.Click
        If ConnectionIntact() Then
            Using Dialog As New UI.P4075LoggingDialog
                Dialog.ShowDialog()
            End Using
        Else
            MessageBox.Show(App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Message"), App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Header"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Reads Config from App.SelectedDevice rather than from this instance, then ticks only the
    ''' item whose ConfigType equals the result and unticks the others it sets. Without a connection
    ''' it shows the connect-first message and leaves the ticks as they were.
    ''' </summary>
    Private Sub MenuRCMeasure_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasure.Popup
        If ConnectionIntact() Then
            ' ConnectionIntact has already confirmed the selected device's type, so this cast
            ' cannot fail. The getter blocks the UI thread while waiting; a timeout yields
            ' Unknown, which unticks every item set below.
            Dim CurrentConfig As TelviZa_4075.ConfigType = CType(App.SelectedDevice, TelviZa_4075).Config
            MenuRCMeasVoltDC.Checked = (CurrentConfig = TelviZa_4075.ConfigType.VoltDC)
            MenuRCMeasVoltAC.Checked = (CurrentConfig = TelviZa_4075.ConfigType.VoltAC)
            MenuRCMeasAmpDC.Checked = (CurrentConfig = TelviZa_4075.ConfigType.CurrentDC)
            MenuRCMeasAmpAC.Checked = (CurrentConfig = TelviZa_4075.ConfigType.CurrentAC)
            MenuRCMeasMCurDC.Checked = (CurrentConfig = TelviZa_4075.ConfigType.MCurrentDC)
            MenuRCMeasMCurAC.Checked = (CurrentConfig = TelviZa_4075.ConfigType.MCurrentAC)
            MenuRCMeasUCurDC.Checked = (CurrentConfig = TelviZa_4075.ConfigType.uCurrentDC)
            MenuRCMeasUCurAC.Checked = (CurrentConfig = TelviZa_4075.ConfigType.uCurrentAC)
            MenuRCMeasRes.Checked = (CurrentConfig = TelviZa_4075.ConfigType.Resistance)
            MenuRCMeasFreq.Checked = (CurrentConfig = TelviZa_4075.ConfigType.Frequency)
            MenuRCMeasCap.Checked = (CurrentConfig = TelviZa_4075.ConfigType.Capacitance)
            MenuRCMeasDiode.Checked = (CurrentConfig = TelviZa_4075.ConfigType.Diode)
            MenuRCMeasCont.Checked = (CurrentConfig = TelviZa_4075.ConfigType.Continuity)
            MenuRCMeasTempK.Checked = (CurrentConfig = TelviZa_4075.ConfigType.TCK)
            MenuRCMeasTempJ.Checked = (CurrentConfig = TelviZa_4075.ConfigType.TCJ)
            MenuRCMeasTempR.Checked = (CurrentConfig = TelviZa_4075.ConfigType.TCR)
            MenuRCMeasTempN.Checked = (CurrentConfig = TelviZa_4075.ConfigType.TCN)
            MenuRCMeasTempB.Checked = (CurrentConfig = TelviZa_4075.ConfigType.TCB)
            MenuRCMeasTempS.Checked = (CurrentConfig = TelviZa_4075.ConfigType.TCS)
            MenuRCMeasTempT.Checked = (CurrentConfig = TelviZa_4075.ConfigType.TCT)
            MenuRCMeasTempPT100.Checked = (CurrentConfig = TelviZa_4075.ConfigType.PT100)
            MenuRCMeasTempPT500.Checked = (CurrentConfig = TelviZa_4075.ConfigType.PT500)
            MenuRCMeasTempPT1000.Checked = (CurrentConfig = TelviZa_4075.ConfigType.PT1000)
            MenuRCMeasTempCU50.Checked = (CurrentConfig = TelviZa_4075.ConfigType.CU50)
            MenuRCMeasTempNI120.Checked = (CurrentConfig = TelviZa_4075.ConfigType.NI120)
        Else
            MessageBox.Show(App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Message"), App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Header"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Each Click handler below assigns one ConfigType to Config. The setter writes the matching
    ''' CONF command, or shows the connect-first message when not connected, and never waits for a
    ''' reply.
    ''' </summary>
    Private Sub MenuRCMeasVoltDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasVoltDC.Click
        Config = TelviZa_4075.ConfigType.VoltDC
    End Sub

    Private Sub MenuRCMeasVoltAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasVoltAC.Click
        Config = TelviZa_4075.ConfigType.VoltAC
    End Sub

    Private Sub MenuRCMeasMVoltDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasMVoltDC.Click
        Config = TelviZa_4075.ConfigType.MVoltDC
    End Sub

    Private Sub MenuRCMeasMVoltAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasMVoltAC.Click
        Config = TelviZa_4075.ConfigType.MVoltAC
    End Sub

    Private Sub MenuRCMeasAmpDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasAmpDC.Click
        Config = TelviZa_4075.ConfigType.CurrentDC
    End Sub

    Private Sub MenuRCMeasAmpAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasAmpAC.Click
        Config = TelviZa_4075.ConfigType.CurrentAC
    End Sub

    Private Sub MenuRCMeasRes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasRes.Click
        Config = TelviZa_4075.ConfigType.Resistance
    End Sub

    Private Sub MenuRCMeasFreq_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasFreq.Click
        Config = TelviZa_4075.ConfigType.Frequency
    End Sub

    Private Sub MenuRCMeasCap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasCap.Click
        Config = TelviZa_4075.ConfigType.Capacitance
    End Sub

    Private Sub MenuRCMeasDiode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasDiode.Click
        Config = TelviZa_4075.ConfigType.Diode
    End Sub

    Private Sub MenuRCMeasCont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasCont.Click
        Config = TelviZa_4075.ConfigType.Continuity
    End Sub

    Private Sub MenuRCMeasMCurDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasMCurDC.Click
        Config = TelviZa_4075.ConfigType.MCurrentDC
    End Sub

    Private Sub MenuRCMeasMCurAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasMCurAC.Click
        Config = TelviZa_4075.ConfigType.MCurrentAC
    End Sub

    Private Sub MenuRCMeasUCurDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasUCurDC.Click
        Config = TelviZa_4075.ConfigType.uCurrentDC
    End Sub

    Private Sub MenuRCMeasUCurAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasUCurAC.Click
        Config = TelviZa_4075.ConfigType.uCurrentAC
    End Sub

    Private Sub MenuRCMeasTempK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempK.Click
        Config = TelviZa_4075.ConfigType.TCK
    End Sub

    Private Sub MenuRCMeasTempJ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempJ.Click
        Config = TelviZa_4075.ConfigType.TCJ
    End Sub

    Private Sub MenuRCMeasTempR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempR.Click
        Config = TelviZa_4075.ConfigType.TCR
    End Sub

    Private Sub MenuRCMeasTempN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempN.Click
        Config = TelviZa_4075.ConfigType.TCN
    End Sub

    Private Sub MenuRCMeasTempB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempB.Click
        Config = TelviZa_4075.ConfigType.TCB
    End Sub

    Private Sub MenuRCMeasTempS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempS.Click
        Config = TelviZa_4075.ConfigType.TCS
    End Sub

    Private Sub MenuRCMeasTempT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempT.Click
        Config = TelviZa_4075.ConfigType.TCT
    End Sub

    Private Sub MenuRCMeasTempPT100_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempPT100.Click
        Config = TelviZa_4075.ConfigType.PT100
    End Sub

    Private Sub MenuRCMeasTempPT500_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempPT500.Click
        Config = TelviZa_4075.ConfigType.PT500
    End Sub

    Private Sub MenuRCMeasTempPT1000_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempPT1000.Click
        Config = TelviZa_4075.ConfigType.PT1000
    End Sub

    Private Sub MenuRCMeasTempCU50_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempCU50.Click
        Config = TelviZa_4075.ConfigType.CU50
    End Sub

    Private Sub MenuRCMeasTempNI120_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempNI120.Click
        Config = TelviZa_4075.ConfigType.NI120
    End Sub

#End Region

    ''' <summary>
    ''' Overload limits in base units. ApplyData, HandleOverAndUnderLoad and the log loader replace
    ''' readings past them with an infinity, which ProcessRange then shows with a blank range.
    ''' </summary>
    Private Const MaxV As Double = 1000.0
    Private Const MaxmV As Double = 0.627
    Private Const MaxµV As Double = 0.000000001
    Private Const MaxRes As Double = 62000000.0
    Private Const MaxCont As Double = 631.38
    Private Const MaxTempC As Double = 1370.0
    Private Const MinTempC As Double = -200.0
    Private Const MaxTempF As Double = 2498.0
    Private Const MinTempF As Double = -328.0
    Private Const MaxµA As Double = 0.0062
    Private Const MaxmA As Double = 0.62
    Private Const MaxA As Double = 10.0

    ''' <summary>
    ''' Buffer keeps decoded text between PreProcessData calls until a full line has arrived.
    ''' CommandLock starts unsignalled. Each request resets it before writing, and PreProcessData
    ''' sets it after storing the reply line in CommandResult. A ManualResetEvent stays set until
    ''' the next Reset, so a reply that arrives with no request waiting is cleared by the next
    ''' request's Reset.
    ''' </summary>
    Private Buffer As New StringBuilder, CurrentCommand As CommandType = CommandType.Read, CommandLock As New ManualResetEvent(False), CommandResult As String

    Public CurrentConfig As ConfigType
    Public CurrentIsAC As Boolean
    Public CurrentIsDegC As Boolean

    ''' <summary>
    ''' ISO-8859-1 maps each byte value 0 to 255 to the character with the same code. Decoding and
    ''' re-encoding therefore keeps every byte, and string lengths equal byte counts, which the CRLF
    ''' arithmetic in PreProcessData relies on.
    ''' </summary>
    Private Shared ReadOnly Enc As Encoding = Encoding.GetEncoding("iso-8859-1")

    ''' <summary>
    ''' Sends "*IDN?" and splits the reply at commas into manufacturer, model, serial and version,
    ''' in that order. A reply with fewer than four fields throws IndexOutOfRangeException. On a
    ''' timeout it shows the message and returns Nothing, which for this structure is the default
    ''' value with Valid False.
    ''' </summary>
    Public ReadOnly Property ID() As IdInfo
        Get
            CurrentCommand = CommandType.Identification
            ' Reset comes before Write so a quick reply still finds the event unsignalled and can
            ' set it. The same order is used by every query below.
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("*IDN?" & vbNewLine))
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read

                Dim Split As String() = CommandResult.Split(","c)
                Dim Info As New IdInfo
                Info.Manufacturer = Split(0)
                Info.Model = Split(1)
                Info.Serial = Split(2)
                Info.Version = Split(3)
                Info.Valid = True
                ' The manufacturer is replaced by one display name only when it equals one of
                ' these four spellings exactly, case-sensitively. Any other text is kept as sent.
                Dim Manufacturers As String() = {"TELVIZA PRUEF-UND", "PECKTECH PRUEF-UND", "PECKTECH PRUEF_UND", "TELVIZA PRUEF_UND"}
                For Each Manu In Manufacturers
                    If Info.Manufacturer.Equals(Manu) Then
                        Info.Manufacturer = "TelviZa Prüf- und Messtechnik GmbH"
                        Exit For
                    End If
                Next

                Return Info
            Else
                CurrentCommand = CommandType.Read
                Helper.ShowExclamation(App.L("RequestTimeout"))
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter queries with "IP?" and replaces empty or whitespace-only parts with 0, so
    ''' IPAddress.Parse gets a complete dotted form; for example, a part " " becomes "0". The setter
    ''' writes "IP:SET" plus the address text and does not wait for or read any reply.
    ''' </summary>
    Public Property IpAddress() As Net.IPAddress
        Get
            CurrentCommand = CommandType.IpAddress
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("IP?" & vbNewLine))
            ' WaitOne returns False when Timeout expires. Both branches set CurrentCommand back to
            ' Read.
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read

                Dim Split As String() = CommandResult.Split("."c), Address As New StringBuilder

                For i As Integer = 0 To Split.Length - 1
                    If String.IsNullOrWhiteSpace(Split(i)) Or String.IsNullOrEmpty(Split(i)) Then
                        Address.Append("0")
                    Else
                        Address.Append(Split(i))
                    End If
                    ' A dot goes only between parts, so the rebuilt text has as many parts as the
                    ' reply.
                    If i < Split.Length - 1 Then
                        Address.Append(".")
                    End If
                Next

                ' The address is parsed from the reply, empty octets read as 0, without its first
                ' three characters. A timeout returns IPAddress.None.
                Return Net.IPAddress.Parse(Address.ToString().Substring(3))
            Else
                CurrentCommand = CommandType.Read
                Helper.ShowExclamation(App.L("RequestTimeout"))
                Return Net.IPAddress.None
            End If
        End Get
        Set(ByVal value As Net.IPAddress)
            App.Connection.Write(Enc.GetBytes("IP:SET " & value.ToString() & vbNewLine))
        End Set
    End Property

    ''' <summary>
    ''' The getter sends "MAC?" and returns the reply from its fifth character on. A reply shorter
    ''' than four characters throws ArgumentOutOfRangeException, and a timeout returns Nothing. The
    ''' setter changes the text before sending "MAC:SET" and does not wait.
    ''' </summary>
    Public Property MacAddress() As String
        Get
            CurrentCommand = CommandType.MacAddress
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("MAC?" & vbNewLine))
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read

                Return CommandResult.Substring(4)
            Else
                CurrentCommand = CommandType.Read
                Helper.ShowExclamation(App.L("RequestTimeout"))
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            ' Upper-cases the text and turns colons into dots, so "0a:1b" is sent as "0A.1B". A
            ' null value throws before anything is written.
            value = value.ToUpper.Replace(":", ".")
            App.Connection.Write(Enc.GetBytes("MAC:SET " & value & vbNewLine))
        End Set
    End Property

    ''' <summary>
    ''' The getter sends "TIME?" and parses the reply from its ninth character as "yyyy-MM-dd HH:mm"
    ''' with App.ICul. Any other text there throws FormatException, and a timeout returns
    ''' DateTime.MinValue. The setter uses a dash for every separator, so a time of 14:05 ends in
    ''' "-14-05".
    ''' </summary>
    Public Property Time() As DateTime
        Get
            CurrentCommand = CommandType.Time
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("TIME?" & vbNewLine))
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read

                Return DateTime.ParseExact(CommandResult.Substring(8), "yyyy-MM-dd HH:mm", App.ICul)
            Else
                CurrentCommand = CommandType.Read
                Helper.ShowExclamation(App.L("RequestTimeout"))
                Return DateTime.MinValue
            End If
        End Get
        Set(ByVal value As DateTime)
            App.Connection.Write(Enc.GetBytes("TIME:SET " & value.ToString("yyyy-MM-dd-HH-mm") & vbNewLine))
            ' The setter waits for one reply line only to pace the next command. The reply text is
            ' ignored, and a timeout passes without a message.
            CurrentCommand = CommandType.Time
            CommandLock.Reset()
            CommandLock.WaitOne(Timeout, True)
            CurrentCommand = CommandType.Read
        End Set
    End Property

    ''' <summary>
    ''' The getter sends "CONFIG?" and maps the reply to a ConfigType by exact, case-sensitive text.
    ''' A bare "Voltage mV", the line PreProcessData appends itself, maps to Unknown. Any unlisted
    ''' text throws UnknownDataException, and a timeout returns Unknown after the message.
    ''' </summary>
    Public Property Config() As ConfigType
        Get
            CurrentCommand = CommandType.Time
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("CONFIG?" & vbNewLine))
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read

                Select Case CommandResult
                    Case "Voltage V DC"
                        Return TelviZa_4075.ConfigType.VoltDC
                    Case "Voltage V AC"
                        Return TelviZa_4075.ConfigType.VoltAC
                    Case "Voltage mV DC"
                        Return TelviZa_4075.ConfigType.VoltDC
                    Case "Voltage mV AC"
                        Return TelviZa_4075.ConfigType.VoltAC
                    Case "Current A DC"
                        Return TelviZa_4075.ConfigType.CurrentDC
                    Case "Current A AC"
                        Return TelviZa_4075.ConfigType.CurrentAC
                    Case "Resistance OHM"
                        Return TelviZa_4075.ConfigType.Resistance
                    Case "Frequence Hz"
                        Return TelviZa_4075.ConfigType.Frequency
                    Case "Capacitance pF"
                        Return TelviZa_4075.ConfigType.Capacitance
                    Case "Diode V"
                        Return TelviZa_4075.ConfigType.Diode
                    Case "Continue OHM"
                        Return TelviZa_4075.ConfigType.Continuity
                    Case "Current mA DC"
                        Return TelviZa_4075.ConfigType.MCurrentDC
                    Case "Current mA AC"
                        Return TelviZa_4075.ConfigType.MCurrentAC
                    Case "Current uA DC"
                        Return TelviZa_4075.ConfigType.uCurrentDC
                    Case "Current uA AC"
                        Return TelviZa_4075.ConfigType.uCurrentAC
                    Case "Thermocouple K type"
                        Return TelviZa_4075.ConfigType.TCK
                    Case "Thermocouple J type"
                        Return TelviZa_4075.ConfigType.TCJ
                    Case "Thermocouple R type"
                        Return TelviZa_4075.ConfigType.TCR
                    Case "Thermocouple N type"
                        Return TelviZa_4075.ConfigType.TCN
                    Case "Thermocouple B type"
                        Return TelviZa_4075.ConfigType.TCB
                    Case "Thermocouple S type"
                        Return TelviZa_4075.ConfigType.TCS
                    Case "Thermocouple T type"
                        Return TelviZa_4075.ConfigType.TCT
                    Case "RTD Pt100"
                        Return TelviZa_4075.ConfigType.PT100
                    Case "RTD Pt500"
                        Return TelviZa_4075.ConfigType.PT500
                    Case "RTD Pt1000"
                        Return TelviZa_4075.ConfigType.PT1000
                    Case "RTD Cu50"
                        Return TelviZa_4075.ConfigType.CU50
                    Case "RTD Ni120"
                        Return TelviZa_4075.ConfigType.NI120
                    Case "Voltage mV"
                        Return ConfigType.Unknown
                    Case Else
                        ' The exception carries the reply text re-encoded with Enc, so the
                        ' original bytes can be inspected.
                        Throw New UnknownDataException("Unknown config received!", Enc.GetBytes(CommandResult))
                End Select
            Else
                CurrentCommand = CommandType.Read
                Helper.ShowExclamation(App.L("RequestTimeout"))
                Return TelviZa_4075.ConfigType.Unknown
            End If
        End Get
        Set(ByVal value As ConfigType)
            ' Sends "CONF:" plus a short code, e.g. PT100 becomes "CONF:PT1H", and does not wait
            ' for a reply; without a connection it shows the connect message instead. Unknown
            ' throws InvalidOperationException before anything is written.
            Dim Temp As String = ""
            Select Case value
                Case TelviZa_4075.ConfigType.VoltDC
                    Temp = "VOLT"
                Case TelviZa_4075.ConfigType.VoltAC
                    Temp = "VOLT:AC"
                Case TelviZa_4075.ConfigType.MVoltDC
                    Temp = "MVOLT"
                Case TelviZa_4075.ConfigType.MVoltAC
                    Temp = "MVOLT:AC"
                Case TelviZa_4075.ConfigType.CurrentDC
                    Temp = "CURR"
                Case TelviZa_4075.ConfigType.CurrentAC
                    Temp = "CURR:AC"
                Case TelviZa_4075.ConfigType.Resistance
                    Temp = "RES"
                Case TelviZa_4075.ConfigType.Frequency
                    Temp = "FREQ"
                Case TelviZa_4075.ConfigType.Capacitance
                    Temp = "CAP"
                Case TelviZa_4075.ConfigType.Diode
                    Temp = "DIOD"
                Case TelviZa_4075.ConfigType.Continuity
                    Temp = "CONT"
                Case TelviZa_4075.ConfigType.MCurrentDC
                    Temp = "MCUR"
                Case TelviZa_4075.ConfigType.MCurrentAC
                    Temp = "MCUR:AC"
                Case TelviZa_4075.ConfigType.uCurrentDC
                    Temp = "UCUR"
                Case TelviZa_4075.ConfigType.uCurrentAC
                    Temp = "UCUR:AC"
                Case TelviZa_4075.ConfigType.TCK
                    Temp = "TCK"
                Case TelviZa_4075.ConfigType.TCJ
                    Temp = "TCJ"
                Case TelviZa_4075.ConfigType.TCR
                    Temp = "TCR"
                Case TelviZa_4075.ConfigType.TCN
                    Temp = "TCN"
                Case TelviZa_4075.ConfigType.TCB
                    Temp = "TCB"
                Case TelviZa_4075.ConfigType.TCS
                    Temp = "TCS"
                Case TelviZa_4075.ConfigType.TCT
                    Temp = "TCT"
                Case TelviZa_4075.ConfigType.PT100
                    Temp = "PT1H"
                Case TelviZa_4075.ConfigType.PT500
                    Temp = "PT5H"
                Case TelviZa_4075.ConfigType.PT1000
                    Temp = "PT1K"
                Case TelviZa_4075.ConfigType.CU50
                    Temp = "CU50"
                Case TelviZa_4075.ConfigType.NI120
                    Temp = "NI1H"
                Case Else
                    Throw New InvalidOperationException("Unknown config type!")
            End Select

            ' The Select above runs first, so an invalid value throws even when no connection
            ' exists. ConnectionIntact only checks objects in App and sends nothing.
            If ConnectionIntact() Then
                App.Connection.Write(Enc.GetBytes("CONF:" & Temp & vbNewLine))
            Else
                MessageBox.Show(App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Message"), App.L("MainForm.Menu.Function.PleaseConnectBeforeControllingTheDevice.Header"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter sends "UNIT?" and accepts only the CEL and FER replies, returning "°C" or "°F".
    ''' Any other reply throws UnknownDataException with RawData attached, and a timeout returns
    ''' Nothing.
    ''' </summary>
    Public Property TemperatureUnit() As String
        Get
            CurrentCommand = CommandType.Unit
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("UNIT?" & vbNewLine))
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read

                Select Case CommandResult
                    Case "TEMP UNIT=CEL"
                        Return "°C"
                    Case "TEMP UNIT=FER"
                        Return "°F"
                    Case Else
                        Throw New UnknownDataException("Unknown degree unit!", RawData)
                End Select
            Else
                CurrentCommand = CommandType.Read
                Helper.ShowExclamation(App.L("RequestTimeout"))
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            ' Only the exact strings "°C" and "°F" are accepted. Anything else, including Nothing,
            ' throws InvalidOperationException before anything is written.
            Select Case value
                Case "°C"
                    App.Connection.Write(Enc.GetBytes("UNIT:C" & vbNewLine))
                Case "°F"
                    App.Connection.Write(Enc.GetBytes("UNIT:F" & vbNewLine))
                Case Else
                    Throw New InvalidOperationException("Unknown degree value!")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Writes "&lt;target command&gt; &lt;Samples&gt;,&lt;Interval&gt;"; for example, Internal with
    ''' 100 samples at interval 5 gives "MEM:INTERNAL 100,5". It then waits for that target's
    ''' confirmation text. An unknown Target throws before anything is sent or any state changes.
    ''' </summary>
    Public WriteOnly Property LoggingConfig() As LogInfo
        Set(ByVal value As LogInfo)
            Dim cmd As String, ExpectedReply As String
            Select Case value.Target
                Case TelviZa_4075.LoggingTarget.Internal
                    cmd = "MEM:INTERNAL"
                    ExpectedReply = "INT Logger set OK"
                    CurrentCommand = CommandType.Memory
                Case TelviZa_4075.LoggingTarget.ExternalSD
                    cmd = "MMEM:SD"
                    ExpectedReply = "SD Logger set OK"
                    CurrentCommand = CommandType.MMemory
                Case TelviZa_4075.LoggingTarget.ExternalUSB
                    cmd = "MMEM:USB"
                    ExpectedReply = "USBdisk Logger set OK"
                    CurrentCommand = CommandType.MMemory
                Case Else
                    Throw New InvalidOperationException("Unknown target!")
            End Select

            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes(cmd & " " & value.Samples.ToString(App.ICul) & "," & value.Interval.ToString(App.ICul) & vbNewLine))
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read

                ' A reply other than the expected confirmation shows the timeout message when
                ' RawData is empty. Otherwise it throws UnknownDataException with RawData
                ' attached.
                If CommandResult <> ExpectedReply Then
                    If RawData Is Nothing OrElse RawData.Length = 0 Then
                        Helper.ShowExclamation(App.L("RequestTimeout"))
                    Else
                        Throw New UnknownDataException("Unknown response received!", RawData)
                    End If
                End If
            Else
                CurrentCommand = CommandType.Read
                Helper.ShowExclamation(App.L("RequestTimeout"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Internal selects the MEM command and any other value selects MMEM. Only the exact reply
    ''' "Logger Start" is accepted; any other reply throws with the text quoted in the message. A
    ''' timeout shows the message and then returns normally, just as success does.
    ''' </summary>
    Public Sub StartLog(ByVal Internal As Boolean)
        If Internal Then
            CurrentCommand = CommandType.Memory
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("MEM:START" & vbNewLine))
        Else
            CurrentCommand = CommandType.MMemory
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("MMEM:START" & vbNewLine))
        End If
        If CommandLock.WaitOne(Timeout, True) Then
            CurrentCommand = CommandType.Read

            Select Case CommandResult
                ' The expected confirmation needs no further action, so this case is empty.
                Case "Logger Start"

                Case Else
                    Throw New UnknownDataException("Unknown response during start logging command! """ & CommandResult & """")
            End Select
        Else
            CurrentCommand = CommandType.Read
            Helper.ShowExclamation(App.L("RequestTimeout"))
        End If
    End Sub

    ''' <summary>
    ''' Mirrors StartLog with the STOP commands and the exact "Logger Stop" confirmation.
    ''' </summary>
    Public Sub StopLog(ByVal Internal As Boolean)
        If Internal Then
            CurrentCommand = CommandType.Memory
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("MEM:STOP" & vbNewLine))
        Else
            CurrentCommand = CommandType.MMemory
            CommandLock.Reset()
            App.Connection.Write(Enc.GetBytes("MMEM:STOP" & vbNewLine))
        End If
        If CommandLock.WaitOne(Timeout, True) Then
            CurrentCommand = CommandType.Read

            Select Case CommandResult
                Case "Logger Stop"

                Case Else
                    Throw New UnknownDataException("Unknown response during stop logging command! """ & CommandResult & """")
            End Select
        Else
            CurrentCommand = CommandType.Read
            Helper.ShowExclamation(App.L("RequestTimeout"))
        End If
    End Sub

    ''' <summary>
    ''' Requests readings and returns at once without waiting. Reading lines that start with "+",
    ''' "-" or "M " come back through PreProcessData as frames rather than through CommandLock.
    ''' </summary>
    Public Sub Read(ByVal Count As Integer)
        CurrentCommand = CommandType.Read
        CommandLock.Reset()
        Dim Part As String

        ' A Count of 0 or 1 sends "READ:?", and Integer.MaxValue sends "READ:GOON". Any other
        ' value, negatives included, is sent as a number, so 25 gives "READ:NUMBER 25".
        Select Case Count
            Case 0 To 1
                Part = "?"
            Case Integer.MaxValue
                Part = "GOON"
            Case Else
                Part = "NUMBER " & Count.ToString(App.ICul)
        End Select

        App.Connection.Write(Enc.GetBytes("READ:" & Part & vbNewLine))
    End Sub

    ''' <summary>
    ''' Passes the bytes to the Device constructor. Buffer and CommandLock come from their field
    ''' initialisers, not from this constructor.
    ''' </summary>
    Sub New(ByVal Data() As Byte)
        MyBase.New(Data)
    End Sub

#Region "Abstract members"

    ''' <summary>
    ''' Fills the inherited descriptors with fixed values: a table DMM reachable by serial or UDP,
    ''' serial settings of 9600 baud 8N1, PacketSize 0 and HasExtraFunction True. Driver is a
    ''' relative path built with Path.Combine, so it is resolved against the working directory.
    ''' </summary>
    Public Overrides Sub ApplyInfo()
        MyBase.Model = "TelviZa 4075"
        MyBase.Chipset = "(not set)"

        MyBase.Type = DeviceType.TableDMM
        ' The Or combines the two ConnectionType flags, so both serial and UDP connections are
        ' allowed.
        MyBase.Connection = ConnectionType.Serial Or ConnectionType.UdpNetwork
        MyBase.PacketSize = 0
        MyBase.ComSettings = "9600,8,N,1"
        MyBase.LanSettings = "UDP://192.168.1.25:1200"
        MyBase.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4075"), "PL2303_Prolific_DriverInstaller_v1160.exe")
        MyBase.HasExtraFunction = True
    End Sub

    ''' <summary>
    ''' Adds the new bytes to Buffer, after FixData removes every 0 and 255, and takes at most one
    ''' usable line out per call, plus any earlier reply lines it consumes. Returns Nothing while no
    ''' complete line is buffered, so a line split across packets is handled only once its CRLF has
    ''' arrived. A lone "S " line is dropped, and any line that is not a reading is treated as a
    ''' reply to a request.
    ''' </summary>
    Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
        ' When the buffer holds exactly four Chr(&HFF) characters, a CRLF-terminated "Voltage mV"
        ' line is appended instead of the incoming data, and that data is not added.
        If Me.Buffer.Length = 4 Then
            If Me.Buffer(0) = Chr(&HFF) AndAlso Me.Buffer(1) = Chr(&HFF) AndAlso Me.Buffer(2) = Chr(&HFF) AndAlso Me.Buffer(3) = Chr(&HFF) Then
                Me.Buffer.AppendLine("Voltage mV")
            Else
                Me.Buffer.Append(Enc.GetString(FixData(Data)))
            End If
        Else
            Buffer.Append(Enc.GetString(FixData(Data)))
        End If

        Dim Line As String
        ' Empty lines, such as a lone CRLF, are cut off and the loop moves on to the next line.
        Do
            With Me.Buffer.ToString
                ' One line is taken at a time, and a main-value line together with the line after
                ' it; later lines stay buffered for the next call. Example: "M 1.0 V DC", CRLF,
                ' "S 50 Hz", CRLF, "+1" yields the two lines joined by a CRLF and leaves "+1" in
                ' the buffer.
                Dim EndPos As Integer = .IndexOf(vbNewLine)
                If .StartsWith("M ") AndAlso EndPos <> -1 Then EndPos = .IndexOf(vbNewLine, EndPos + 2)
                If EndPos = -1 Then
                    Return Nothing
                Else
                    Line = .Substring(0, EndPos)
                    ' EndPos + 2 also removes the two-character CRLF that ends the line.
                    Me.Buffer.Remove(0, EndPos + 2)
                End If
            End With
        Loop Until Not String.IsNullOrEmpty(Line)

        ' A main-value line is held back above until the line after it is present. If that is its
        ' secondary "S " line, the pair leaves the buffer and is returned together. Otherwise the
        ' "M " line alone is dropped, and the line after it is taken with the next data.
        If Line.StartsWith("M ") Then
            ' Putting the taken text back and then removing part of it lets one Remove serve both
            ' outcomes: it removes the whole pair, or only the "M " line so the following line
            ' stays buffered.
            Me.Buffer.Insert(0, Line & vbNewLine)
            If Line.Contains(vbNewLine & "S ") Then
                Me.Buffer.Remove(0, Line.Length + vbNewLine.Length)
            Else
                Me.Buffer.Remove(0, Line.IndexOf(vbNewLine) + vbNewLine.Length)
                Return Nothing
            End If
        ElseIf Line.StartsWith("S ") Then
            Return Nothing
        End If
        ' A pair that passed the check above still starts with "M ", so both of its lines are
        ' returned together with the CRLF between them.
        If Line.StartsWith("+") OrElse Line.StartsWith("-") OrElse Line.StartsWith("M ") Then
            Return Enc.GetBytes(Line)
        Else
            ' CurrentCommand is not consulted here. Any line not recognised as a reading completes
            ' whichever request is waiting, so only one request may be outstanding at a time. A
            ' reading that came in the same batch is looked for next.
            Me.CommandResult = Line
            CommandLock.Set()

            Return PreProcessData(New Byte() {})
        End If
    End Function

    ''' <summary>
    ''' Decodes RawData and parses it by ExtractMode. Single-line readings are space-separated
    ''' value, unit and, for voltage and current, AC or DC, such as "+1.234 V DC". In the two-line
    ''' form, each field sits one position later behind the "M" tag, and the second line fills
    ''' Secondary. A FormatException or IndexOutOfRangeException restores the previous frame;
    ''' UnknownDataException reaches the caller.
    ''' </summary>
    Public Overrides Sub ApplyData()
        Dim RawStr As String = Enc.GetString(RawData)
        ' Parts comes from the whole text, so it matches only the single-line forms. The two-line
        ' branches split each line on their own.
        Dim Parts As String() = RawStr.Split(" "c)
        Try
            Select Case ExtractMode(RawStr)
                Case Mode.Voltage
                    ' Splitting on CR and LF with empty entries removed turns the pair "M ...",
                    ' CRLF, "S ..." into exactly two lines.
                    Dim Lines As String() = RawStr.Split(vbNewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    If Lines.Length = 1 Then
                        Me.Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul)
                        Me.Primary.Unit = Parts(1)
                        ' Limits apply before ProcessRange, so an overload has already become an
                        ' infinity and gets the blank range with Value equal to UnitValue.
                        HandleOverAndUnderLoad("V", MaxV, MaxmV, MaxµV)
                        ProcessRange()
                        ' Only the flag named by the reading is set to True. The other flag is not
                        ' changed here.
                        Select Case Parts(2)
                            Case "AC"
                                Me.AC = True
                            Case "DC"
                                Me.DC = True
                            Case Else
                                Throw New UnknownDataException("Unknown voltage mode: " & Parts(2), RawData)
                        End Select
                    Else
                        Dim SubParts1 As String() = Lines(0).Split(" "c)
                        Dim SubParts2 As String() = Lines(1).Split(" "c)
                        ' Field 0 of the first line is the "M" tag, so value, unit and AC/DC are
                        ' fields 1, 2 and 3.
                        Me.Primary.UnitValue = Convert.ToDouble(SubParts1(1), App.ICul)
                        Me.Primary.Unit = SubParts1(2)
                        HandleOverAndUnderLoad("V", MaxV, MaxmV, MaxµV)
                        ProcessRange()
                        Select Case SubParts1(3)
                            Case "AC"
                                Me.AC = True
                            Case "DC"
                                Me.DC = True
                            Case Else
                                Throw New UnknownDataException("Unknown voltage mode: " & Parts(2), RawData)
                        End Select

                        ' Secondary takes its value as sent, with no range scaling or overload
                        ' check.
                        Me.Secondary.Value = Convert.ToDouble(SubParts2(1), App.ICul)
                        Me.Secondary.Unit = SubParts2(2)
                        Me.Secondary.IsSet = True
                    End If
                ' Parsed like voltage but with no overload limit; only ProcessRange scales the
                ' value.
                Case Mode.Current
                    Dim Lines As String() = RawStr.Split(vbNewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    If Lines.Length = 1 Then
                        Me.Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul)
                        Me.Primary.Unit = Parts(1)
                        ProcessRange()
                        Select Case Parts(2)
                            Case "AC"
                                Me.AC = True
                            Case "DC"
                                Me.DC = True
                            Case Else
                                Throw New UnknownDataException("Unknown ampere mode: " & Parts(2), RawData)
                        End Select
                    Else
                        Dim SubParts1 As String() = Lines(0).Split(" "c)
                        Dim SubParts2 As String() = Lines(1).Split(" "c)
                        Me.Primary.UnitValue = Convert.ToDouble(SubParts1(1), App.ICul)
                        Me.Primary.Unit = SubParts1(2)
                        ProcessRange()
                        Select Case SubParts1(3)
                            Case "AC"
                                Me.AC = True
                            Case "DC"
                                Me.DC = True
                            Case Else
                                Throw New UnknownDataException("Unknown ampere mode: " & Parts(2), RawData)
                        End Select

                        Me.Secondary.Value = Convert.ToDouble(SubParts2(1), App.ICul)
                        Me.Secondary.Unit = SubParts2(2)
                        Me.Secondary.IsSet = True
                    End If
                ' The unit text from the reading is replaced by "Ω". A value of 4700 becomes Value
                ' 4.7 with Range "k" through ProcessRange, and anything from 62000000 up becomes
                ' +infinity with a blank range.
                Case Mode.Resistance
                    Me.Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul)
                    Me.Primary.Unit = "Ω"

                    If Me.Primary.UnitValue >= MaxRes Then
                        Me.Primary.UnitValue = Double.PositiveInfinity
                    End If
                    ' As in the logger, only exactly MaxCont (the continuity range's open input) reads
                    ' as overload; resistance readings go up to MaxRes.
                    If Me.Primary.UnitValue = MaxCont Then
                        Me.Primary.UnitValue = Double.PositiveInfinity
                    End If
                    ProcessRange()
                ' Only Value is limited, and UnitValue is copied from it afterwards. This branch
                ' does not set Range. A Celsius reading of 1370 or more becomes +infinity, and one
                ' of -200 or less becomes -infinity; Fahrenheit uses its own pair of limits.
                Case Mode.Temperature
                    Me.Primary.Value = Convert.ToDouble(Parts(0), App.ICul)
                    Select Case Parts(1)
                        Case "CEL"
                            Me.Primary.Unit = "°C"

                            If Me.Primary.Value >= MaxTempC Then
                                Me.Primary.Value = Double.PositiveInfinity
                            End If
                            If Me.Primary.Value <= MinTempC Then
                                Me.Primary.Value = Double.NegativeInfinity
                            End If
                        Case "FER"
                            Me.Primary.Unit = "°F"

                            If Me.Primary.Value >= MaxTempF Then
                                Me.Primary.Value = Double.PositiveInfinity
                            End If
                            If Me.Primary.Value <= MinTempF Then
                                Me.Primary.Value = Double.NegativeInfinity
                            End If
                        Case Else
                            Throw New UnknownDataException("Unknown temperature unit: " & Parts(1), RawData)
                    End Select

                    Me.Primary.UnitValue = Me.Primary.Value
                ' A single-line reading carries only the frequency. In the two-line form, the
                ' secondary token loses its last character, so "50.0%" becomes 50.0 with unit "%".
                Case Mode.Frequency
                    Dim Lines As String() = RawStr.Split(vbNewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    If Lines.Length = 1 Then
                        Me.Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul)
                        Me.Primary.Unit = Parts(1)
                        ProcessRange()
                    Else
                        Dim SubParts1, SubParts2 As String()
                        SubParts1 = Lines(0).Split(" "c)
                        SubParts2 = Lines(1).Split(" "c)
                        Me.Primary.UnitValue = Convert.ToDouble(SubParts1(1), App.ICul)
                        Me.Primary.Unit = SubParts1(2)
                        ProcessRange()
                        Me.Secondary.Value = Convert.ToDouble(SubParts2(1).Substring(0, SubParts2(1).Length - 1), App.ICul)
                        Me.Secondary.Unit = "%"
                        Me.Secondary.IsSet = True
                    End If
                Case Mode.Capacity
                    ' The number is divided by 10^12, and the unit is the second character of the
                    ' unit token, so "pF" gives "F". For example, 4700 becomes 4.7E-9, which
                    ' ProcessRange shows as 4.7 with range "n".
                    Me.Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul) / 1000000000000
                    Me.Primary.Unit = Parts(1).Substring(1, 1)
                    ProcessRange()
                Case Mode.Diode
                    Me.Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul)
                    Me.Primary.Unit = Parts(1)

                    ' Readings above 2.79 become +infinity. Value is copied directly, so this
                    ' branch leaves Range unchanged.
                    If Me.Primary.UnitValue > 2.79 Then
                        Me.Primary.UnitValue = Double.PositiveInfinity
                    End If
                    Me.Primary.Value = Me.Primary.UnitValue
                    Me.Diode = True
                ' Mode.None lands here, and the exception carries the raw bytes.
                Case Else
                    Throw New UnknownDataException("Received unknown data.", RawData)
            End Select
        Catch ex As FormatException
            HandleParseProblemException()
        Catch ex As IndexOutOfRangeException
            Console.WriteLine(String.Format("Thrown exception:{0}{1}{2}{3}", vbTab, ex.GetType.Name, vbNewLine, ex.Message))
            HandleParseProblemException()
        End Try

        ' Also runs after a caught parse error, so it logs whatever Primary now holds.
        Console.WriteLine("Value:" & vbTab & Me.Primary.ToString)
    End Sub

    ''' <summary>
    ''' Starts continuous reading by sending "READ:GOON" through Read directly. It returns Nothing
    ''' rather than bytes for the caller to send.
    ''' </summary>
    Public Overrides Function CreateInitData() As Byte()
        Me.Read(Integer.MaxValue)

        Return Nothing
    End Function

    ''' <summary>
    ''' UdpNet connections are accepted without a query. Otherwise the model field of the ID reply
    ''' must equal one of three names, ignoring case. A timed-out ID gives a null Model, which
    ''' matches none of them, so the result is False.
    ''' </summary>
    Public Overrides Function ValidateDevice() As Boolean
        If TypeOf App.Connection Is UdpNet Then
            Return True
        Else
            Dim Modellist() As String = {"TelviZa 4075", "TelviZa", "4075"}
            ' Runs a full ID round trip, which can block for up to Timeout and show the timeout
            ' message.
            Dim Model As String = Me.ID.Model

            For Each Modelname As String In Modellist
                If String.Equals(Modelname, Model, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        End If
    End Function

#End Region

#Region "Log loader"

    ''' <summary>
    ''' Reads a meter log file in two phases: header lines until one that starts with "Index", then
    ''' one sample per line. The header supplies the serial check, the main-function name that
    ''' chooses the parser, the interval in seconds and the start time. Each sample's time is the
    ''' start plus (index - 1) × interval seconds, so index 3 at interval 5 is 10 s after the start.
    ''' Each sample goes into Store with Value and Range for display and UnitValue in base units.
    ''' </summary>
    Friend Shared Sub LoadDeviceFile(ByVal Filename As String, ByVal Store As TelviZa.Core.DataStore)
        Using fs As New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 8192)
            Using sr As New IO.StreamReader(fs)
                Dim LoggingInterval As Integer
                Dim Time As DateTime
                Dim freq_in_Hz As Double
                Dim MainFunction As String = ""
                Dim SampleValue As Double
                Dim unit As String
                Dim LogFile As Boolean = False
                Dim SubLine As String
                Dim EndTemp As String
                Dim SampleRange As String
                Dim SampleIndex As Integer

                While Not sr.EndOfStream
                    Dim Line As String = sr.ReadLine

                    ' Blank lines and lines that start with a NUL character are skipped in both
                    ' phases.
                    If String.IsNullOrEmpty(Line.Trim) OrElse Line.Chars(0) = Chr(0) Then
                        Continue While
                    End If

                    If Not LogFile Then
                        ' If the serial text from the fifth character on does not start with
                        ' "4075", the file is rejected. The header tests are independent and
                        ' case-sensitive, so the fields may come in any order.
                        If Line.StartsWith("SN:", False, App.ICul) AndAlso Not Line.Substring(4).StartsWith("4075") Then
                            Throw New InvalidOperationException("Invalid device log file")
                        End If
                        If Line.StartsWith("Main Function:", False, App.ICul) Then
                            MainFunction = Line.Substring(15)
                        End If
                        If Line.StartsWith("Interval:", False, App.ICul) Then
                            ' The interval is a fixed five-character field after the label. CInt
                            ' throws if those characters do not convert.
                            LoggingInterval = CInt(Line.Substring(10, 5))
                        End If
                        If Line.StartsWith("Time:", False, App.ICul) Then
                            ' Date and time are separated by a space. Each part is split at dashes
                            ' into year, month and day, and hour, minute and second.
                            Dim FileParts As String() = Line.Substring(5).Trim.Split(" "c)
                            Dim First As String() = FileParts(0).Split("-"c), Second As String() = FileParts(1).Split("-"c)
                            Time = New DateTime(CInt(First(0)), CInt(First(1)), CInt(First(2)), CInt(Second(0)), CInt(Second(1)), CInt(Second(2)))
                        End If
                        If Line.StartsWith("Index", False, App.ICul) Then

                            LogFile = True
                        End If
                    Else
                        ' The sample index fills the first ten characters, and the value starts at
                        ' character eleven and ends at the first tab, if there is one.
                        SampleIndex = CInt(Line.Substring(0, 10))
                        If Line.Length > 11 Then
                            SubLine = Line.Substring(11)
                            If SubLine.Contains(vbTab) Then
                                SubLine = SubLine.Substring(0, SubLine.IndexOf(vbTab))
                            End If
                            If Line.Length >= 12 + SubLine.Length Then
                                EndTemp = Line.Substring(12 + SubLine.Length)
                            End If

                            ' Temperature functions end their value in three unit letters, and the
                            ' first of them becomes the unit: "21.4CEL" gives 21.4 and "°C". No
                            ' limit or prefix is applied.
                            If MainFunction.StartsWith("Thermoc", StringComparison.InvariantCultureIgnoreCase) OrElse MainFunction.StartsWith("CU50", StringComparison.InvariantCultureIgnoreCase) OrElse MainFunction.StartsWith("NI120", StringComparison.InvariantCultureIgnoreCase) OrElse MainFunction.StartsWith("PT100-392", StringComparison.InvariantCultureIgnoreCase) OrElse MainFunction.StartsWith("PT500-392", StringComparison.InvariantCultureIgnoreCase) OrElse MainFunction.StartsWith("PT1000-392", StringComparison.InvariantCultureIgnoreCase) Then
                                SampleValue = Double.Parse(SubLine.Substring(0, SubLine.Length - 3), App.ICul)
                                unit = "°" & SubLine.Substring(SubLine.Length - 3, 1)

                                Store.AddEntry(New TelviZa.Core.DataStore.DataEntry With {.DateTime = Time.AddSeconds((SampleIndex - 1) * LoggingInterval), .Value = SampleValue, .Range = "", .Unit = unit, .UnitValue = SampleValue})
                            ElseIf MainFunction.StartsWith("Volt", StringComparison.InvariantCultureIgnoreCase) Then
                                SampleValue = Double.Parse(SubLine.Substring(0, SubLine.Length - 1), App.ICul)
                                ' The millivolt case is chosen only by the ending of the function
                                ' name. Those samples are stored with Value multiplied by 1000 and
                                ' range "m", while UnitValue keeps the file's number, so 0.25
                                ' gives Value 250.
                                Dim CurrentMV As Boolean = MainFunction.EndsWith("MV", StringComparison.InvariantCultureIgnoreCase)
                                ' Only upper limits are checked: above 600 for millivolt functions
                                ' and above MaxV otherwise. The result is +infinity.
                                If CurrentMV AndAlso SampleValue > 600 Then
                                    SampleValue = Double.PositiveInfinity
                                ElseIf Not CurrentMV AndAlso SampleValue > MaxV Then
                                    SampleValue = Double.PositiveInfinity
                                End If

                                Store.AddEntry(New TelviZa.Core.DataStore.DataEntry With {.DateTime = Time.AddSeconds((SampleIndex - 1) * LoggingInterval), .Value = If(CurrentMV, SampleValue * 1000, SampleValue), .Range = If(CurrentMV, "m", ""), .Unit = "V", .UnitValue = SampleValue})
                            ElseIf MainFunction.StartsWith("OHM", StringComparison.InvariantCultureIgnoreCase) Then
                                SampleValue = Double.Parse(SubLine.Substring(0, SubLine.Length - 3), App.ICul)
                                ' Only this exact value counts as overload for resistance. The
                                ' range selection below works on a copy, so UnitValue keeps the
                                ' unscaled ohms.
                                If SampleValue = 63045000.0 Then
                                    SampleValue = Double.PositiveInfinity
                                End If

                                SampleRange = ""
                                Dim value = SampleValue
                                ' The infinity case comes first, so an open input keeps no prefix
                                ' instead of being divided. Example: 4700 gives 4.7 with range
                                ' "k".
                                Select Case value
                                    Case Double.PositiveInfinity

                                    Case Is > 1000000
                                        value /= 1000000
                                        SampleRange = "M"
                                    Case Is > 1000
                                        value /= 1000
                                        SampleRange = "k"
                                End Select
                                Store.AddEntry(New TelviZa.Core.DataStore.DataEntry With {.DateTime = Time.AddSeconds((SampleIndex - 1) * LoggingInterval), .Value = value, .Range = SampleRange, .Unit = "Ω", .UnitValue = SampleValue})
                            ElseIf MainFunction.StartsWith("Cont", StringComparison.InvariantCultureIgnoreCase) Then
                                SampleValue = Double.Parse(SubLine.Substring(0, SubLine.Length - 3), App.ICul)
                                ' Continuity values are stored unscaled with an empty range; only
                                ' exactly MaxCont is turned into +infinity.
                                If SampleValue = MaxCont Then
                                    SampleValue = Double.PositiveInfinity
                                End If

                                Store.AddEntry(New TelviZa.Core.DataStore.DataEntry With {.DateTime = Time.AddSeconds((SampleIndex - 1) * LoggingInterval), .Value = SampleValue, .Range = "", .Unit = "Ω", .UnitValue = SampleValue})
                            ElseIf MainFunction.StartsWith("Diode", StringComparison.InvariantCultureIgnoreCase) Then
                                SampleValue = Double.Parse(SubLine.Substring(0, SubLine.Length - 1), App.ICul)
                                ' Only exactly this value counts as overload here, whereas
                                ' ApplyData uses a 2.79 threshold.
                                If SampleValue = 2.7969 Then
                                    SampleValue = Double.PositiveInfinity
                                End If

                                Store.AddEntry(New TelviZa.Core.DataStore.DataEntry With {.DateTime = Time.AddSeconds((SampleIndex - 1) * LoggingInterval), .Value = SampleValue, .Range = "", .Unit = "V", .UnitValue = SampleValue})
                            ElseIf MainFunction.StartsWith("Freq", StringComparison.InvariantCultureIgnoreCase) Then
                                ' The last two characters are dropped as the unit. Values above
                                ' 60000000 become +infinity, and the prefix then follows the
                                ' resistance rule, so 2500 gives 2.5 with "k".
                                freq_in_Hz = Double.Parse(SubLine.Substring(0, SubLine.Length - 2), App.ICul)
                                SampleRange = ""
                                If freq_in_Hz > 60000000 Then
                                    freq_in_Hz = Double.PositiveInfinity
                                End If
                                SampleValue = freq_in_Hz
                                Select Case SampleValue
                                    Case Double.PositiveInfinity

                                    Case Is > 1000000
                                        SampleValue /= 1000000
                                        SampleRange = "M"
                                    Case Is > 1000
                                        SampleValue /= 1000
                                        SampleRange = "k"
                                End Select

                                ' UnitValue keeps the frequency in hertz, including the infinity,
                                ' while Value holds the scaled number.
                                Store.AddEntry(New TelviZa.Core.DataStore.DataEntry With {.DateTime = Time.AddSeconds((SampleIndex - 1) * LoggingInterval), .Value = SampleValue, .Range = SampleRange, .Unit = "Hz", .UnitValue = freq_in_Hz})
                            ElseIf MainFunction.StartsWith("Current", StringComparison.InvariantCultureIgnoreCase) Then
                                SampleValue = Double.Parse(SubLine.Substring(0, SubLine.Length - 1), App.ICul)
                                SampleRange = ""
                                Dim value = SampleValue
                                ' The prefix follows the magnitude, so negative currents scale the
                                ' same way. 0.0042 gives 4.2 "m", 0.0005 gives 500 "µ", 1 or more
                                ' stays unprefixed, and 0.0 falls into the µ case with Value 0.
                                Select Case Math.Abs(SampleValue)
                                    Case Double.PositiveInfinity

                                    Case Is < 0.001
                                        value *= 1000000
                                        SampleRange = "µ"
                                    Case Is < 1
                                        value *= 1000
                                        SampleRange = "m"
                                End Select

                                Store.AddEntry(New TelviZa.Core.DataStore.DataEntry With {.DateTime = Time.AddSeconds((SampleIndex - 1) * LoggingInterval), .Value = value, .Range = SampleRange, .Unit = "A", .UnitValue = SampleValue})
                            Else
                                ' Any other main function stops the whole import with an exception
                                ' carrying the current line. Entries added before it stay in
                                ' Store.
                                Throw New UnknownDataException("Unknown data detected in file!", Enc.GetBytes(Line))
                            End If
                        End If
                    End If
                End While
            End Using
        End Using
    End Sub

#End Region

#Region "Helper methods"

    ''' <summary>
    ''' Picks an SI prefix from the magnitude of Primary.UnitValue and sets Value to the scaled
    ''' number, keeping its sign. The bounds are strict: 4700 gives "k" and 4.7, 1000 itself stays
    ''' unprefixed, and exactly 1.0 falls to "m" with Value 1000. Zero and the infinities get a
    ''' blank range and are copied unchanged; anything at or below 0.000001 gets "n".
    ''' </summary>
    Private Sub ProcessRange()
        Select Case Math.Abs(Me.Primary.UnitValue)
            Case 0.0, Double.PositiveInfinity, Double.NegativeInfinity
                Me.Primary.Range = " "
                Me.Primary.Value = Me.Primary.UnitValue
            Case Is > 1000000.0
                Me.Primary.Range = "M"
                Me.Primary.Value = Me.Primary.UnitValue / 1000000
            Case Is > 1000.0
                Me.Primary.Range = "k"
                Me.Primary.Value = Me.Primary.UnitValue / 1000
            Case Is > 1.0
                Me.Primary.Range = " "
                Me.Primary.Value = Me.Primary.UnitValue
            Case Is > 0.001
                Me.Primary.Range = "m"
                Me.Primary.Value = Me.Primary.UnitValue * 1000
            Case Is > 0.000001
                Me.Primary.Range = "µ"
                Me.Primary.Value = Me.Primary.UnitValue * 1000000
            Case Else
                Me.Primary.Range = "n"
                Me.Primary.Value = Me.Primary.UnitValue * 1000000000
        End Select
    End Sub

    ''' <summary>
    ''' Copies every byte except 0 and 255, keeping their order, so 41 00 FF 42 becomes 41 42.
    ''' Neither value can therefore reach Buffer through this path.
    ''' </summary>
    Private Function FixData(ByVal Data As Byte()) As Byte()
        Dim List As New List(Of Byte)(Data.Length)
        For i As Integer = 0 To Data.Length - 1
            If Data(i) > 0 AndAlso Data(i) < 255 Then
                List.Add(Data(i))
            End If
        Next

        Return List.ToArray
    End Function

    ''' <summary>
    ''' Empties Buffer, dropping any partial line, and copies Primary and Secondary from
    ''' App.LastFrame, so a malformed reading repeats the previous values. Any exception while doing
    ''' so, such as no previous frame being available, is swallowed.
    ''' </summary>
    Private Sub HandleParseProblemException()
        Try
            Me.Buffer = New StringBuilder

            Me.Primary = App.LastFrame.Primary
            Me.Secondary = App.LastFrame.Secondary
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets Primary.Unit to the bare unit and limits UnitValue. The micro forms ("µ", "u" or "mu"
    ''' prefix) only lose their prefix. The milli form is compared with MaxValMilli, and any other
    ''' unit with MaxVal, in both directions. Unit "mV" with 0.7 becomes "V" and +infinity because
    ''' 0.7 is at least 0.627, and unit "V" with -1000 becomes -infinity.
    ''' </summary>
    Private Sub HandleOverAndUnderLoad(ByVal Unit As String, ByVal MaxVal As Double, ByVal MaxValMilli As Double, ByVal MaxValMicro As Double)
        If Me.Primary.Unit = "µ" & Unit Or Me.Primary.Unit = "u" & Unit Or Me.Primary.Unit = "mu" & Unit Then
            Me.Primary.Unit = Unit
        ElseIf Me.Primary.Unit = "m" & Unit Then
            Me.Primary.Unit = Unit
            If Me.Primary.UnitValue >= MaxValMilli Then
                Me.Primary.UnitValue = Double.PositiveInfinity
            ElseIf Me.Primary.UnitValue <= MaxValMilli * -1.0 Then
                Me.Primary.UnitValue = Double.NegativeInfinity
            End If
        Else
            If Me.Primary.UnitValue >= MaxVal Then
                Me.Primary.UnitValue = Double.PositiveInfinity
            ElseIf Me.Primary.UnitValue <= MaxVal * -1.0 Then
                Me.Primary.UnitValue = Double.NegativeInfinity
            End If
        End If
    End Sub

    ''' <summary>
    ''' Classifies a reading by Like patterns over the whole text, tested in this order; the first
    ''' match wins. Voltage needs a space after the unit, as in " V DC", so a reading that ends in "
    ''' V" reaches only the diode test at the end. Temperature readings end in the sensor name, such
    ''' as " TCK" or " CU50".
    ''' </summary>
    Private Function ExtractMode(ByVal Line As String) As Mode
        If Line Like "* V *" Or Line Like "* mV *" Then
            Return Mode.Voltage
        ElseIf Line Like "* A *" Then
            Return Mode.Current
        ElseIf Line Like "* OHM" Then
            Return Mode.Resistance
        ElseIf Line Like "* TC?" OrElse Line Like "* PT*" OrElse Line Like "* CU50" OrElse Line Like "* NI120" Then
            Return Mode.Temperature
        ElseIf Line Like "* Hz FREQ*" Then
            Return Mode.Frequency
        ElseIf Line Like "* pF CAP" Then
            Return Mode.Capacity
        ElseIf Line Like "* V" Then
            Return Mode.Diode
        Else
            Return Mode.None
        End If
    End Function

#End Region

End Class
End Namespace
