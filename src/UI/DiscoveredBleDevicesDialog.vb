' Shows the devices from a list it shares by reference with MainForm, and redraws whenever
' MainForm raises BleDeviceListUpdated, first moving that work onto the UI thread when needed.
' UpdateListView only appends rows whose address, compared case-insensitively, is not yet shown.
' Connect, or a double-click on the single selected row, stores the matching list entry for
' SelectedDevice and sets DialogResult to OK. Rescan empties the rows and raises
' RequestRescanForBleDevices so the owner can restart discovery. Set as default writes the
' selected address to the settings, and both Connect and Set as default follow the selection.
Namespace UI

    <System.Runtime.InteropServices.ComVisible(False)>
    Friend NotInheritable Class DiscoveredBleDevicesDialog
        Inherits DialogBase

        ''' <summary>
        ''' Fixes the visible list height: 5 rows of 25 pixels make the panel 125 pixels tall.
        ''' </summary>
        Private Const MaxShownItemCount As Integer = 5
        Private Const lvItemHeight As Integer = 25

        Private WithEvents _Parent As MainForm
        ''' <summary>
        ''' The caller's own list, read on every update and on each lookup; the dialog never changes
        ''' it.
        ''' </summary>
        Private Devices As List(Of DiscoveredDeviceDescription)
        ''' <summary>
        ''' Keeps its default value until OnOk finds the entry whose address matches the selected
        ''' row.
        ''' </summary>
        Private ChosenDevice As DiscoveredDeviceDescription
        ''' <summary>
        ''' Lets the first UpdateListView clear the rows once; later updates only append.
        ''' </summary>
        Private FirstUpdate As Boolean = True

        Public Event RequestRescanForBleDevices(ByVal sender As Object, ByVal args As EventArgs)

        Private WithEvents lV As New ListView
        Private listViewPanel As New Panel
        Private WithEvents btnSetDefault As New Button
        Private WithEvents btnRescan As New Button

#Region "Overriding Events and Overriding Functions for Custom user interaction"

        ''' <summary>
        ''' Also handles a double-click in the list, so double-clicking a row accepts it just as
        ''' Connect does.
        ''' </summary>
        Protected Overrides Sub OnOk() Handles lV.MouseDoubleClick
            'Will be triggered in base class, if OK clicked.

            ' if selected item is valid, set this as return value (chosen device). 
            ' Event handler in MainForm will handle the rest by closing the form
            If SelectedListViewItemsAreValid() Then
                Dim addr As String = lV.SelectedItems(0).SubItems(2).Text
                For Each current In Devices
                    ' This match is case-sensitive, unlike the ones in UpdateListView and the
                    ' default button; if nothing matches, ChosenDevice keeps its earlier value
                    ' while the result is still OK.
                    If current.Address = addr Then
                        ChosenDevice = current
                        Exit For
                    End If
                Next
                DialogResult = DialogResult.OK

                MyBase.OnOk()
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            ' When called off the UI thread, Dispose runs again on it through Invoke, always with
            ' True, and the original call then returns without disposing anything itself.
            If Me.InvokeRequired() Then
                Invoke(New DisposeDelegate(AddressOf Dispose), True)
                Exit Sub
            End If

            MyBase.Dispose(disposing)

        End Sub

#End Region '----------------------------------------

