' Lists discovered devices as name and MAC rows in a single-select dialog. Its only button,
' Connect, is enabled once a real row is chosen, and SelectedDevice then returns that row as a
' name/MAC pair. Rows arrive either all at once through UpdateList, which replaces every row, or
' one at a time through AddToList, which skips a MAC that is already listed. Both methods lock on
' the ListView itself.
Namespace UI

    <System.Runtime.InteropServices.ComVisible(False)>
    Friend NotInheritable Class DiscoverDialog
        Inherits DialogBase

        Private WithEvents Devices As New ListView

        Friend Sub New()

            Image = GetImage("Discover_128.png")
            Text = L("DiscoverDialog.Title")
            Help = L("DiscoverDialog.Message")
            OkOnly = True
            OkText = L("DiscoverDialog.Connect")
            OkEnabled = False

            Controls.Add(Devices)
            ' Sizes scale with MulX and MulY; with MulX 1.5 the list is 450 pixels wide and the
            ' name column 240.
            Devices.Bounds = New Rectangle(OPadX, OPadY, CInt(300F * MulX), CInt(100F * MulY))
            Devices.Columns.Add(L("DiscoverDialog.Name"), CInt(160F * MulX), HorizontalAlignment.Right)
            Devices.Columns.Add(L("DiscoverDialog.MacAddress"), CInt(110F * MulX), HorizontalAlignment.Right)
            Devices.FullRowSelect = True
            ' Placeholder row shown until the first device arrives. AddToList removes it, and the
            ' selection handler refuses to let it stay selected. Its MAC column is empty.
            Devices.Items.Add(L("DiscoverDialog.Scanning")).SubItems.Add("")
            Devices.MultiSelect = False
            Devices.View = View.Details

            Me.ApplyLayout()

        End Sub

        ''' <summary>
        ''' Rebuilds the list from the dictionary, with the key in the Name column and the value in
        ''' the MAC column; the placeholder is removed too, so an empty dictionary leaves no rows at
        ''' all.
        ''' </summary>
        Friend Sub UpdateList(ByVal Discovered As Dictionary(Of String, String))

            SyncLock Devices
                Devices.BeginUpdate()
                Devices.Items.Clear()
                For Each Entry As KeyValuePair(Of String, String) In Discovered
                    Devices.Items.Add(Entry.Key).SubItems.Add(Entry.Value)
                Next
                Devices.EndUpdate()
            End SyncLock

        End Sub

        Friend Sub AddToList(ByVal Discovered As KeyValuePair(Of String, String))

            SyncLock Devices
                Dim InList As Boolean = False

                ' Duplicates are judged by the MAC column alone, so an address already listed is
                ' ignored even when it arrives under a new name.
                For Each Item In Devices.Items
                    If CType(Item, ListViewItem).SubItems(1).Text = Discovered.Value Then
                        InList = True
                        Exit For
                    End If
                Next

                If InList Then
                    Return
                End If

                If Devices.Items.Count > 0 AndAlso Devices.Items(0).Text = L("DiscoverDialog.Scanning") Then
                    Devices.Items.Clear()
                End If

                Devices.Items.Add(Discovered.Key).SubItems.Add(Discovered.Value)
            End SyncLock

        End Sub

        Friend ReadOnly Property SelectedDevice() As KeyValuePair(Of String, String)

            Get
                'Returns a KeyValuePair containing the device name and MAC address
                Return New KeyValuePair(Of String, String)(Devices.SelectedItems(0).Text, Devices.SelectedItems(0).SubItems(1).Text)
            End Get

        End Property

        Private Sub Devices_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Devices.SelectedIndexChanged

            ' Clearing the selection raises this handler again with nothing selected, which turns
            ' Connect off.
            If Devices.SelectedItems.Count > 0 AndAlso Devices.SelectedItems(0).Text = L("DiscoverDialog.Scanning") Then
                Devices.SelectedItems.Clear()
                Return
            End If

            OkEnabled = (Devices.SelectedIndices.Count > 0)

        End Sub

    End Class

End Namespace
