' Composes a command line for the running executable from a chosen device, connection and optional
' network server, then saves it as a Windows shortcut file. Picking a device refills cboConnect.
' For a device type, it lists the connection kinds that type supports. For the first, network
' entry, it lists hosts reported by an auto-discovery search; replies may arrive off the UI thread
' and are then marshalled onto it. Every change to device, connection, server checkbox or server
' text calls UpdateArgument, which rebuilds the read-only argument text. OnValidate then asks for
' a file name and writes a shortcut whose target and icon are the executing assembly and whose
' arguments are that text.
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports TelviZa.Core.NativeTypes
Imports TelviZa.Devices

Namespace UI
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class ShortcutDialog : Inherits DialogBase

    Private lblDevice As New Label
    Private WithEvents cboDevice As New ComboBox

    Private lblConnect As New Label
    Private WithEvents cboConnect As New ComboBox

    Private lblServer As New Label
    Private WithEvents chkServer As New CheckBox
    Private WithEvents cboServer As New ComboBox

    Private lblArguments As New Label
    Private txtArguments As New TextBox

    Friend Sub New()
        MyBase.New()

        Image = Helper.GetImage("Shortcut_128.png")
        Text = App.L("ShortcutDialog.Title")
        Help = String.Format(App.L("ShortcutDialog.Message"), "DMM Tool")

        OkOnly = True
        OkText = App.L("ShortcutDialog.Create")

        Controls.AddRange(New Control() {lblDevice, cboDevice, lblConnect, cboConnect, lblServer, chkServer, cboServer, lblArguments, txtArguments})

        ' Device

        lblDevice.AutoSize = True
        lblDevice.Text = App.L("ShortcutDialog.Device")
        lblDevice.Location = New Point(Helper.OPadX, Helper.OPadX + 2)

        cboDevice.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        cboDevice.DropDownStyle = ComboBoxStyle.DropDownList
        cboDevice.Items.Add(App.L("ShortcutDialog.Network"))
        For Each T As Type In Assembly.GetExecutingAssembly().GetTypes()
            ' Lists only direct subclasses of Device or TelviZa_3440_BT3. Underscores in type
            ' names are shown as spaces, and are turned back into underscores when matching and
            ' when building /device.
            If T.BaseType Is GetType(Device) Or T.BaseType Is GetType(TelviZa_3440_BT3) Then
                cboDevice.Items.Add(T.Name.Replace("_"c, " "c))
            End If
        Next
        ' Index 0 is the network entry, so 1 preselects the first device type found; setting it
        ' raises cboDevice_SelectedIndexChanged, which fills cboConnect and the argument text. At
        ' least one matching type must exist, or this index is out of range.
        cboDevice.SelectedIndex = 1

        ' Connect

        lblConnect.AutoSize = True
        lblConnect.Text = App.L("ShortcutDialog.Connect")
        lblConnect.Location = New Point(Helper.OPadX, cboDevice.Bottom + Helper.IPadY + 2)

        ' Left empty here because its items and its editable or fixed style depend on the selected
        ' device.
        cboConnect.Bounds = New Rectangle(CInt(140 * Helper.MulX), cboDevice.Bottom + Helper.IPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        ' cboConnect - added in cboDevice_SelectedIndexChanged

        ' Server

        lblServer.AutoSize = True
        lblServer.Text = App.L("ShortcutDialog.Server")
        lblServer.Location = New Point(Helper.OPadX, cboConnect.Bottom + Helper.IPadX)

        chkServer.Bounds = New Rectangle(CInt(140 * Helper.MulX), lblServer.Top, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        chkServer.Text = App.L("ShortcutDialog.Enabled")
        chkServer.UseVisualStyleBackColor = True

        cboServer.Bounds = New Rectangle(CInt(140 * Helper.MulX), chkServer.Bottom + Helper.IPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        ' Stays disabled until chkServer is checked, and chkServer_CheckedChanged keeps the two in
        ' step.
        cboServer.Enabled = False
        ' cboServer - added in Me_Load

        ' Arguments

        lblArguments.AutoSize = True
        lblArguments.Text = App.L("ShortcutDialog.Arguments")
        lblArguments.Location = New Point(Helper.OPadX, cboServer.Bottom + Helper.IPadX)

        txtArguments.Bounds = New Rectangle(CInt(140 * Helper.MulX), lblArguments.Top, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        txtArguments.ReadOnly = True
        ' txtArguments - updated in UpdateArgument

        ApplyLayout()
    End Sub

    ''' <summary>
    ''' Offers the wildcard address plus every IPv4 unicast address of each interface that is up and
    ''' neither loopback nor tunnel, all on port 3775, the same port the discovery object is built
    ''' with. The list is cleared first, so each load rescans the interfaces, and index 0 preselects
    ''' the wildcard entry.
    ''' </summary>
    Private Sub Me_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        cboServer.Items.Clear()
        cboServer.Items.Add("0.0.0.0:3775")
        For Each [Interface] As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If [Interface].NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso _
                    [Interface].NetworkInterfaceType <> NetworkInterfaceType.Tunnel AndAlso _
                    [Interface].OperationalStatus = OperationalStatus.Up AndAlso _
                    [Interface].GetIPProperties().UnicastAddresses.Count > 0 Then
                For Each Address As UnicastIPAddressInformation In [Interface].GetIPProperties().UnicastAddresses
                    If Address.Address.AddressFamily = AddressFamily.InterNetwork Then
                        cboServer.Items.Add(Address.Address.ToString() & ":3775")
                    End If
                Next Address
            End If
        Next [Interface]
        cboServer.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Returns True only after the shortcut file is saved; cancelling the save dialog returns
    ''' False. The suggested name is the device text, so a device shown as "A B" suggests "A B.lnk".
    ''' </summary>
    Protected Overrides Function OnValidate() As Boolean
        Using D As New SaveFileDialog()
            D.CustomPlaces.Add(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
            D.CustomPlaces.Add(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu))
            D.Filter = App.L("ShortcutDialog.Shortcut") & "|*.lnk"
            D.FilterIndex = 0
            D.FileName = cboDevice.Text & ".lnk"
            D.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

            If D.ShowDialog = DialogResult.OK Then
                Dim AssemblyLocation As String = Assembly.GetExecutingAssembly().Location
                ' The shell-link object is built from its class ID and only lives in memory until
                ' it is cast to IPersistFile and saved below.
                Dim Shortcut As IShellLink = DirectCast(Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("00021401-0000-0000-C000-000000000046"))),
                                                        IShellLink)

                Shortcut.SetDescription("TelviZa DMM Tool")
                Shortcut.SetIconLocation(AssemblyLocation, 0)
                Shortcut.SetPath(AssemblyLocation)
                Shortcut.SetArguments(txtArguments.Text)
                Shortcut.SetWorkingDirectory(Path.GetDirectoryName(AssemblyLocation))

                CType(Shortcut, IPersistFile).Save(D.FileName, True)

                Return True
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Index 0 makes the connection list editable and starts a discovery search whose replies are
    ''' appended later by AddADEntry. No item is selected then, so the user may type a host.
    ''' Otherwise the type whose name equals the shown text, with spaces turned back into
    ''' underscores, is found. A throwaway instance is built through its public constructor taking a
    ''' Byte array, given an empty array, so that its Type and Connection values can be read.
    ''' </summary>
    Private Sub cboDevice_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDevice.SelectedIndexChanged
        cboConnect.Items.Clear()

        If cboDevice.SelectedIndex = 0 Then
            cboConnect.DropDownStyle = ComboBoxStyle.DropDown
            AD.PerformSearch(New Byte() {})
        Else
            cboConnect.DropDownStyle = ComboBoxStyle.DropDownList
            ' In this branch index 0 is always the no-connection entry, which
            ' cboConnect_SelectedIndexChanged treats as "no server allowed".
            cboConnect.Items.Add(App.L("ShortcutDialog.DontConnect"))

            For Each T As Type In Assembly.GetExecutingAssembly().GetTypes()
                If (T.BaseType Is GetType(Device) OrElse T.BaseType Is GetType(TelviZa_3440_BT3)) AndAlso (T.Name = DirectCast(cboDevice.SelectedItem, String).Replace(" "c, "_"c)) Then
                    Dim D As Device = CType(T.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.CreateInstance, Nothing, CallingConventions.Any, New Type() {GetType(Byte())}, Nothing).Invoke(New Object() {New Byte() {}}), Device)

                    ' A simulator device gets only the no-connection entry.
                    If D.Type <> DeviceType.Simulator Then

                        ' Connection is a set of flags, so one device can contribute serial ports,
                        ' a USB HID entry and a LAN entry together; a TCP or UDP flag also makes
                        ' the list editable so the LanSettings text can be changed.
                        If (D.Connection And ConnectionType.Serial) <> 0 Then
                            For Each S As String In TelviZa.Connection.Serial.ComPorts(False)
                                cboConnect.Items.Add(S)
                            Next S
                        End If

                        If (D.Connection And ConnectionType.UsbHid) <> 0 Then
                            cboConnect.Items.Add("USB HID")
                        End If

                        If (D.Connection And ConnectionType.TcpNetwork) <> 0 Then
                            cboConnect.DropDownStyle = ComboBoxStyle.DropDown
                            cboConnect.Items.Add(D.LanSettings)
                        End If

                        If (D.Connection And ConnectionType.UdpNetwork) <> 0 Then
                            cboConnect.DropDownStyle = ComboBoxStyle.DropDown
                            cboConnect.Items.Add(D.LanSettings)
                        End If
                    End If
                End If
            Next T
            ' Raises cboConnect_SelectedIndexChanged, which unchecks and disables the server
            ' option for the no-connection entry.
            cboConnect.SelectedIndex = 0
        End If

        UpdateArgument()
    End Sub

    Private Sub cboConnect_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboConnect.SelectedIndexChanged
        ' Index 0 clears and disables the server option; any other index only re-enables the
        ' checkbox and leaves its checked state as it was.
        If cboConnect.SelectedIndex = 0 Then
            chkServer.Checked = False
            chkServer.Enabled = False
        Else
            chkServer.Enabled = True
        End If

        UpdateArgument()
    End Sub

    ''' <summary>
    ''' Typing into an editable list does not change SelectedIndex, so these events keep the
    ''' arguments current while the user edits.
    ''' </summary>
    Private Sub cboConnect_SelectedValueChanged_TextChanged(sender As Object, e As EventArgs) Handles cboConnect.SelectedValueChanged, cboConnect.TextChanged
        UpdateArgument()
    End Sub

    Private Sub chkServer_CheckedChanged(sender As Object, e As EventArgs) Handles chkServer.CheckedChanged
        cboServer.Enabled = chkServer.Checked
        UpdateArgument()
    End Sub

    Private Sub cboServer_TextChanged(sender As Object, e As EventArgs) Handles cboServer.TextChanged
        UpdateArgument()
    End Sub

    Private Sub UpdateArgument()
        Dim S As String = ""

        If cboDevice.SelectedIndex = 0 Then

            Dim remote As String = cboConnect.Text
            ' A discovered entry, "Name (IP:Port) - Info", passes its IP:Port as the remote; of a
            ' typed host only the text before the first space is passed.
            If remote.Contains(") - ") Then
                remote = remote.Remove(remote.IndexOf(") - "))
                remote = remote.Substring(remote.LastIndexOf(" (") + 2)
            ElseIf remote.Contains(" ") Then
                remote = remote.Substring(0, remote.IndexOf(" "c))
            End If

            S &= "/netclient " & remote
            ' The network branch always asks to connect, whatever was typed.
            S &= " /connect "

        Else
            S &= "/device " & cboDevice.SelectedItem.ToString().Replace(" "c, "_"c) & " "

            If cboConnect.Text = "USB HID" Then
                S &= "/connect "
            End If

            ' Only the text before the first space is passed, so "COM3 (USB Serial)" becomes
            ' "COM3".
            If cboConnect.Text.StartsWith("COM") Then
                Dim port As String = cboConnect.Text
                If port.Contains(" ") Then
                    port = port.Substring(0, port.IndexOf(" "c)).Trim()
                End If
                S &= "/comport " & port & " /connect "
            End If

            If cboConnect.Text.StartsWith("TCP://") OrElse cboConnect.Text.StartsWith("UDP://") Then
                S &= "/netconnect " & cboConnect.Text.Trim() & " /connect "
            End If
        End If

        If chkServer.Checked Then
            S &= "/netserver " & cboServer.Text
        End If

        ' Each fragment ends with a space, and Trim removes the last one.
        txtArguments.Text = S.Trim
    End Sub

#Region "Auto Discovery"

    ''' <summary>
    ''' Listens with the same port number offered for the server; disposed in Me_FormClosing when
    ''' the dialog closes.
    ''' </summary>
    Private WithEvents AD As New TelviZa.Network.AutoDiscovery(3775)

    Private Sub Me_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        AD.Dispose()
    End Sub

    Private Delegate Sub AddADEntryDelegate(ByVal Label As String)
    ''' <summary>
    ''' Payload layout: an Int32 port, then two length-prefixed ASCII strings. A short or
    ''' malformed payload is ignored.
    ''' </summary>
    Private Sub AD_ResponseReceived(ByVal sender As Object, ByVal e As TelviZa.Network.ResponseEventArgs) Handles AD.ResponseReceived
        Dim Port As Integer
        Dim Name As String
        Dim Info As String
        Using MS As New MemoryStream()
            MS.Write(e.Data, 0, e.Data.Length)
            MS.Position = 0

            ' ReadString expects a length prefix in the BinaryReader format before each string's
            ' ASCII bytes.
            Using BR As New BinaryReader(MS, Encoding.ASCII)
                Try
                    Port = BR.ReadInt32()
                    Name = BR.ReadString()
                    Info = BR.ReadString()
                Catch ex As Exception When TypeOf ex Is EndOfStreamException OrElse TypeOf ex Is FormatException
                    Return
                End Try
            End Using
        End Using

        Dim Label As String = Name & " (" & e.Source.Address.ToString() & ":" & Port.ToString(App.ICul) & ") - " & Info
        ' Responses can be raised off the UI thread, and combo box items may only be changed on
        ' the thread that created the control.
        If Me.InvokeRequired Then
            Me.Invoke(New AddADEntryDelegate(AddressOf AddADEntry), Label)
        Else
            AddADEntry(Label)
        End If
    End Sub

    ''' <summary>
    ''' Entries pile up until the next device change clears the list, so a host that answers twice
    ''' is listed twice.
    ''' </summary>
    Private Sub AddADEntry(ByVal Label As String)
        cboConnect.Items.Add(Label)
    End Sub

#End Region

End Class
End Namespace
