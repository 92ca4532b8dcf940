' Settings dialog for a TelviZa_4075 meter, built on DialogBase. The constructor stacks label and
' field rows below the manufacturer row and scales sizes by Helper.MulX and Helper.MulY. Load
' fills the fields from App.SelectedDevice, and the IP and MAC TextChanged handlers validate those
' entries and enable OK through the shared IpValid and MacValid flags. OnOk writes back only
' values that differ from the device's current ones and disconnects when the IP or MAC changed.
' The clock button writes the local time to the device, optionally after waiting for the next full
' minute.
#Region " Imports "

Imports System.Net
Imports System.Runtime.InteropServices

Imports TelviZa.Devices

#End Region

Namespace UI

    <ComVisible(False)>
    Partial Friend NotInheritable Class P4075SettingsDialog : Inherits DialogBase

#Region " Properties "

        ''' <summary>
        ''' Both flags start True, so OK stays enabled until an edit makes a field invalid. Each
        ''' TextChanged handler recomputes only its own flag and then combines the two.
        ''' </summary>
        Private IpValid As Boolean = True
        Private MacValid As Boolean = True

#End Region

#Region " Constructor "

        Friend Sub New()

            Image = Helper.GetImage("Settings_128.png")
            Text = App.L.Item("Devices.TelviZa4075.Settings.Title")
            Help = App.L.Item("Devices.TelviZa4075.Settings.Message")
            Controls.AddRange({lblManufacturer, txtManufacturer,
                               lblModel, txtModel,
                               lblSerial, txtSerial,
                               lblVersion, txtVersion,
                               lblClock, txtClock, btnClock,
                               lblIP, txtIP,
                               lblMAC, txtMAC, lblDegree, cboDegree})

            lblManufacturer.AutoSize = True
            lblManufacturer.Text = App.L.Item("Devices.TelviZa4075.Settings.Manufacturer")
            lblManufacturer.Location = New Point(Helper.OPadX, Helper.OPadX + 2)
            ' The following rows take their left edge and height from txtManufacturer, and most
            ' also take its width, so changing this rectangle moves the whole field column.
            txtManufacturer.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
            txtManufacturer.ReadOnly = True

            lblModel.AutoSize = True
            lblModel.Text = App.L.Item("Devices.TelviZa4075.Settings.Model")
            lblModel.Location = New Point(lblManufacturer.Left, txtManufacturer.Bottom + Helper.IPadY)
            txtModel.Bounds = New Rectangle(txtManufacturer.Left, lblModel.Top, txtManufacturer.Width, txtManufacturer.Height)
            txtModel.ReadOnly = True

            lblSerial.AutoSize = True
            lblSerial.Text = App.L.Item("Devices.TelviZa4075.Settings.Serial")
            lblSerial.Location = New Point(lblManufacturer.Left, txtModel.Bottom + Helper.IPadY)
            txtSerial.Bounds = New Rectangle(txtManufacturer.Left, lblSerial.Top, txtManufacturer.Width, txtManufacturer.Height)
            txtSerial.ReadOnly = True

            lblVersion.AutoSize = True
            lblVersion.Text = App.L.Item("Devices.TelviZa4075.Settings.Version")
            lblVersion.Location = New Point(lblManufacturer.Left, txtSerial.Bottom + Helper.IPadY)
            txtVersion.Bounds = New Rectangle(txtManufacturer.Left, lblVersion.Top, txtManufacturer.Width, txtManufacturer.Height)
            txtVersion.ReadOnly = True

            lblClock.AutoSize = True
            lblClock.Text = App.L.Item("Devices.TelviZa4075.Settings.Clock")
            lblClock.Location = New Point(lblManufacturer.Left, txtVersion.Bottom + Helper.IPadY)
            ' The clock box is narrower so the button fits beside it: 120 scaled units, plus the
            ' gap, plus 90 units minus that same gap, ends at the same right edge as the 210-unit
            ' fields.
            txtClock.Bounds = New Rectangle(txtManufacturer.Left, lblClock.Top, CInt(120 * Helper.MulX), txtManufacturer.Height)
            txtClock.ReadOnly = True
            btnClock.Bounds = New Rectangle(txtClock.Right + Helper.IPadX, lblClock.Top, CInt(90 * Helper.MulX) - Helper.IPadX, txtManufacturer.Height)
            btnClock.Text = App.L.Item("Devices.TelviZa4075.Settings.SetClock")
            btnClock.BackColor = SystemColors.Control
            btnClock.UseVisualStyleBackColor = True

            lblIP.AutoSize = True
            lblIP.Text = App.L.Item("Devices.TelviZa4075.Settings.IP")
            lblIP.Location = New Point(lblManufacturer.Left, txtClock.Bottom + Helper.IPadY)
            txtIP.Bounds = New Rectangle(txtManufacturer.Left, lblIP.Top, txtManufacturer.Width, txtManufacturer.Height)

            lblMAC.AutoSize = True
            lblMAC.Text = App.L.Item("Devices.TelviZa4075.Settings.MAC")
            lblMAC.Location = New Point(lblManufacturer.Left, txtIP.Bottom + Helper.IPadY)
            txtMAC.Bounds = New Rectangle(txtManufacturer.Left, lblMAC.Top, txtManufacturer.Width, txtManufacturer.Height)

            lblDegree.AutoSize = True
            lblDegree.Text = App.L.Item("Devices.TelviZa4075.Settings.DegreeMode")
            lblDegree.Location = New Point(lblManufacturer.Left, txtMAC.Bottom + Helper.IPadY)
            cboDegree.Bounds = New Rectangle(txtManufacturer.Left, lblDegree.Top, txtManufacturer.Width, txtManufacturer.Height)
            ' The options come from one localized string split on CR and LF with empty entries
            ' removed. Index 0 must be Celsius and index 1 Fahrenheit, because Load and OnOk map
            ' the indices that way.
            cboDegree.Items.AddRange(App.L.Item("Devices.TelviZa4075.Settings.DegreeModes").Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
            cboDegree.DropDownStyle = ComboBoxStyle.DropDownList

            ApplyLayout()

        End Sub

#End Region

#Region " Private Methods "

        Private Sub P4075SettingsDialog_Load(sender As Object, e As EventArgs) Handles Me.Load

            ' DirectCast throws InvalidCastException if the selected device is not a
            ' TelviZa_4075.
            Dim Dmm As TelviZa_4075 = DirectCast(App.SelectedDevice, TelviZa_4075)
            ' DirectCast of Nothing yields Nothing, so this branch closes the dialog when no
            ' device is selected.
            If Dmm Is Nothing Then Me.Close() : Return
            Dim Id As TelviZa_4075.IdInfo = Dmm.ID

            ' Close is requested when any identification string is empty or the ID is flagged
            ' invalid. The handler then carries on filling the remaining fields.
            If String.IsNullOrEmpty(Id.Manufacturer) OrElse
               String.IsNullOrEmpty(Id.Model) OrElse
               String.IsNullOrEmpty(Id.Serial) OrElse
               String.IsNullOrEmpty(Id.Version) OrElse
               Not Id.Valid Then Me.Close()

            txtManufacturer.Text = Id.Manufacturer
            txtModel.Text = Id.Model
            txtSerial.Text = Id.Serial
            txtVersion.Text = Id.Version

            ' Setting these texts raises the TextChanged handlers, which derive IpValid, MacValid
            ' and OkEnabled from the device's current values.
            txtIP.Text = Dmm.IpAddress.ToString
            txtMAC.Text = Dmm.MacAddress
            txtClock.Text = Dmm.Time.ToString(App.L.Item("DateTimeFormat"), App.SCul)

            ' A unit other than these two leaves the combo box with no selection.
            Select Case Dmm.TemperatureUnit
                Case "°C"
                    cboDegree.SelectedIndex = 0
                Case "°F"
                    cboDegree.SelectedIndex = 1
            End Select

        End Sub

        Private Sub P4075SettingsDialog_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

            btnClock.Focus()

        End Sub

        Private Sub btnClock_Click(sender As Object, e As EventArgs) Handles btnClock.Click

            Dim Dmm As TelviZa_4075 = DirectCast(App.SelectedDevice, TelviZa_4075)

            ' Answering Yes aligns the write to a minute boundary. If the current second is 45,
            ' the sleep is (60 - 45) * 1000 = 15000 ms, so Date.Now is read just after the next
            ' full minute.
            If MsgBox(App.L.Item("Devices.TelviZa4075.Settings.AccurateSetTime"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                btnClock.Text = App.L.Item("Devices.TelviZa4075.Settings.SetClockWait")
                ' DoEvents lets the wait text paint before Sleep blocks the UI thread. The dialog
                ' then stays unresponsive for up to 60 seconds, the full wait when the current
                ' second is 0.
                Application.DoEvents()
                Threading.Thread.Sleep((60 - Date.Now.Second) * 1000)
                btnClock.Text = App.L.Item("Devices.TelviZa4075.Settings.SetClock")
            End If

            ' This runs whether or not the user chose to wait. On No, the current time is written
            ' immediately.
            Dmm.Time = Date.Now

            txtClock.Text = Dmm.Time.ToString(App.L.Item("DateTimeFormat"), App.SCul)

        End Sub

        Private Sub txtIP_TextChanged(sender As Object, e As EventArgs) Handles txtIP.TextChanged

            IpValid = False

            Dim Ip As IPAddress = Nothing

            ' The entry is valid only when App.IpTest finds a non-empty match, IPAddress.TryParse
            ' succeeds and the address is IPv4. An IPv6 address that parses still fails the last
            ' test.
            If (App.IpTest.Match(txtIP.Text).Length > 0) AndAlso
               (IPAddress.TryParse(txtIP.Text, Ip)) AndAlso (Ip.AddressFamily = Sockets.AddressFamily.InterNetwork) Then IpValid = True

            If IpValid Then txtIP.ForeColor = ForeColor Else txtIP.ForeColor = Color.Red
            OkEnabled = IpValid AndAlso MacValid

        End Sub

        Private Sub txtMAC_TextChanged(sender As Object, e As EventArgs) Handles txtMAC.TextChanged

            MacValid = False

            ' Validity rests only on App.MacTest finding a non-empty match somewhere in the text.
            If (App.MacTest.Match(txtMAC.Text).Length > 0) Then MacValid = True

            If MacValid Then txtMAC.ForeColor = ForeColor Else txtMAC.ForeColor = Color.Red
            OkEnabled = IpValid AndAlso MacValid

        End Sub

        Protected Overrides Sub OnOk()

            ' This is set when the MAC or IP changes. A change to the temperature unit alone
            ' leaves it False.
            Dim PhysicalConnectionChanged As Boolean
            Dim Dmm As TelviZa_4075 = DirectCast(App.SelectedDevice, TelviZa_4075)

            ' Old values are captured before any write, so every comparison uses the device's
            ' state from the moment OK was pressed.
            Dim OldMac As String = Dmm.MacAddress
            Dim OldIp As IPAddress = Dmm.IpAddress
            Dim OldUnit As String = Dmm.TemperatureUnit

            If txtMAC.Text <> OldMac Then
                Dmm.MacAddress = txtMAC.Text
                PhysicalConnectionChanged = True
            End If

            ' The comparison is textual against OldIp.ToString, so any difference in spelling
            ' counts as a change.
            If txtIP.Text <> OldIp.ToString Then
                Dmm.IpAddress = IPAddress.Parse(txtIP.Text)
                PhysicalConnectionChanged = True
            End If

            ' AndAlso binds tighter than OrElse, so this reads as (index 0 and the old unit is not
            ' °C) or (index 1 and the old unit is not °F). No selection (-1) writes nothing.
            If cboDegree.SelectedIndex = 0 AndAlso (OldUnit <> "°C") OrElse
                cboDegree.SelectedIndex = 1 AndAlso (OldUnit <> "°F") _
                Then
                Select Case cboDegree.SelectedIndex
                    Case 0
                        Dmm.TemperatureUnit = "°C"
                    Case 1
                        Dmm.TemperatureUnit = "°F"
                End Select
            End If
            ' Disconnect follows the writes, so the connection is dropped only after the device
            ' object holds the new address values.
            If PhysicalConnectionChanged Then App.Connection.Disconnect()

        End Sub

#End Region

    End Class

End Namespace
