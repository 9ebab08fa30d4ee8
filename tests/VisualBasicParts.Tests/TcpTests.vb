Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports CommEthernet = Communication_DLL_Final.Communication.Ethernet

Public Class TcpTests

    <Fact>
    Public Sub WelteRioServer_ReceivesSendsToAllAndToOneAndStops()
        Dim server As New WelteRio.Ethernet.TCP_server
        Dim changes As Integer = 0
        AddHandler server.ActiveClientsChanged, Sub() Threading.Interlocked.Increment(changes)
        ' Each test uses a port of its own, 47101 to 47106, so tests that run side by side do not
        ' collide.
        Assert.True(server.Server_start(47101))
        Assert.True(server.ConnectionActive)
        Using a As New TcpClient("127.0.0.1", 47101)
            ' Both the count and the event are waited for, since the count can be set before the
            ' event is raised.
            Assert.True(WaitFor(Function() server.ActiveConnections = 1 AndAlso changes >= 1))
            ' Each accept sets the count as it starts its update and raises the event as it ends it;
            ' the second client connects after the first update, so that the two do not overlap.
            Dim b As New TcpClient("127.0.0.1", 47101)
            Assert.True(WaitFor(Function() server.ActiveConnections = 2))
            Assert.True(WaitFor(Function() changes >= 2))
            Dim clients = server.GetActiveClients
            ' Each client is known by its own local port, which the server reports as RemotePort;
            ' both sides are sorted because the order of GetActiveClients is not asserted.
            Assert.Equal({LocalPort(a), LocalPort(b)}.OrderBy(Function(p) p), clients.Select(Function(c) c.RemotePort).OrderBy(Function(p) p))

            a.GetStream().Write({1, 2, 3}, 0, 3)
            Assert.True(WaitFor(Function() server.available > 0))
            Dim message = server.Readavailable()
            Assert.Equal(New Byte() {1, 2, 3}, message.Message)
            ' A queued message carries the bytes, the sender's address and the sender's port, and
            ' the test checks all three.
            Assert.Equal(IPAddress.Loopback, message.ip)
            Assert.Equal(LocalPort(a), message.port)
            b.GetStream().Write(Text.Encoding.ASCII.GetBytes("hello"), 0, 5)
            Assert.True(WaitFor(Function() server.available > 0))
            Assert.Equal("hello", server.Readavailable_string())

            Dim joined As New Dictionary(Of Integer, String)
            ' TCP may split or merge the written pieces, so the queued items are joined per sender
            ' port and compared only once the total length has arrived.
            Dim written = WritePieces(a, b)
            Assert.True(WaitFor(Function()
                                    ' Drains every queued item on each poll, not one item per
                                    ' poll.
                                    While server.available > 0
                                        Dim piece = server.Readavailable()
                                        JoinPerSender(joined, piece.port, piece.Message)
                                    End While
                                    Return JoinedLength(joined) >= written(0).Length + written(1).Length
                                End Function))
            Assert.Equal(written(0), joined(LocalPort(a)))
            Assert.Equal(written(1), joined(LocalPort(b)))
            ' The read callback fills the client's queue while the monitor takes from it.
            Assert.True(BulkArrivesWhole(a, Function() server.Readavailable().Message))

            ' Without a client argument the text goes to each connected client, so both must
            ' receive it.
            server.Server_Send("to all")
            Assert.Equal("to all", ReceiveString(a))
            Assert.Equal("to all", ReceiveString(b))
            ' With a client argument only that client is sent to; the target is picked from the
            ' snapshot taken while both were connected.
            server.Server_Send("to one", clients.First(Function(c) c.RemotePort = LocalPort(b)))
            Assert.Equal("to one", ReceiveString(b))
            server.Server_Send(New Byte() {9, 8}, clients.First(Function(c) c.RemotePort = LocalPort(a)))
            Assert.Equal(New Byte() {9, 8}, Receive(a))
            ' The pause lets any stray or duplicated send arrive, so the zero below shows that
            ' each targeted send reached only its target.
            Threading.Thread.Sleep(200)
            Assert.Equal(0, a.Available + b.Available)

            ' Taken before the close, so the event that the close raises can be told apart from
            ' the earlier ones.
            Dim changesBeforeClose = changes
            b.Close()
            Assert.True(WaitFor(Function() server.ActiveConnections = 1 AndAlso changes > changesBeforeClose))
            Assert.Equal(LocalPort(a), Assert.Single(server.GetActiveClients).RemotePort)

            ' With False as the second argument, a server that is already running is not restarted
            ' and the call returns False.
            Assert.False(server.Server_start(47101, False))
            ' Started again, the server stops the running listener and monitor, which close their
            ' clients, and listens anew on the port.
            Assert.True(server.Server_start(47101))
            Assert.Empty(Receive(a))
            Using c As New TcpClient("127.0.0.1", 47101)
                Assert.True(WaitFor(Function() server.ActiveConnections = 1))
                ' Stopping ends the connection of the one client accepted after the restart, so
                ' its read comes back empty.
                Assert.True(server.Server_stop())
                Assert.False(server.ConnectionActive)
                Assert.Empty(Receive(c))
            End Using
            Assert.True(WaitFor(Function() server.ActiveConnections = 0))
        End Using
    End Sub

    <Fact>
    Public Sub CommunicationServer_ReceivesSendsToAllAndToOneStopsAndRestarts()
        ' Started before the handler is attached, so changes counts only the connects and
        ' disconnects that follow.
        Assert.True(CommEthernet.TCP_server.Server_start(47102))
        Dim changes As Integer = 0
        ' Kept in a variable so that the same delegate can be removed in Finally; the event is
        ' Shared, and a handler left attached would keep counting during later tests.
        Dim handler As CommEthernet.TCP_server.ActiveClientsChangedEventHandler = Sub() Threading.Interlocked.Increment(changes)
        AddHandler CommEthernet.TCP_server.ActiveClientsChanged, handler
        Try
            Using a As New TcpClient("127.0.0.1", 47102)
                Assert.True(WaitFor(Function() CommEthernet.TCP_server.ActiveConnections = 1 AndAlso changes >= 1))
                ' Each accept sets the count as it starts its update and raises the event as it ends it;
                ' the second client connects after the first update, so that the two do not overlap.
                Dim b As New TcpClient("127.0.0.1", 47102)
                Assert.True(WaitFor(Function() CommEthernet.TCP_server.ActiveConnections = 2))
                Assert.True(WaitFor(Function() changes >= 2))
                Dim clients = CommEthernet.TCP_server.GetActiveClients

                b.GetStream().Write({7, 0, 7}, 0, 3)
                Assert.True(WaitFor(Function() CommEthernet.TCP_server.available > 0))
                ' The Shared server queues messages just as the instance server does, with the
                ' sender's address and port.
                Dim message = CommEthernet.TCP_server.Readavailable()
                Assert.Equal(New Byte() {7, 0, 7}, message.Message)
                Assert.Equal(LocalPort(b), message.port)
                Assert.Equal(IPAddress.Loopback, message.ip)

                ' A handler that reads once per event, as the library's callers do.
                Dim joined As New Dictionary(Of Integer, String)
                ' An event that finds the queue empty is counted; zero shows that no event came
                ' without a message behind it.
                Dim emptyReads As Integer = 0
                Dim reader As CommEthernet.TCP_server.NewDataAvailableEventHandler =
                    Sub()
                        Dim piece = CommEthernet.TCP_server.Readavailable()
                        If piece.Message Is Nothing Then Threading.Interlocked.Increment(emptyReads) Else JoinPerSender(joined, piece.port, piece.Message)
                    End Sub
                AddHandler CommEthernet.TCP_server.NewDataAvailable, reader
                Dim written = WritePieces(a, b)
                Assert.True(WaitFor(Function() JoinedLength(joined) >= written(0).Length + written(1).Length))
                ' The wait after the data is complete gives any late extra event time to run
                ' before the handler is removed, where it would show as an empty read.
                Threading.Thread.Sleep(200)
                RemoveHandler CommEthernet.TCP_server.NewDataAvailable, reader
                Assert.Equal(written(0), joined(LocalPort(a)))
                Assert.Equal(written(1), joined(LocalPort(b)))
                Assert.Equal(0, emptyReads)
                ' The read callback fills the client's queue while the monitor takes from it.
                Assert.True(BulkArrivesWhole(a, Function() CommEthernet.TCP_server.Readavailable().Message))

                CommEthernet.TCP_server.Server_Send("to all")
                Assert.Equal("to all", ReceiveString(a))
                Assert.Equal("to all", ReceiveString(b))
                ' Only a is named here, so b must still have nothing to read after the pause
                ' below.
                CommEthernet.TCP_server.Server_Send("to one", clients.First(Function(c) c.RemotePort = LocalPort(a)))
                Assert.Equal("to one", ReceiveString(a))
                Threading.Thread.Sleep(200)
                Assert.Equal(0, b.Available)

                Dim changesBeforeClose = changes
                b.Close()
                Assert.True(WaitFor(Function() CommEthernet.TCP_server.ActiveConnections = 1 AndAlso changes > changesBeforeClose))

                ' A running server is not restarted when the second argument is False.
                Assert.False(CommEthernet.TCP_server.Server_start(47102, False))
                ' Started again, the server stops the running listener and monitor, which close
                ' their clients, and listens anew on the port.
                Assert.True(CommEthernet.TCP_server.Server_start(47102))
                Assert.Empty(Receive(a))
                Using c As New TcpClient("127.0.0.1", 47102)
                    Assert.True(WaitFor(Function() CommEthernet.TCP_server.ActiveConnections = 1))
                    Assert.True(CommEthernet.TCP_server.Server_stop())
                    Assert.False(CommEthernet.TCP_server.ConnectionActive)
                    Assert.Empty(Receive(c))
                End Using
                ' The monitor's last pass has closed and dropped it before the restart.
                Assert.True(WaitFor(Function() CommEthernet.TCP_server.ActiveConnections = 0))
            End Using

            ' After a stop, the Shared server can be started on another port and accept a client
            ' there.
            Assert.True(CommEthernet.TCP_server.Server_start(47103))
            Using c As New TcpClient("127.0.0.1", 47103)
                Assert.True(WaitFor(Function() CommEthernet.TCP_server.ActiveConnections = 1))
            End Using
            Assert.True(CommEthernet.TCP_server.Server_stop())
        Finally
            RemoveHandler CommEthernet.TCP_server.ActiveClientsChanged, handler
        End Try
    End Sub

    <Fact>
    Public Sub WelteRioClient_FramesTelegramsAndReadsReplies()
        ' A plain TcpListener stands for the device, so the bytes the client frames can be
        ' compared exactly.
        Dim listener As New TcpListener(IPAddress.Loopback, 47104)
        listener.Start()
        Dim client As New WelteRio.Ethernet.TCP_client
        Try
            Assert.True(client.Client_Connect("127.0.0.1", 47104))
            Assert.True(client.ConnectionActive)
            Using peer = listener.AcceptTcpClient()
                ' Stx_Etx wraps the payload in 02 and 03: "AB" becomes 02 41 42 03.
                Assert.True(client.SendString("AB", WelteRio.Ethernet.TCP_client.FramingTypes.Stx_Etx))
                Assert.Equal(New Byte() {2, &H41, &H42, 3}, Receive(peer))
                Assert.True(client.SendString(New Byte() {5}, WelteRio.Ethernet.TCP_client.FramingTypes.Stx_Etx))
                Assert.Equal(New Byte() {2, 5, 3}, Receive(peer))
                Assert.True(client.SendString(New Byte() {&H10, &H20, &H1}, WelteRio.Ethernet.TCP_client.FramingTypes.ColaB_Binairy))
                ' Four 02 bytes, a four-byte big-endian length (3), the payload, and a last byte
                ' equal to the XOR of the payload: 0x10 xor 0x20 xor 0x01 = 0x31.
                Assert.Equal(New Byte() {2, 2, 2, 2, 0, 0, 0, 3, &H10, &H20, &H1, &H31}, Receive(peer))
                Assert.True(client.SendString("AB", WelteRio.Ethernet.TCP_client.FramingTypes.ColaB_Binairy))
                ' For "AB" the length is 2 and the XOR byte is 0x41 xor 0x42 = 0x03.
                Assert.Equal(New Byte() {2, 2, 2, 2, 0, 0, 0, 2, &H41, &H42, 3}, Receive(peer))
                Assert.True(client.SendString(New Byte() {&H5A}, WelteRio.Ethernet.TCP_client.FramingTypes.ColaB_Binairy))
                ' With a single payload byte the XOR is that byte itself, 0x5A.
                Assert.Equal(New Byte() {2, 2, 2, 2, 0, 0, 0, 1, &H5A, &H5A}, Receive(peer))
                ' Without a framing type the text goes out as it is.
                Assert.True(client.SendString("plain"))
                Assert.Equal("plain", ReceiveString(peer))

                peer.GetStream().Write(Text.Encoding.ASCII.GetBytes("reply"), 0, 5)
                Assert.True(WaitFor(Function() client.Available > 0))
                Assert.Equal("reply", client.Readavailable_string())
                Assert.True(client.Client_Disconnect())
                Assert.False(client.ConnectionActive)
            End Using
            Assert.True(client.Client_Connect(IPAddress.Loopback, 47104))
            ' The peer closes at once, and ConnectionActive must turn false with no call made by
            ' the client.
            listener.AcceptTcpClient().Close()
            Assert.True(WaitFor(Function() Not client.ConnectionActive))
        Finally
            listener.Stop()
        End Try

        ' The listener has stopped, so connecting fails and returns False instead of throwing.
        Assert.False(client.Client_Connect(IPAddress.Loopback, 47104))
        Assert.False(client.ConnectionActive)
        ' Without a connection nothing is sent, and each form says so.
        Assert.False(client.SendString("lost"))
        Assert.False(client.SendString("lost", WelteRio.Ethernet.TCP_client.FramingTypes.Stx_Etx))
        Assert.False(client.SendString(New Byte() {1}))
        Assert.False(client.SendString(New Byte() {1}, WelteRio.Ethernet.TCP_client.FramingTypes.ColaB_Binairy))
        Assert.False(client.Client_Connect("127.0.0.1", 47104))
        Assert.False(client.ConnectionActive)
        ' A Nothing host also gives False rather than an exception.
        Assert.False(client.Client_Connect(CStr(Nothing), 47104))
    End Sub

    <Fact>
    Public Sub CommunicationClient_ConnectsSendsReadsAndDisconnects()
        Dim listener As New TcpListener(IPAddress.Loopback, 47105)
        listener.Start()
        Try
            Dim client As New CommEthernet.TCP_client
            Assert.True(client.Client_Connect(IPAddress.Loopback, 47105))
            Assert.True(client.ConnectionActive)
            Using peer = listener.AcceptTcpClient()
                ' This form has no result to check, so the peer's read alone shows the text was
                ' sent.
                client.SendString("sRN DeviceIdent")
                Assert.Equal("sRN DeviceIdent", ReceiveString(peer))
                peer.GetStream().Write({4, 5, 6}, 0, 3)
                Assert.True(WaitFor(Function() client.Available > 0))
                Assert.Equal(New Byte() {4, 5, 6}, client.Readavailable())
                Assert.True(client.Client_Disconnect())
                Assert.False(client.ConnectionActive)
                ' After Client_Disconnect the peer's read comes back empty, showing that the
                ' connection was closed and not just left idle.
                Assert.Empty(Receive(peer))
            End Using
            Assert.True(client.Client_Connect(IPAddress.Loopback, 47105))
            ' The peer closes at once; the client must notice this by itself.
            listener.AcceptTcpClient().Close()
            Assert.True(WaitFor(Function() Not client.ConnectionActive))
        Finally
            listener.Stop()
        End Try
    End Sub

