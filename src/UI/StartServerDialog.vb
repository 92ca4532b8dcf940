Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace UI
''' <summary>
''' Lets the user choose the bind address and port for the data server, and lists this machine's
''' IPv4 addresses.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class StartServerDialog : Inherits DialogBase

    Private lblInterfaceText As Label
    ''' <summary>
    ''' Holds the any-interface entry at index 0, then one entry per IPv4 address found in Me_Load;
    ''' IFaceIP reads the address back out of the selected entry.
    ''' </summary>
    Private cbInterface As ComboBox

    Private lblPortText As Label
    ''' <summary>
    ''' Declared WithEvents so that nudPort_GotFocus can handle its GotFocus event.
    ''' </summary>
    Private WithEvents nudPort As NumericUpDown

    Private grpIPs As GroupBox
    Private WithEvents lvIPs As ListView

    Friend Sub New()
        MyBase.New()

        Image = Helper.GetImage("Start_Server_128.png")
        Text = App.L("StartServerDialog.Title")
        Help = App.L("StartServerDialog.Message")

        OkText = App.L("StartServerDialog.StartServer")
        OkOnly = True

        lblInterfaceText = New Label
        cbInterface = New ComboBox

        lblPortText = New Label
        nudPort = New NumericUpDown

        grpIPs = New GroupBox
        lvIPs = New ListView

        ' lvIPs is not added here but to grpIPs further down, so its bounds are relative to the
        ' group box's client area.
        Controls.AddRange(New Control() {lblInterfaceText, cbInterface, lblPortText, nudPort, grpIPs})

        lblInterfaceText.AutoSize = True
        lblInterfaceText.Location = New Point(Helper.OPadX, Helper.OPadY + 2)
        lblInterfaceText.Text = App.L("StartServerDialog.Interface")

        ' The input column starts at 140 * MulX, and every size is scaled by Helper.MulX and MulY
        ' so the layout follows the display scaling.
        cbInterface.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        cbInterface.DropDownStyle = ComboBoxStyle.DropDownList
        'cbInterface - added in Me_Load

        lblPortText.AutoSize = True
        ' Each row sits IPadY below the control above it, and the extra 2 pixels bring the label
        ' text in line with the input's text.
        lblPortText.Location = New Point(Helper.OPadX, cbInterface.Bottom + Helper.IPadY + 2)
        lblPortText.Text = App.L("StartServerDialog.Port")

        nudPort.Bounds = New Rectangle(cbInterface.Left, _
                                       cbInterface.Bottom + Helper.IPadY, _
                                       cbInterface.Width, _
                                       cbInterface.Height)
        ' Limits the port to 1..65535.
        nudPort.Maximum = UInt16.MaxValue
        ' Maximum is raised above NumericUpDown's default of 100 so that Me_Load can later set the
        ' value 3775.
        nudPort.Minimum = 1

        grpIPs.Bounds = New Rectangle(Helper.OPadX, _
                                      nudPort.Bottom + Helper.IPadY, _
                                      nudPort.Right - Helper.OPadX, _
                                      100)
        grpIPs.Text = String.Format(App.ICul, App.L("StartServerDialog.YourIPs"), Environment.MachineName)
        lvIPs.View = View.List
        ' These bounds are computed from grpIPs.ClientRectangle, so grpIPs must be sized first.
        ' The 20 * MulY top offset leaves room for the group caption.
        lvIPs.Bounds = Rectangle.FromLTRB(Helper.IPadX, _
                                          CInt(20 * Helper.MulY), _
                                          grpIPs.ClientRectangle.Width - Helper.IPadX, _
                                          grpIPs.ClientRectangle.Height - Helper.IPadY)
        lvIPs.MultiSelect = False
        lvIPs.Sorting = SortOrder.Descending

        grpIPs.Controls.Add(lvIPs)

        ApplyLayout()
    End Sub

    Private Sub Me_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Clearing first ensures the any-interface entry lands at index 0, which is the index
        ' selected at the end of this method.
        cbInterface.Items.Clear()
        ' Entries are the address, four spaces, then a name. IFaceIP cuts at the first space, so
        ' the address part must contain none.
        cbInterface.Items.Add("0.0.0.0" & "    " & App.L("StartServerDialog.AnyInterface"))
        ' Loopback, tunnel, down and address-less interfaces are skipped. An interface with only
        ' IPv6 addresses passes this test but adds nothing below.
        For Each [Interface] As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If [Interface].NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso
                    [Interface].NetworkInterfaceType <> NetworkInterfaceType.Tunnel AndAlso
                    [Interface].OperationalStatus = OperationalStatus.Up AndAlso
                    [Interface].GetIPProperties().UnicastAddresses.Count > 0 Then
                For Each Address As UnicastIPAddressInformation In [Interface].GetIPProperties().UnicastAddresses
                    ' Only IPv4 addresses are offered, both in the combo box and in the list.
                    If Address.Address.AddressFamily = AddressFamily.InterNetwork Then
                        cbInterface.Items.Add(Address.Address.ToString() & "    " & [Interface].Name)

                        ' Addresses starting with 192.168. are shown in bold.
                        If Address.Address.ToString().StartsWith("192.168.") Then
                            lvIPs.Items.Add(Address.Address.ToString()).Font = Helper.BoldFont
                        Else
                            lvIPs.Items.Add(Address.Address.ToString())
                        End If
                    End If
                Next Address
            End If
        Next [Interface]
        ' The default is the any-interface entry.
        cbInterface.SelectedIndex = 0

        ' 3775 matches the default port in the shortcut dialog and auto discovery.
        nudPort.Value = 3775
    End Sub

    Private Sub nudPort_GotFocus(sender As Object, e As EventArgs) Handles nudPort.GotFocus
        ' Selects the whole number so that typing replaces it.
        nudPort.Select(0, nudPort.Value.ToString(App.ICul).Length)
    End Sub

    Friend ReadOnly Property IFaceIP As String
        Get
            Dim Entry As String = cbInterface.SelectedItem.ToString()
            Return Entry.Substring(0, Entry.IndexOf(" ", StringComparison.Ordinal))
        End Get
    End Property

    ''' <summary>
    ''' Converts the Decimal value to an integer. The 1..65535 range always fits in Int32.
    ''' </summary>
    Friend ReadOnly Property Port As Integer
        Get
            Return Convert.ToInt32(nudPort.Value)
        End Get
    End Property
End Class
End Namespace