#Region "Initialization"

        Friend Sub New(ByRef Parent As MainForm, ByRef DeviceList As List(Of DiscoveredDeviceDescription))
            _Parent = Parent
            Devices = DeviceList
            AddHandler _Parent.BleDeviceListUpdated, AddressOf OnDeviceAddedToList

            ' The dialog is disposed as soon as MainForm starts closing, even if the dialog is
            ' still shown.
            AddHandler _Parent.FormClosing, Sub() MyBase.Dispose()

            InitializeGUIComponents()

            ApplyLayout()
        End Sub

        Private Sub InitializeGUIComponents()
            MyBase.Image = GetImage("Discover_128.png")
            Me.Text = App.L("DiscoveredBleDevicesDialog.Title")
            MyBase.Help = App.L("DiscoveredBleDevicesDialog.Message")
            MyBase.OkText = App.L("DiscoveredBleDevicesDialog.ConnectButton")
            MyBase.OkEnabled = False

            Controls.AddRange(New Control() {listViewPanel, btnSetDefault, btnRescan})
            listViewPanel.Controls.Add(lV)

            ' Order matters: the Rescan button is placed below the panel, and the Set as default
            ' button copies the Rescan button's top and size.
            InitializeListViewPanel()
            InitializeListView()
            InitializeRescanButton()
            InitializeSetDefaultButton()
        End Sub

        Private Sub InitializeListViewPanel()
            listViewPanel.BorderStyle = BorderStyle.FixedSingle
            listViewPanel.Visible = True
            listViewPanel.Enabled = True
            ' With Width 400 and OPadX 10 the panel is 390 wide and 125 high.
            listViewPanel.Bounds = New Rectangle(OPadX, OPadY, Width - OPadX, MaxShownItemCount * lvItemHeight)
        End Sub

        Private Sub InitializeListView()
            lV.Columns.Add("#")
            lV.Columns.Add(App.L("DiscoveredBleDevicesDialog.Columns.Name"))
            lV.Columns.Add(App.L("DiscoveredBleDevicesDialog.Columns.Address"))

            lV.Columns(0).Width = -1
            lV.Columns(1).Width = -1
            lV.Columns(2).Width = -1

            lV.HeaderStyle = ColumnHeaderStyle.Nonclickable
            lV.Dock = DockStyle.Fill
            lV.FullRowSelect = True
            lV.GridLines = False
            lV.Enabled = True
            lV.HideSelection = False
            lV.Alignment = ListViewAlignment.Default
            ' Ascending sorting compares the first column as text, so number 10 is listed before
            ' 2.
            lV.Sorting = SortOrder.Ascending
            lV.MultiSelect = False
            lV.View = View.Details
            lV.ShowItemToolTips = False
            lV.BorderStyle = BorderStyle.None
            ' This later assignment wins, so grid lines are shown.
            lV.GridLines = True
            ' With Dock set to Fill, the panel's layout overrides these bounds.
            lV.Bounds = New Rectangle(OPadX, OPadY, Width, MaxShownItemCount * lvItemHeight)
        End Sub

        Private Sub InitializeRescanButton()
            btnRescan.Enabled = True
            btnRescan.Visible = True
            btnRescan.Text = App.L("DiscoveredBleDevicesDialog.RescanButton")
            btnRescan.UseVisualStyleBackColor = True
            btnRescan.Font = Me.Font
            ' Right half of the dialog. For example, Width 400 and OPadX 10 give x 210 and width
            ' 200. CType rounds half to even, so a Width of 301 gives 150. The height is that of
            ' the dialog's own buttons: Mono draws no text in a button 20 pixels high.
            btnRescan.Bounds = New Rectangle(CType(Width / 2 + OPadX, Integer), listViewPanel.Bottom + IPadY, CType(Width / 2, Integer), CInt(24 * MulY))
        End Sub

        Private Sub InitializeSetDefaultButton()
            ' Starts disabled; OnSelection_Changed turns it on for a selected device that is not
            ' already the default.
            btnSetDefault.Enabled = False
            btnSetDefault.Visible = True
            btnSetDefault.Text = App.L("DiscoveredBleDevicesDialog.SetAsDefault")
            btnSetDefault.UseVisualStyleBackColor = True
            btnSetDefault.Font = Me.Font
            btnSetDefault.Location = New Point(OPadX, btnRescan.Top)
            btnSetDefault.Size = btnRescan.Size
        End Sub

#End Region '--------------------------------------------------

