' Connects through TelviZa.Network.Client and is marked obsolete. DoConnect splits the connection
' string into address and port, creates the client and subscribes to the shared DataPacket
' progress event. The client is started only when the base class raises Connected. Client frames,
' stores, losses and disconnects are forwarded to the base connection's handlers. DoDisconnect
' unsubscribes from the shared event and disposes the client.
Namespace Connection
    <System.Runtime.InteropServices.ComVisible(False)> _
    <Obsolete>
    Friend NotInheritable Class Network
        Inherits Connection

        Friend Sub New(Form As Form)
            MyBase.New(Form)
        End Sub

        Protected Overrides Sub DoConnect(ByVal ConnectionString As String)
            ' The split is at the last colon, so an address containing colons keeps them:
            ' "fe80::1:5000" gives address "fe80::1" and port 5000. With no colon, Position is -1
            ' and Substring throws. A non-numeric port makes CInt throw.
            Dim Position As Integer = ConnectionString.LastIndexOf(":", StringComparison.Ordinal)
            Dim Address As String = ConnectionString.Substring(0, Position)
            Dim Port As Integer = CInt(ConnectionString.Substring(Position + 1))
            Client = New TelviZa.Network.Client(Address, Port)
            _DeviceName = ConnectionString
            ' OnProgressChanged is declared on the DataPacket type rather than on an instance. The
            ' handler must therefore be removed in DoDisconnect, or this object stays subscribed
            ' after disconnecting.
            AddHandler TelviZa.Network.DataPacket.OnProgressChanged, AddressOf DataPacket_OnProgressChanged
        End Sub

        Protected Overrides Sub DoDisconnect()
            RemoveHandler TelviZa.Network.DataPacket.OnProgressChanged, AddressOf DataPacket_OnProgressChanged
            ' The Nothing check lets DoDisconnect run even when DoConnect never created a client.
            If Client IsNot Nothing Then Client.Dispose()
            Client = Nothing
        End Sub

#Region "Client"
        Private WithEvents Client As TelviZa.Network.Client

        Private Sub Client_Connected(sender As Object, e As EventArgs) Handles Client.Connected
        End Sub

        ' Connect raises this once the link counts as connected; only then may packets arrive.
        Private Sub Network_Connected(sender As Object, e As EventArgs) Handles MyBase.Connected
            Client.Start()
        End Sub

        Private Sub Client_FrameReceived(sender As Object, e As DataReceivedEventArgs) Handles Client.FrameReceived
            OnDataReceived(e.Data)
        End Sub

        Private Sub Client_StoreReceived(sender As Object, e As TelviZa.Network.StoreReceivedEventArgs) Handles Client.StoreReceived
            OnStoreReceived(e.Store)
        End Sub

        Private Sub Client_Disconnected(sender As Object, e As EventArgs) Handles Client.Disconnected
            RaiseDisconnected()
        End Sub

        Friend Overrides Sub Write(ByVal Data As Byte())
        End Sub

        Private Sub Client_DataLost(sender As Object, e As TelviZa.Network.DataLostEventArgs) Handles Client.DataLost
            OnPacketLoss(e.Missing)
        End Sub
#End Region

        Private Sub DataPacket_OnProgressChanged(ByVal Sender As Object, ByVal e As TelviZa.Network.ProgressEventArgs)
            OnProgressChanged(e)
        End Sub
    End Class
End Namespace