#Disable Warning BC40000 ' Socket_Client is marked obsolete
    <Fact>
    Public Sub SocketClient_SendsReceivesAndDisconnectsWithAPendingReceive()
        Dim listener As New TcpListener(IPAddress.Loopback, 47106)
        listener.Start()
        Try
            Dim client As New WelteRio.Ethernet.Socket_Client
            Assert.True(client.Client_Connect("127.0.0.1", 47106))
            Using peer = listener.AcceptTcpClient()
                Assert.True(client.IsConnected)
                ' Both the string and the byte overload report success while connected.
                Assert.True(client.Send("abc"))
                Assert.Equal("abc", ReceiveString(peer))
                Assert.True(client.Send(New Byte() {0, 255}))
                Assert.Equal(New Byte() {0, 255}, Receive(peer))
                peer.GetStream().Write(Text.Encoding.ASCII.GetBytes("pong"), 0, 4)
                Assert.True(WaitFor(Function() client.Available > 0))
                Assert.Equal("pong", client.Readavailable_string())
                ' Each receive is copied before the next one reuses the buffer.
                Assert.True(BulkArrivesWhole(peer, AddressOf client.Readavailable))

                ' The disconnect is made while a receive is still pending, as the test name says.
                Assert.True(client.Client_Disconnect())
                ' The pause keeps the peer open while the disconnect settles.
                Threading.Thread.Sleep(500)
            End Using
            Dim again As New WelteRio.Ethernet.Socket_Client
            ' A new instance connects through the IPAddress overload and disconnects at once, with
            ' nothing sent or received.
            Assert.True(again.Client_Connect(IPAddress.Loopback, 47106))
            Assert.True(again.Client_Disconnect())
            Threading.Thread.Sleep(500)
        Finally
            listener.Stop()
        End Try
    End Sub
#Enable Warning BC40000

End Class
