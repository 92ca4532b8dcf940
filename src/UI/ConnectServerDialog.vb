' Collects a host and port for a server connection, either typed in or picked from servers that
' answer a network auto-discovery search. The constructor lays out the controls and then starts
' the search. Each reply is decoded into a list entry of the form "Name (address:port) - Version",
' and selecting an entry parses that text back into the host and port boxes. OnValidate lets OK
' through only when the host resolves through DNS, and HostOrIP and Port hand the final values to
' the caller.
Option Strict On
Option Explicit On
Option Infer Off

Imports TelviZa.Core

Namespace UI
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend NotInheritable Class ConnectServerDialog

    ''' <summary>
    ''' Built with the same number, 3775, that the port box starts at. It is declared WithEvents so
    ''' AD_ResponseReceived is wired through Handles.
    ''' </summary>
    Private WithEvents AD As New TelviZa.Network.AutoDiscovery(3775)

    Friend Sub New()
        Image = GetImage("Connect_with_Server_128.png")
        Text = App.L("ConnectServerDialog.Title")
        Help = String.Format(App.L("ConnectServerDialog.Message"), "DMM Tool")
        OkText = App.L("ConnectServerDialog.Connect")
        OkOnly = True

        grpAD.Controls.Add(lvAD)

        Controls.AddRange(New Control() {lblHostOrIP, txtHostOrIP, lblPortText, nudPort, grpAD})

        lblHostOrIP.AutoSize = True
        lblHostOrIP.Location = New Point(OPadX, OPadY + 2)
        lblHostOrIP.Text = App.L("ConnectServerDialog.HostOrIP")

        ' Sizes are scaled by MulX and MulY, and the port row and discovery group take their
        ' positions from this box.
        txtHostOrIP.Bounds = New Rectangle(CInt(140 * MulX), OPadY, CInt(210 * MulX), CInt(21 * MulY))

        lblPortText.AutoSize = True
        lblPortText.Location = New Point(OPadX, txtHostOrIP.Bottom + IPadY + 2)
        lblPortText.Text = App.L("ConnectServerDialog.Port")

        nudPort.Bounds = New Rectangle(txtHostOrIP.Left, txtHostOrIP.Bottom + IPadY, txtHostOrIP.Width, txtHostOrIP.Height)
        nudPort.Maximum = System.UInt16.MaxValue
        nudPort.Minimum = 1
        nudPort.Value = 3775

        grpAD.Bounds = New Rectangle(OPadX, nudPort.Bottom + IPadY, txtHostOrIP.Right - OPadX, 100)
        grpAD.Text = String.Format(App.L("ConnectServerDialog.AutoDiscovery"), "DMM Tool")

        lvAD.View = View.List
        lvAD.Bounds = Rectangle.FromLTRB(IPadX, CInt(20 * MulY), grpAD.ClientRectangle.Width - IPadX, grpAD.ClientRectangle.Height - IPadY)
        lvAD.MultiSelect = False

        ApplyLayout()
        ' The search starts last, so every control that a reply handler touches already exists.
        AD.PerformSearch(New Byte() {})
    End Sub

    Private Sub nudPort_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudPort.GotFocus
        ' Selects the whole number so typing replaces it; for 3775 that is four characters.
        nudPort.Select(0, nudPort.Value.ToString(ICul).Length)
    End Sub

    Protected Overrides Function OnValidate() As Boolean
        Try
            ' Only whether resolution succeeds matters; the addresses are discarded. Any
            ' exception, for an empty, unknown or malformed name, keeps the dialog open with focus
            ' back on the host box.
            System.Net.Dns.GetHostAddresses(txtHostOrIP.Text)
            Return True
        Catch
            MsgBox(App.L("ConnectServerDialog.HostError"), MsgBoxStyle.Critical)
            txtHostOrIP.Focus()
            txtHostOrIP.SelectAll()
            Return False
        End Try
    End Function

    Friend ReadOnly Property HostOrIP() As String
        Get
            Return txtHostOrIP.Text.Trim()
        End Get
    End Property

    Friend ReadOnly Property Port() As Integer
        Get
            Return Convert.ToInt32(nudPort.Value)
        End Get
    End Property

    Private Sub AD_ResponseReceived(ByVal sender As Object, ByVal e As TelviZa.Network.ResponseEventArgs) Handles AD.ResponseReceived
        Dim Port As Int32
        Dim Name As String
        Dim Version As String

        'Parse the information
        Using ms As New System.IO.MemoryStream

            'write the data
            ms.Write(e.Data, 0, e.Data.Length)

            'go back to the beginning
            ms.Position = 0


            Using br As New System.IO.BinaryReader(ms, System.Text.Encoding.ASCII)

                ' The read order must match the reply layout: a 4-byte little-endian port, then
                ' two length-prefixed ASCII strings. A short or malformed reply is ignored.
                Try
                    Port = br.ReadInt32()
                    Name = br.ReadString()
                    Version = br.ReadString()
                Catch ex As Exception When TypeOf ex Is System.IO.EndOfStreamException OrElse TypeOf ex Is FormatException
                    Return
                End Try

            End Using

        End Using

        ' The endpoint is kept only in this text, so its format must match the parsing in
        ' lvAD_SelectedIndexChanged. The address comes from the reply's sender and the port from
        ' the reply body.
        Dim entry As String = Name & " (" & e.Source.Address.ToString & ":" & Port.ToString(ICul) & ") - " + Version
        ' Replies may arrive off the UI thread, so the list update is marshalled through Invoke.
        If Me.InvokeRequired Then
            Invoke(New AddADEntryDelegate(AddressOf AddADEntry), entry)
        Else
            AddADEntry(entry)
        End If
    End Sub

    Private Delegate Sub AddADEntryDelegate(ByVal Label As String)
    Private Sub AddADEntry(ByVal Label As String)
        lvAD.Items.Add(Label)
    End Sub

    Private Sub lvAD_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvAD.SelectedIndexChanged
        If lvAD.SelectedIndices.Count = 1 Then
            'Name (IP:Port) - Version
            Dim itemText As String = lvAD.SelectedItems(0).Text

            ' Host and port lie between the last " (" before the first ") - " and that ") - ",
            ' so Name may hold parentheses; the port follows the last ":", after an IPv6 host.
            Dim p2 As Integer = itemText.IndexOf(") - ")
            Dim p1 As Integer = itemText.LastIndexOf(" (", p2) + 2

            ' For "Lab (2) (host:3775) - 1.0", p1 lands just after " (" before "host", and
            ' hostAndPort is "host:3775". That gives host "host" and port 3775.
            Dim hostAndPort As String = itemText.Substring(p1, p2 - p1)
            Me.txtHostOrIP.Text = hostAndPort.Substring(0, hostAndPort.LastIndexOf(":"))
            Me.nudPort.Value = CInt(hostAndPort.Substring(hostAndPort.LastIndexOf(":") + 1))
        End If
    End Sub

End Class
End Namespace