#Region "Events"
        Public Sub OnSelection_Changed(ByVal sender As Object, ByVal e As ListViewItemSelectionChangedEventArgs) Handles lV.ItemSelectionChanged

            If SelectedListViewItemsAreValid() Then
                OkEnabled = True

                Dim addr As String = lV.SelectedItems(0).SubItems(2).Text
                ' The comparison ignores case, so a stored default of AB12 also disables the
                ' button for a row showing ab12.
                btnSetDefault.Enabled = Not (addr.ToLower() = TelviZa.Core.Settings.DefaultBleAddress.ToLower())
            Else
                OkEnabled = False
                btnSetDefault.Enabled = False
            End If

        End Sub

        Private Sub OnDeviceAddedToList(ByVal sender As Object, ByVal args As EventArgs)

            If Me.InvokeRequired() Then
                ' Invoke blocks until the handler has run on the UI thread; the sender and
                ' arguments are replaced, since the handler ignores them.
                Invoke(New OnDeviceAddedToListDelegate(AddressOf OnDeviceAddedToList), Me, EventArgs.Empty)
                Exit Sub
            End If

            If Not (lV Is Nothing) Then
                UpdateListView()
            End If
        End Sub

        Private Sub UpdateListView()

            If FirstUpdate Then
                lV.Items.Clear()
            End If
            FirstUpdate = False

            lV.BeginUpdate()
            SyncLock lV
                ' add any new device, that was not already added to the list
                For Each discoveredDevice In Devices
                    Dim alreadyInList As Boolean = False
                    For i As Integer = 0 To lV.Items.Count - 1
                        ' Each device is checked against every row, so a device already shown is
                        ' never added twice, whatever the letter case of its address.
                        If (lV.Items(i).SubItems(2).Text.ToLower() = discoveredDevice.Address.ToLower()) Then
                            alreadyInList = True
                            Exit For
                        End If
                    Next

                    If Not alreadyInList Then
                        ' Columns follow the header order of number, name and address; OnOk and
                        ' the selection handler read the address from the third.
                        lV.Items.Add(New ListViewItem(New String() {discoveredDevice.Number.ToString() _
                        , discoveredDevice.Name _
                        , discoveredDevice.Address}))
                    End If
                Next

            End SyncLock
            ' Widths of -1 set before the first row leave the columns too narrow for their text.
            lV.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
            lV.EndUpdate()
            lV.Refresh()
        End Sub

        Private Sub OnRescan_Clicked() Handles btnRescan.Click
            ' Only the rows are cleared; the shared list stays as it is, so the next update adds
            ' back every device still in it.
            lV.Items.Clear()
            RaiseEvent RequestRescanForBleDevices(Me, EventArgs.Empty)
        End Sub

        Private Sub OnSetAsStandardButton_Clicked() Handles btnSetDefault.Click
            ' IsValid below decides whether the matched entry, or this fresh one if nothing
            ' matched, is written to the settings.
            Dim selectedDevice As DiscoveredDeviceDescription = New DiscoveredDeviceDescription

            If SelectedListViewItemsAreValid() Then
                Dim addr As String = lV.SelectedItems(0).SubItems(2).Text

                For Each current In Devices
                    If current.Address.ToLower() = addr.ToLower() Then
                        selectedDevice = current
                        Exit For
                    End If
                Next

                If selectedDevice.IsValid() Then
                    TelviZa.Core.Settings.DefaultBleAddress = selectedDevice.Address
                    TelviZa.Core.Settings.UseDefaultBleAddress = TriState.True
                End If
                ' Reruns the selection handler, which ignores its arguments, so Set as default is
                ' disabled now that the row is the default.
                OnSelection_Changed(Me, New ListViewItemSelectionChangedEventArgs(lV.SelectedItems(0), 5, True))
            End If
        End Sub

#End Region '----------------------------------------------

#Region "Functions and Properties"

        Private Function SelectedListViewItemsAreValid() As Boolean
            ' Means exactly one selected row; with MultiSelect off, this is any selection at all.
            Return (lV.SelectedItems.Count = 1)
        End Function

        ''' <summary>
        ''' Delegate types for the Invoke calls that move work onto the UI thread.
        ''' </summary>
        Private Delegate Sub OnDeviceAddedToListDelegate(ByVal sender As Object, ByVal args As EventArgs)
        Private Delegate Sub DisposeDelegate(ByVal disposing As Boolean)

        Friend ReadOnly Property SelectedDevice() As DiscoveredDeviceDescription
            Get
                Return ChosenDevice
            End Get
        End Property

#End Region '------------------------------------------------

    End Class

End Namespace 'TelviZa.UI
