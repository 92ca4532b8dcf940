' Lets the user pick a device model from every type in the running assembly that derives from
' Device, and shows the picture, driver and manual for the choice. The constructor finds those
' types by reflection and creates a throwaway instance of each to read its category, chipset and
' connection. Each one is listed by type name, with underscores shown as spaces. The selection
' handler, the Device property and ParseDevice all map the displayed text back to a type under
' RootNameSpace.Devices and construct a fresh instance, so list text and class names must stay in
' step.
Option Strict On
Option Explicit On
Option Infer Off

Imports TelviZa.Devices
Imports TelviZa.Core

Imports System.IO

Namespace UI
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend NotInheritable Class DeviceDialog

    Friend Sub New()
        Image = GetImage("Select_128.png")
        Text = App.L("DeviceDialog.Title")
        Help = App.L("DeviceDialog.Message")

        Controls.AddRange(New Control() {lvSelector, pbImage, btnSetAsDefault, btnInstallDriver, btnManual})

        lvSelector.Bounds = New Rectangle(OPadX, OPadY, CInt(200 * MulX), CInt(200 * MulY))
        lvSelector.Columns.Add("dummy", lvSelector.ClientSize.Width - 25)
        ' Group keys must equal DeviceType member names, because items are placed below with
        ' Groups(instance.Type.ToString).
        lvSelector.Groups.Add("Simulator", "(Debug only)")
        lvSelector.Groups.Add("HandDMM", App.L("DeviceDialog.HandDMM"))
        lvSelector.Groups.Add("TableDMM", App.L("DeviceDialog.TableDMM"))
        lvSelector.Groups.Add("Clamp", App.L("DeviceDialog.Clamp"))
        lvSelector.Groups.Add("Environment", App.L("DeviceDialog.Environment"))
        lvSelector.HeaderStyle = ColumnHeaderStyle.None
        lvSelector.HideSelection = False
        lvSelector.MultiSelect = False
        lvSelector.Sorting = SortOrder.Ascending
        lvSelector.View = View.Details
        lvSelector.ShowItemToolTips = True

        pbImage.BorderStyle = BorderStyle.FixedSingle
        pbImage.Bounds = New Rectangle(lvSelector.Right + IPadX, OPadY, CInt(130 * MulX), lvSelector.Height)
        pbImage.SizeMode = PictureBoxSizeMode.Zoom

        btnSetAsDefault.Text = App.L("DeviceDialog.SetAsDefault")
        btnSetAsDefault.Bounds = New Rectangle(OPadX, pbImage.Bottom + IPadY, pbImage.Right - OPadX, CInt(21 * MulY))
        btnSetAsDefault.BackColor = SystemColors.ButtonFace
        btnSetAsDefault.UseVisualStyleBackColor = True

        ' The first text comes from App.SelectedDevice; the selection handler replaces it once an
        ' item is chosen.
        btnInstallDriver.Text = String.Format(App.L("DeviceDialog.InstallDriver"), App.SelectedDevice.Model)
        btnInstallDriver.Bounds = New Rectangle(OPadX, btnSetAsDefault.Bottom + IPadY, pbImage.Right - OPadX, CInt(21 * MulY))
        btnInstallDriver.Enabled = False
        btnInstallDriver.BackColor = SystemColors.ButtonFace
        btnInstallDriver.UseVisualStyleBackColor = True

        btnManual.Text = String.Format(App.L("DeviceDialog.Manual"), App.SelectedDevice.Model)
        btnManual.Bounds = New Rectangle(OPadX, btnInstallDriver.Bottom + IPadY, pbImage.Right - OPadX, CInt(21 * MulY))
        btnManual.Enabled = False
        btnManual.BackColor = SystemColors.ButtonFace
        btnManual.UseVisualStyleBackColor = True

        ' Every type in this assembly is checked, in any namespace; only those with Device
        ' somewhere in their base chain pass.
        For Each d As Type In System.Reflection.Assembly.GetExecutingAssembly.GetTypes
            If CheckForDevice(d) Then
                ' Each candidate needs a public constructor taking a Byte array, called here with
                ' an empty array only to read Type, Chipset and Connection. Without such a
                ' constructor, GetConstructor gives Nothing and the Invoke call throws out of New.
                Dim instance As Device = CType(d.GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance, _
                                                                Nothing, Reflection.CallingConventions.Any, New Type() {GetType(Byte())}, Nothing).Invoke(New Object() {New Byte() {}}), Device)

                Select Case instance.Type
                    Case DeviceType.Simulator
                        'Special Case for Simulator
                        lvSelector.Items.Add(d.Name.Replace("_"c, " "c))

                    Case Else
                        ' A type named "Foo_Bar" is shown as "Foo Bar"; every later lookup
                        ' reverses this replacement.
                        Dim item As ListViewItem = lvSelector.Items.Add(d.Name.Replace("_"c, " "c))
                        item.Group = lvSelector.Groups(instance.Type.ToString)
                        item.ToolTipText = String.Format(ICul, App.L("DeviceDialog.DeviceInfo"), instance.Chipset, GetLocalizedConnection(instance.Connection))
                End Select
            End If
        Next
        ' After the ascending sort, index 0 is the alphabetically first name. Selecting it raises
        ' SelectedIndexChanged, which fills in the image and the buttons.
        lvSelector.SelectedIndices.Add(0)

        ApplyLayout()
    End Sub

    Private Sub lvSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvSelector.SelectedIndexChanged
        ' OK is enabled only while something is selected, so the Device setter's first step of
        ' clearing the selection disables it.
        OkEnabled = lvSelector.SelectedIndices.Count > 0

        ' The old bitmap is disposed before a new one takes its place, so switching items does not
        ' keep every picture alive.
        If pbImage.Image IsNot Nothing Then
            pbImage.Image.Dispose()
            pbImage.Image = Nothing
        End If

        If lvSelector.SelectedIndices.Count = 1 Then
            Dim DeviceName As String = lvSelector.SelectedItems(0).Text
            ' Pictures are embedded resources named after the type; for "Foo Bar" the name is
            ' RootNameSpace & ".Foo_Bar.jpg".
            Dim ResourceString As String = App.RootNameSpace & "." & DeviceName.Replace(" "c, "_"c) & ".jpg"
            Dim bmp As Bitmap = Nothing

            ' Any failure here, including the thrown missing-resource exception, is swallowed and
            ' leads to the fallback image. A missing fallback image is not caught. A bitmap reads
            ' its stream for as long as it lives, so the resource streams are left open.
            Try
                Dim s As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(ResourceString)
                If s Is Nothing Then
                    Throw New DeveloperOutOfCoffeeException("?! Can't locate my own contents...")
                End If

                bmp = New Bitmap(s)
                ' A device photo is stretched to fill the box, while the fallback below is centred
                ' at its own size.
                pbImage.SizeMode = PictureBoxSizeMode.StretchImage
            Catch
            End Try
            If bmp Is Nothing Then
                Dim s As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(App.RootNameSpace & ".FallbackImage.png")
                If s Is Nothing Then
                    Throw New DeveloperOutOfCoffeeException("?! Can't locate my own contents...")
                End If

                bmp = New Bitmap(s)
                pbImage.SizeMode = PictureBoxSizeMode.CenterImage
            End If
            pbImage.Image = bmp

            btnInstallDriver.Enabled = False
            ' Reading Device builds a new instance from the selected text, and ApplyInfo runs on
            ' it before Driver and Model are read.
            Dim myDevice As Device = Device
            myDevice.ApplyInfo()
            If myDevice.Driver IsNot Nothing Then
                'Only show if we actually found the file.
                If Directory.Exists(IO.Path.Combine(Environment.CurrentDirectory, myDevice.Driver)) Then btnInstallDriver.Enabled = True
                If File.Exists(IO.Path.Combine(Environment.CurrentDirectory, myDevice.Driver)) Then btnInstallDriver.Enabled = True

                btnInstallDriver.Text = String.Format(App.L("DeviceDialog.InstallDriver"), myDevice.Model)
            Else
                btnInstallDriver.Text = String.Format(App.L("DeviceDialog.InstallNoDriver"), myDevice.Model)
            End If

            ' The manual button ends enabled only when a Manual folder under the current directory
            ' holds a PDF named exactly after the type, such as Manual\Foo_Bar.pdf.
            btnManual.Enabled = True
            If Not Directory.Exists(IO.Path.Combine(Environment.CurrentDirectory, "Manual")) Then
                btnManual.Enabled = False
            End If
            ' Reading Device here builds another instance, used only for its type name.
            If Not File.Exists(Path.Combine(IO.Path.Combine(Environment.CurrentDirectory, "Manual"), Device.GetType.Name & ".pdf")) Then
                btnManual.Enabled = False
            End If


            ' The caption switches between the manual and no-manual texts to match the button
            ' state.
            If btnManual.Enabled = True Then
                btnManual.Text = String.Format(App.L("DeviceDialog.Manual"), myDevice.Model)
            Else
                btnManual.Text = String.Format(App.L("DeviceDialog.NoManual"), myDevice.Model)
            End If
        End If
    End Sub

    Private Sub lVSelector_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvSelector.DoubleClick
        If lvSelector.SelectedIndices.Count = 1 Then
            ' Setting DialogResult closes the modal dialog with OK, the same as pressing the OK
            ' button.
            DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub pbImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbImage.Click
        Dim ProductLink As String = String.Empty
        If lvSelector.SelectedIndices.Count = 1 Then
            ' Product links are localized strings keyed "Links." plus the type name, e.g.
            ' "Links.Foo_Bar". An empty or Nothing result means the picture is not a link, and
            ' pbImage_MouseEnter repeats this lookup to choose the cursor and tooltip.
            ProductLink = App.L("Links." & lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c))
        End If

        If Not String.IsNullOrEmpty(ProductLink) Then
            Process.Start(ProductLink)
        End If
    End Sub

    Private Sub pbImage_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbImage.MouseEnter
        Dim ProductLink As String = String.Empty
        If lvSelector.SelectedIndices.Count = 1 Then
            ProductLink = App.L("Links." & lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c))
        End If

        If String.IsNullOrEmpty(ProductLink) Then
            pbImage.Cursor = Cursors.Default
            ToolTip.SetToolTip(pbImage, String.Empty)
        Else
            pbImage.Cursor = Cursors.Hand
            ToolTip.SetToolTip(pbImage, App.L("DeviceDialog.DetailsLink"))
        End If
    End Sub

    Private Sub btnSetAsDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSetAsDefault.Click
        If lvSelector.SelectedIndices.Count <> 1 Then Return
        ' The display text, with spaces, is stored; ParseDevice accepts that form because it turns
        ' spaces back into underscores.
        Settings.DefaultDevice = lvSelector.SelectedItems(0).Text
    End Sub

    Private Sub btnInstallDriver_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInstallDriver.Click
        If lvSelector.SelectedIndices.Count <> 1 Then Return
        Dim myDevice As Device = Device
        myDevice.ApplyInfo()

        ' Driver is read after ApplyInfo, as in the selection handler. Any failure to start the
        ' path is swallowed, leaving the dialog unchanged.
        Dim DriverPath As String = Path.Combine(Environment.CurrentDirectory, myDevice.Driver)
        Try
            Process.Start(DriverPath)
        Catch
        End Try
    End Sub

    Private Sub btnManual_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnManual.Click
        If lvSelector.SelectedIndices.Count <> 1 Then Return
        Dim ManualPath As String = Path.Combine(IO.Path.Combine(Environment.CurrentDirectory, "Manual"), Device.GetType.Name & ".pdf")

        Try
            Process.Start(ManualPath)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Joins the localized names of the set flags in UsbHid, Serial, UdpNetwork order. With UsbHid
    ''' and Serial set, s becomes "&lt;UsbHid&gt;, &lt;Serial&gt;, " and the last two characters are
    ''' cut off. If none of the three is set, the enum's own ToString is used, so there is still a
    ''' trailing ", " to trim.
    ''' </summary>
    Private Function GetLocalizedConnection(ByVal Connection As ConnectionType) As String
        Dim s As String = String.Empty

        If (Connection And ConnectionType.UsbHid) <> 0 Then
            s &= App.L("ConnectionType.UsbHid") & ", "
        End If
        If (Connection And ConnectionType.Serial) <> 0 Then
            s &= App.L("ConnectionType.Serial") & ", "
        End If
        If (Connection And ConnectionType.UdpNetwork) <> 0 Then
            s &= App.L("ConnectionType.UdpNetwork") & ", "
        End If
        If String.IsNullOrEmpty(s) Then
            s = Connection.ToString & ", "
        End If

        Return s.Substring(0, s.Length - 2)
    End Function

    ''' <summary>
    ''' Walks the base-type chain recursively. A class deriving from Device directly or through
    ''' intermediates returns True. Device itself and unrelated types reach Object, whose BaseType
    ''' is Nothing, and return False.
    ''' </summary>
    Private Function CheckForDevice(ByVal Type As Type) As Boolean
        If Type.BaseType Is Nothing Then
            Return False
        ElseIf Type.BaseType Is GetType(Device) Then
            Return True
        Else
            Return CheckForDevice(Type.BaseType)
        End If
    End Function

    Friend Property Device() As Device
        Get
            ' Needs exactly one selected item, since SelectedItems(0) throws when none is
            ' selected. Each read constructs a new instance, so state set on one result is not
            ' seen by the next.
            Return CType(Reflection.Assembly.GetExecutingAssembly.GetType(App.RootNameSpace & ".Devices." & lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c)).GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance, _
                                                                Nothing, Reflection.CallingConventions.Any, New Type() {GetType(Byte())}, Nothing).Invoke(New Object() {New Byte() {}}), Device)
        End Get
        Set(ByVal value As Device)
            ' The selection is cleared first. If no item matches the value's type name with
            ' underscores as spaces, nothing stays selected and the change handler disables OK.
            lvSelector.SelectedIndices.Clear()

            For n As Int32 = 0 To lvSelector.Items.Count - 1
                If lvSelector.Items(n).Text = value.GetType.Name.Replace("_", " ") Then
                    lvSelector.SelectedIndices.Add(n)
                    Exit For
                End If
            Next
        End Set
    End Property

    Friend Shared Function ParseDevice(ByVal DeviceName As String) As Device
        Try
            ' Any failure here is caught below: an unknown name giving a Nothing type, a missing
            ' constructor, or an exception thrown by the constructor.
            Return CType(Reflection.Assembly.GetExecutingAssembly.GetType(App.RootNameSpace & ".Devices." & DeviceName.Replace(" "c, "_"c)).GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance,
                             Nothing, Reflection.CallingConventions.Any, New Type() {GetType(Byte())}, Nothing).Invoke(New Object() {New Byte() {}}), Devices.Device)
        Catch ex As Exception
            MessageBox.Show("The specified device is not valid!" & vbNewLine & " Setting Simulator as Device.", "Invalid device!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The fallback is whatever device App.SelectedDevice currently holds.
            Return App.SelectedDevice
        End Try
    End Function
End Class
End Namespace
