Imports System.Net
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Public Class Ethernet

    ''' <summary>
    ''' The UDP socket, the broadcast endpoint and the ports are Shared, so there is only one UDP
    ''' socket per process, whichever UDP instance opened it.
    ''' </summary>
    Shared EP As IPEndPoint
    Shared UDPlistener As UdpClient
    Shared state As UDP.UdpState
    Shared LocalPort As Integer = 30718
    Shared DestinationPort As Integer = 30719

#Region "TCP server"
    Public Class TCP_server

        ' In simple usage the server can have one simple line:
        ' TCP_server.Server_start(Portnummer)
        ' sending can be don by using:
        ' TCP_server.Server_Send(Message w/h string, or byte())

        ' The reading of the data can be done by using the available property and the read avaiable functions.


        Private Class MonitorInfo
            Public Property Cancel As Boolean
            Public ReadOnly Property Connections As List(Of ConnectionInfo)
            Public ReadOnly Property Listener As TcpListener
            Public Sub New(ByVal tcpListener As TcpListener, ByVal connectionInfoList As List(Of ConnectionInfo))
                _Listener = tcpListener
                _Connections = connectionInfoList
            End Sub
        End Class

        Private Class ConnectionInfo

            Private _Listener As TcpListener
            Private _Client As TcpClient
            Private _Stream As NetworkStream
            Private _DataQueue As Queue(Of Byte)   ' input databuffer per connecteion

            Public ReadOnly Property Listener As TcpListener
                Get
                    Return _Listener
                End Get

            End Property
            Public ReadOnly Property Client As TcpClient
                Get
                    Return _Client
                End Get
            End Property

            Public ReadOnly Property Stream As NetworkStream
                Get
                    Return _Stream
                End Get
            End Property

            Public ReadOnly Property DataQueue As Queue(Of Byte)
                Get
                    Return _DataQueue
                End Get
            End Property

            Public ReadOnly Property LastReadLength As Integer
                Get
                    Return _LastReadLength
                End Get
            End Property
            Private _LastReadLength As Integer
            ''' <summary>
            ''' An upper bound of 2 ^ 10 gives a 1025-byte read buffer.
            ''' </summary>
            Private _Buffer(2 ^ 10) As Byte


            Public Sub New(ByVal tcpListener As TcpListener)
                _Listener = tcpListener
                _DataQueue = New Queue(Of Byte)
            End Sub

            Public Sub AcceptClient(ByVal result As IAsyncResult)
                _Client = _Listener.EndAcceptTcpClient(result)

                ' Once accepted, get the network stream.
                If _Client IsNot Nothing AndAlso _Client.Connected Then
                    _Stream = _Client.GetStream()
                End If
            End Sub

            Public Sub AwaitData()
                ' Begin reading the network stream asynchronously; pass the
                ' reference to this instance of ConnectionInfo (via "state")
                ' so that it can be used on completion.
                _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf DoReadData, Me)
            End Sub

            Private Sub DoReadData(ByVal result As IAsyncResult)
                Dim state = DirectCast(result.AsyncState, ConnectionInfo)

                Try
                    If state.Stream IsNot Nothing AndAlso state.Stream.CanRead Then
                        state._LastReadLength = state.Stream.EndRead(result)

                        If state._LastReadLength > 0 Then
                            ' Read data successfully; trace it.
                            Dim clientinfo As IPEndPoint
                            clientinfo = CType(state.Client.Client.RemoteEndPoint, IPEndPoint)
                            Trace.WriteLine(clientinfo.Address)
                            Trace.WriteLine("in stream buffer" & state._LastReadLength & " Bytes")
                        End If

                        ' Me and state are the same object, because AwaitData passes Me as the
                        ' async state. The monitor task takes from the same queue, so both lock it.
                        SyncLock state._DataQueue
                            For i As Integer = 0 To _LastReadLength - 1
                                state._DataQueue.Enqueue(state._Buffer(i))
                            Next
                        End SyncLock


                        ' Begin reading the next batch of data (perpetuating the loop), unless a
                        ' read of 0 bytes tells that the client closed; the monitor pass then drops it.
                        If state._LastReadLength > 0 Then state.AwaitData() Else state.Client.Close()
                    Else
                        ' An unreadable or missing stream closes the client; the monitor pass then
                        ' sees Connected as False and removes the entry.
                        Trace.WriteLine("info client close on read")
                        state.Client.Close()

                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex)
                    ' An error occurred, most likely due to the socket being closed on
                    ' the remote end.  Set LastReadLength to minus one to indicate
                    ' to the monitoring thread that this socket should be closed.
                    state._LastReadLength = -1
                End Try
            End Sub


            Private Sub SendMessage(ByVal message As String)
                If _Stream IsNot Nothing Then
                    Dim data = System.Text.Encoding.ASCII.GetBytes(message)
                    Stream.Write(data, 0, data.Length)
                End If
            End Sub


        End Class

        Public Structure ConnectedClient
            Dim IPadd As System.Net.IPAddress
            Dim RemotePort As Integer
        End Structure
 
        Public Structure ClientMessage

            Dim ip As System.Net.IPAddress
            Dim port As Integer
            Dim Message() As Byte

        End Structure

        Private _ActiveConnections As Integer = 0
        Private ActiveClientArray() As ConnectedClient
        Private _ActiveClients As New List(Of ConnectedClient)

        Private _Listener As TcpListener
        Private _Connections As New List(Of ConnectionInfo)
        Private _ConnectionMontior As Task

        Public ReadOnly Property ActiveConnections As Integer
            Get
                Return _ActiveConnections
            End Get
        End Property

        Public ReadOnly Property GetActiveClients As ConnectedClient()
            Get
                Return ActiveClientArray
            End Get
        End Property

        Public Event ActiveClientsChanged()

        Public Event NewDataAvailable()

        Public ReadOnly Property ConnectionActive As Boolean
            Get
                Return _ServerActive
            End Get
        End Property


        Private _ServerActive As Boolean

        Private CB As Concurrent.ConcurrentQueue(Of ClientMessage) = New Concurrent.ConcurrentQueue(Of ClientMessage)

        Public ReadOnly Property available As Integer
            Get
                Return CB.Count()
            End Get

        End Property


        Private Retval As ClientMessage

        Public Function Readavailable() As ClientMessage

            ' The queue is concurrent, so data can be added from the monitor thread while the
            ' caller reads here.
            If CB.Count > 0 Then
                CB.TryDequeue(Retval)
                Return Retval
            Else
                Return Nothing

            End If
        End Function
        Public Function Readavailable_string() As String

            If CB.Count > 0 Then
                CB.TryDequeue(Retval)
                Return System.Text.Encoding.ASCII.GetString(Retval.Message)
            Else
                Return Nothing

            End If
        End Function

        Private Sub AddData(input As ClientMessage)

            CB.Enqueue(input)
            ' The event is raised on the monitor task's thread, so UI handlers have to marshal to
            ' their own thread.
            RaiseEvent NewDataAvailable()

        End Sub


        Public Function Server_start(ByVal Port As Integer, Optional ByVal RebootServer As Boolean = True) As Boolean


            Try
                Trace.WriteLine("start server by Sam")
                If _Listener Is Nothing Then ' initial call -> start a new server
                    _Listener = New TcpListener(IPAddress.Any, Port)
                    _Listener.Start()


                    Try
                        ' Start the connection monitor asynchronously on a new thread.
                        Trace.WriteLine("test start initial loop")

                        ' DoAcceptClient, Server_Send and UpdateActiveConnections all reach
                        ' MonitorInfo through this task's AsyncState, so the task has to be
                        ' assigned before any of them runs.
                        _ConnectionMontior = New Task(AddressOf DoMonitorConnections, _
                                                      New MonitorInfo(_Listener, _Connections), _
                                                            TaskCreationOptions.LongRunning)

                        _ConnectionMontior.Start()
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                    End Try
                    ListenForNewClient()
                    _ServerActive = True

                    Return True

                ElseIf RebootServer Then
                    'Server already started -> try to catch off guard allocatins and start server again
                    Try
                        ' Stop the running listener and monitor first, so the port is free again
                        ' and the old monitor has closed its clients and ended.
                        CType(_ConnectionMontior.AsyncState, MonitorInfo).Cancel = True
                        _Listener.Stop()
                        _ConnectionMontior.Wait()
                        _Listener = Nothing
                        _Listener = New TcpListener(IPAddress.Any, Port)
                        _Listener.Start()


                        Try
                            ' Start the connection monitor asynchronously on a new thread.
                            Trace.WriteLine("test rebootserver loop")
                            _ConnectionMontior = New Task(AddressOf DoMonitorConnections, _
                                                          New MonitorInfo(_Listener, _Connections), _
                                                                TaskCreationOptions.LongRunning)

                            _ConnectionMontior.Start()
                        Catch ex As Exception
                            Trace.WriteLine(ex)
                        End Try
                        ListenForNewClient()
                        _ServerActive = True
                        Return True
                    Catch
                        ' The old server is stopped by then.
                        _ServerActive = False
                        Return False
                    End Try

                Else

                    'Server already started -> do nothing
                    Return False
                End If


            Catch ex As System.Net.Sockets.SocketException

                Return False
            Catch
                Return False
            End Try


        End Function

        Public Function Server_stop() As Boolean

            Try
                If _Listener IsNot Nothing Then
                    ' Cancel is set before the listener is stopped, so the accept callback that
                    ' Stop completes returns early instead of calling EndAcceptTcpClient. The
                    ' monitor loop then ends and closes every client.
                    CType(_ConnectionMontior.AsyncState, MonitorInfo).Cancel = True

                    _Listener.Stop()
                    _Listener = Nothing
                    _ServerActive = False
                    Return True
                Else
                    Return False   ' server was not running  
                End If

            Catch
                Return False
            End Try


        End Function

        Public Sub Server_Send(ByVal message As String, Optional ByVal Cl As ConnectedClient = Nothing)

            'new routine to send any data. 
            ' ASCII encoding turns each character outside 0 to 127 into "?".
            Server_Send(System.Text.Encoding.ASCII.GetBytes(message), Cl)

        End Sub


        Public Sub Server_Send(ByVal message() As Byte, Optional ByVal Cl As ConnectedClient = Nothing)


            If Cl.RemotePort = Nothing Then ' no connection info given -> send to all
                Dim m = CType(_ConnectionMontior.AsyncState, MonitorInfo)

                ' A copy taken under the lock is walked, since the accept callback and the monitor
                ' task change the list, and no lock is held while writing.
                Dim connections As ConnectionInfo()
                SyncLock m.Connections
                    connections = m.Connections.ToArray()
                End SyncLock
                For Each info In connections

                    If info.Client.Connected Then
                        ' There is no Try here, so a failed Write reaches the caller and the other
                        ' clients in the loop do not get the message.
                        info.Client.GetStream().Write(message, 0, message.Length)
                    End If
                Next

            Else

                Dim m = CType(_ConnectionMontior.AsyncState, MonitorInfo)
                ' The index into the active client list chooses the connection at the same
                ' position in Connections, so both lists are read together under the lock.
                Dim connections As ConnectionInfo()
                Dim id As Integer
                SyncLock m.Connections
                    connections = m.Connections.ToArray()
                    id = _ActiveClients.IndexOf(Cl)
                End SyncLock
                If id <= connections.Length - 1 And id > -1 Then
                    If connections(id).Client.Connected Then
                        connections(id).Client.GetStream().Write(message, 0, message.Length)
                    End If
                End If

            End If

        End Sub

        Private Sub ListenForNewClient()
            ' Listen for new client. For each new client, we create a new
            ' ConnectionInfo object to track what that particular client sends.

            Dim info = New ConnectionInfo(_Listener)
            ' Accept the connection.
            _Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, info)

        End Sub

        Private Sub DoAcceptClient(ByVal result As IAsyncResult)
            ' Get the list of open connections.
            Dim monitorInfo = DirectCast(_ConnectionMontior.AsyncState, MonitorInfo)

            ' Cancel, and the listener of this accept, are checked before EndAcceptTcpClient,
            ' because after Server_stop, or for a listener stopped before a restart, that call
            ' would throw on the stopped listener.
            If monitorInfo.Listener IsNot DirectCast(result.AsyncState, ConnectionInfo).Listener OrElse monitorInfo.Cancel Then
                ' The monitor was cancelled. Do not handle new client connections.
                Return
            End If

            ' Finish accepting the connection.
            Dim connectionInfo = DirectCast(result.AsyncState, ConnectionInfo)

            ' Accept the client connection.
            connectionInfo.AcceptClient(result)

            ' Add the connection to the list of open connections, now that its Client is set.
            SyncLock monitorInfo.Connections
                monitorInfo.Connections.Add(connectionInfo)
            End SyncLock

            ' Listen for the next client.
            ListenForNewClient()

            Dim clientinfo As IPEndPoint = CType(connectionInfo.Client.Client.RemoteEndPoint, IPEndPoint)

            Trace.WriteLine("New Client at: " & clientinfo.Address.ToString & ":" & clientinfo.Port.ToString)
            UpdateActiveConnections()

            ' Wait for data to arrive from this client.
            connectionInfo.AwaitData()

        End Sub

        Private Sub DoMonitorConnections()

            Try
                Dim monitorInfo = DirectCast(_ConnectionMontior.AsyncState, MonitorInfo)

                ' Clients are closed in two cases:
                '    1) An attempt to send data fails.
                '    2) The read never gets data and throws an exception; this signifies
                '       that the connection is stale/broken.

                Do

                    Try
                        Dim closedConnections = New List(Of ConnectionInfo)
                        ' Walk a copy taken under the lock, so the accept callback can add
                        ' meanwhile and no lock is held while NewDataAvailable is raised.
                        Dim connections As ConnectionInfo()
                        SyncLock monitorInfo.Connections
                            connections = monitorInfo.Connections.ToArray()
                        End SyncLock

                        For Each info In connections

                            Try
                                Dim clientinfo As IPEndPoint
                                clientinfo = CType(info.Client.Client.RemoteEndPoint, IPEndPoint)
                                If (info.Client.Connected) Then

                                    If info.DataQueue.Count > 0 Then
                                        Trace.WriteLine("Current Client at: " & clientinfo.Address.ToString & ":" & clientinfo.Port.ToString)
                                        Trace.WriteLine("In buffer" & info.DataQueue.Count & " Bytes")
                                        ' All bytes queued since the last pass are packed into one
                                        ' ClientMessage, so one message may hold several sends
                                        ' from the client or only part of one; message boundaries
                                        ' from the stream are not kept.
                                        Dim receivedBytes As New List(Of Byte)
                                        SyncLock info.DataQueue
                                            Do While info.DataQueue.Count > 0
                                                receivedBytes.Add(info.DataQueue.Dequeue)
                                            Loop
                                        End SyncLock

                                        Dim clientMessage As New ClientMessage


                                        If receivedBytes.Count > 0 Then
                                            clientMessage.ip = clientinfo.Address
                                            clientMessage.port = clientinfo.Port
                                            clientMessage.Message = receivedBytes.ToArray

                                            AddData(clientMessage)

                                        End If

                                    End If
                                Else
                                    closedConnections.Add(info)
                                End If

                            Catch ex As Exception
                                ' Read failed; flag this connection for removal.
                                Trace.WriteLine(ex)
                                closedConnections.Add(info)
                            End Try
                        Next

                        ' Remove all of the closed connections.
                        If closedConnections.Count > 0 Then
                            ' Remove connections so that we stop listening for data on them.


                            SyncLock monitorInfo.Connections
                                While (closedConnections.Count() > 0)
                                    monitorInfo.Connections.Remove(closedConnections(0))
                                    closedConnections.RemoveAt(0)
                                End While
                            End SyncLock

                            UpdateActiveConnections()


                        End If
                        ' Waiting on the task that is running this code can never finish, so this
                        ' is only a pause of about 1 ms between polling passes.
                        _ConnectionMontior.Wait(1)
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                    End Try
                Loop Until monitorInfo.Cancel = True

                SyncLock monitorInfo.Connections
                    For Each info In monitorInfo.Connections
                        info.Client.Close()
                        Trace.WriteLine("CLient close")
                    Next
                    monitorInfo.Connections.Clear()
                End SyncLock
                UpdateActiveConnections()
            Catch ex As Exception
                Trace.WriteLine(ex)
            End Try

        End Sub
        Private Sub UpdateActiveConnections()

            _ActiveConnections = _Connections.Count

            Dim ActiveClientList As New List(Of ConnectedClient)
            Dim tempcl As New ConnectedClient

            Dim m = CType(_ConnectionMontior.AsyncState, MonitorInfo)


            ' The accept callback and the monitor task both run this, so the list is locked until
            ' the client array is set, and the event is raised after the lock.
            SyncLock m.Connections
                ' The loop walks a copy, because entries are removed from m.Connections inside it and
                ' changing a list while enumerating it directly throws.
                For Each info In m.Connections.ToArray()

                    Try
                        ' Check whether the client has silently disconnected.
                        ' A manual check is first performed to see whether the connection is in
                        ' a bad state; if so, an exception is thrown and the connection is removed.

                        Dim socket = info.Client.Client
                        Dim blocking = socket.Blocking
                        Try
                            Dim tmp() As Byte = New Byte() {0}
                            socket.Blocking = False
                            ' A zero-byte send on a non-blocking socket is a probe. WSAEWOULDBLOCK
                            ' means the socket is still usable, and any other error means the peer is
                            ' gone, so the connection is dropped.
                            socket.Send(tmp, 0, SocketFlags.None)
                        Catch ex As SocketException
                            If ex.SocketErrorCode <> SocketError.WouldBlock Then
                                Trace.WriteLine("Disconnected: error code: " & ex.NativeErrorCode)
                                m.Connections.Remove(info)
                            End If
                        Finally
                            ' The probe switches the socket to non-blocking, so the original mode is
                            ' put back in every case, or later blocking writes from Server_Send would
                            ' behave differently.
                            socket.Blocking = blocking
                        End Try

                        If info.Client.Connected Then


                            Dim clientinfo As IPEndPoint
                            clientinfo = CType(info.Client.Client.RemoteEndPoint, IPEndPoint)
                            tempcl.IPadd = clientinfo.Address
                            tempcl.RemotePort = clientinfo.Port
                            ' ConnectedClient is a structure, so Add stores a copy and reusing tempcl
                            ' on the next pass does not change entries already in the list.
                            ActiveClientList.Add(tempcl)

                            Trace.WriteLine("Current active client :" & clientinfo.Address.ToString & ":" & clientinfo.Port.ToString)
                        Else
                            m.Connections.Remove(info)
                        End If
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                        m.Connections.Remove(info)
                    End Try
                Next

                ' This is set twice: first to the raw list count and then to the number of clients
                ' that passed the check, which is the value callers see after the event.
                _ActiveConnections = ActiveClientList.Count
                ActiveClientArray = ActiveClientList.ToArray
                _ActiveClients = ActiveClientList
            End SyncLock

            RaiseEvent ActiveClientsChanged()

        End Sub

    End Class
#End Region

    Public Class TCP_client

        'only for connecting one tcp device / server

        Private _Connection As ConnectionInfo

        ''' <summary>
        ''' IPAddress of remote server, can be set when connecting, or fixed 
        ''' </summary>
        ''' <remarks> can be used to reconnect after not connected, not defined in the parameters </remarks>
        Private _ServerAddress As IPAddress

        ''' <summary>
        ''' Connection status of TCP connection
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared _ConnectionActive As Boolean = False

        Private CB As Concurrent.ConcurrentQueue(Of Byte()) = New Concurrent.ConcurrentQueue(Of Byte())

        Public ReadOnly Property ConnectionActive As Boolean
            Get
                Return _ConnectionActive
            End Get
        End Property

        Private retval() As Byte

        Public Enum FramingTypes
            none
            Stx_Etx
            ColaB_Binairy
        End Enum

        Public Event NewDataAvailable()

        Public ReadOnly Property Available As Integer
            Get

                Return CB.Count()

            End Get

        End Property

        Public Function Readavailable_bytes() As Byte()


            If CB.Count > 0 Then

                CB.TryDequeue(retval)
                Return retval

            Else
                Return Nothing

            End If
        End Function
        Public Function Readavailable_string() As String


            If CB.Count > 0 Then

                CB.TryDequeue(retval)
                Return System.Text.Encoding.ASCII.GetString(retval)
            Else
                Return Nothing

            End If
        End Function


        Private Sub AddData(input As Byte())

            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()

        End Sub


        ''' <summary>
        ''' Connect to an ip address and port using TCP
        ''' </summary>
        ''' <param name="IP">ipaddress of the device to connect to</param>
        ''' <param name="port">port to connect to</param>
        ''' <returns></returns>
        Public Function Client_Connect(ByVal IP As System.Net.IPAddress, ByVal port As Integer) As Boolean

            Try
                ' A connection still open from an earlier call is closed first.
                If _Connection IsNot Nothing Then Client_Disconnect()

                ' The device must answer ping first; a device that blocks ICMP echo gets False
                ' even when its TCP port is open.
                P = New System.Net.NetworkInformation.Ping
                pr = P.Send(IP)

                If pr.Status <> IPStatus.Success Then Return False

                ' The constructor catches a failed connect itself, leaves Stream Nothing and
                ' _ConnectionActive False, and AwaitData then starts no read.
                _Connection = New ConnectionInfo(IP, port, AddressOf InvokeAppendOutput)
                _Connection.AwaitData()

                Return _ConnectionActive

            Catch
                _ConnectionActive = False

                Return False
            End Try

        End Function
        ''' <summary>
        ''' Connect to an ip address an port using TCP 
        ''' </summary>
        ''' <param name="IP">Ip address of the device to connect to by using IPv4 cq v6</param>
        ''' <param name="port">port of the device to connect to use TCP over</param>
        ''' <returns>true if succesfull, false if not</returns>
        Public Function Client_Connect(ByVal IP As String, ByVal port As Integer) As Boolean


            Try
                If _Connection IsNot Nothing Then Client_Disconnect()
                P = New System.Net.NetworkInformation.Ping
                ' Ping accepts a host name, but IPAddress.Parse below throws for one and the catch
                ' returns False, so only literal addresses can connect.
                pr = P.Send(IP)
                If pr.Status <> IPStatus.Success Then Return False

                _Connection = New ConnectionInfo(IPAddress.Parse(IP), port, AddressOf InvokeAppendOutput)
                _Connection.AwaitData()

                Return _ConnectionActive


            Catch
                _ConnectionActive = False
            End Try
            Return False

        End Function

        Private P As System.Net.NetworkInformation.Ping

        Private pr As System.Net.NetworkInformation.PingReply

        Public Function Client_Disconnect() As Boolean

            Try

                _Connection.Close()

                _Connection = Nothing

                _ConnectionActive = False


                Return True
            Catch

                Return False
            End Try

        End Function


        Private Class ConnectionInfo

            Private _AppendMethod As Action(Of Byte())

            Public ReadOnly Property AppendMethod() As Action(Of Byte())
                Get
                    Return _AppendMethod
                End Get
            End Property


            Private _Client As TcpClient


            Private _Stream As NetworkStream


            Public ReadOnly Property Client As TcpClient
                Get
                    Return _Client
                End Get

            End Property

            Public ReadOnly Property Stream As NetworkStream
                Get
                    Return _Stream
                End Get

            End Property

            Public ReadOnly Property LastReadLength As Integer
                Get
                    Return _LastReadLength
                End Get
            End Property


            Private _LastReadLength As Integer
            ''' <summary>
            ''' 64 KiB read buffer; one read hands on at most this many bytes, and a larger device
            ''' message arrives in several pieces.
            ''' </summary>
            Private _Buffer(1024 * 64 - 1) As Byte

            ' these routines assume that the write and read size are always the size of the max read buffer

            Public Sub New(ByVal address As IPAddress, ByVal port As Integer, _
                      ByVal append As Action(Of Byte()))
                Try

                    _AppendMethod = append
                    _Client = New TcpClient()
                    _Client.ReceiveTimeout = 25

                    _Client.Connect(address, port)
                    _Stream = _Client.GetStream()
                    _ConnectionActive = True
                Catch

                    _ConnectionActive = False
                End Try
            End Sub

            Public Sub AwaitData()
                ' Begin reading the network stream asynchronously; pass the
                ' reference to this instance of ConnectionInfo (via "state")
                ' so that it can be used on completion.
                If _Stream Is Nothing = False Then

                    Array.Clear(_Buffer, 0, _Buffer.Length)
                    _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf DoReadData, Me)
                End If
            End Sub

            Public Sub Close()
                If _Client IsNot Nothing Then
                    _Client.Close()
                End If
                _Client = Nothing
                _Stream = Nothing
            End Sub

            Private Sub DoReadData(ByVal result As IAsyncResult)
                Dim state = DirectCast(result.AsyncState, ConnectionInfo)

                Try
                    If state._Stream IsNot Nothing AndAlso state._Stream.CanRead Then
                        state._LastReadLength = state._Stream.EndRead(result)

                        If state._LastReadLength > 0 Then
                            ' Read data successfully; pass it on.

                            Dim dat(state._LastReadLength - 1) As Byte
                            Array.Copy(state._Buffer, dat, state._LastReadLength)
                            ' This runs on the I/O completion thread, so NewDataAvailable is
                            ' raised there and not on the caller's thread.
                            state._AppendMethod.Invoke(dat)

                        End If


                        ' Begin reading the next batch of data (perpetuating the loop), unless a
                        ' read of 0 bytes tells that the server closed the connection.
                        If state._LastReadLength > 0 Then state.AwaitData() Else _ConnectionActive = False
                    End If

                Catch ex As Exception
                    ' An error occurred, most likely due to the socket being closed on
                    ' the remote end.  Set LastReadLength to minus one to indicate
                    ' to the monitoring thread that this socket should be closed.
                    state._LastReadLength = -1
                    _ConnectionActive = False
                End Try

            End Sub



        End Class

        Private Sub InvokeAppendOutput(ByVal message() As Byte)

            AppendOutput(message)

        End Sub

        ''' <summary>
        ''' Send string over the connection, no framing/
        ''' </summary>
        ''' <param name="Message">String to send</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SendString(ByVal Message As String) As Boolean

            Try

                If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then

                    Dim data = System.Text.Encoding.ASCII.GetBytes(Message)
                    _Connection.Stream.Write(data, 0, data.Length)

                Else
                    If _Connection.Client.Connected = False Then
                        _ConnectionActive = False
                    End If
                    ' Nothing was sent.
                    Return False
                End If
                Return True
            Catch

                Return False
            End Try

        End Function
        ''' <summary>
        ''' Send string over the connection, select if any framing is to be used
        ''' </summary>
        ''' <param name="Message">String to send</param>
        ''' <param name="FramingType">Framing type that is to be used</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SendString(ByVal Message As String, ByVal FramingType As FramingTypes) As Boolean


            Try

                If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then

                    Dim data = System.Text.Encoding.ASCII.GetBytes(Message)

                    If FramingType = FramingTypes.none Then

                        _Connection.Stream.Write(data, 0, data.Length)

                    ElseIf FramingType = FramingTypes.Stx_Etx Then

                        data = _Create_STXETX_Framing(data)

                        _Connection.Stream.Write(data, 0, data.Length)

                    ElseIf FramingType = FramingTypes.ColaB_Binairy Then

                        data = _Create_ColaB_Framing(data)

                        _Connection.Stream.Write(data, 0, data.Length)

                    End If


                Else
                    If _Connection.Client.Connected = False Then
                        _ConnectionActive = False
                    End If
                    ' Nothing was sent.
                    Return False
                End If
                Return True
            Catch

                Return False
            End Try

        End Function
        ''' <summary>
        ''' Send byte array over the connection, no framing
        ''' </summary>
        ''' <param name="Message">Byte array to send</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SendString(ByVal Message() As Byte) As Boolean


            Try

                If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then

                    _Connection.Stream.Write(Message, 0, Message.Length)

                Else
                    If _Connection.Client.Connected = False Then
                        _ConnectionActive = False
                    End If
                    ' Nothing was sent.
                    Return False
                End If
                Return True

            Catch

                Return False
            End Try

        End Function
        ''' <summary>
        ''' Send byte array over connection with possible framing
        ''' </summary>
        ''' <param name="Message">Byte array to send</param>
        ''' <param name="FramingType">Framing type that is to be used</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SendString(ByVal Message() As Byte, FramingType As FramingTypes) As Boolean


            Try

                If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then

                    ' The shared buffer field is replaced by the framed copy; the caller's array
                    ' is never changed by the framing.
                    buffer = Message

                    If FramingType = FramingTypes.none Then

                        _Connection.Stream.Write(buffer, 0, buffer.Length)

                    ElseIf FramingType = FramingTypes.Stx_Etx Then

                        buffer = _Create_STXETX_Framing(buffer)

                        _Connection.Stream.Write(buffer, 0, buffer.Length)

                    ElseIf FramingType = FramingTypes.ColaB_Binairy Then

                        buffer = _Create_ColaB_Framing(buffer)

                        _Connection.Stream.Write(buffer, 0, buffer.Length)

                    End If

                Else
                    If _Connection.Client.Connected = False Then
                        _ConnectionActive = False
                    End If
                    ' Nothing was sent.
                    Return False
                End If
                Return True

            Catch

                Return False
            End Try

        End Function

        Private buffer() As Byte

        Private TempBytes() As Byte

        Private RetBytes() As Byte
        Private TelegramBytes() As Byte
        Private Dlen As Integer
        Private DLenBytes() As Byte
        Private CRC As Byte

        Private Function _Create_STXETX_Framing(ByVal Input() As Byte) As Byte()


            ' ReDim to Length + 1 as upper bound gives two more bytes than the input, for STX in
            ' front and ETX at the end; "AB" becomes 02 41 42 03 and empty input becomes 02 03.
            ReDim TempBytes(Input.Length + 1)

            TempBytes(0) = &H2

            Input.CopyTo(TempBytes, 1)

            TempBytes(TempBytes.Length - 1) = &H3


            Return TempBytes


        End Function

        Private Function _Create_ColaB_Framing(ByVal Input() As Byte) As Byte()

            TelegramBytes = Input
            Dlen = Input.Length


            ' Telegram layout is 4 STX bytes, a 4-byte length, the data, then 1 checksum byte, so
            ' the array holds Dlen + 9 bytes; for 3 data bytes it is 12 bytes long.
            ReDim RetBytes(Dlen + 4 + 4) ' Telegram length + STX 4 bytes + DLen 4 bytes + CRC 

            CRC = Calc_CRC(TelegramBytes)

            RetBytes(0) = &H2
            RetBytes(1) = &H2
            RetBytes(2) = &H2
            RetBytes(3) = &H2

            ' BitConverter gives the host's byte order; reversing it gives the big-endian length
            ' on a little-endian machine, so a length of 3 is written as 00 00 00 03 in bytes 4 to
            ' 7.
            DLenBytes = BitConverter.GetBytes(Dlen)
            Array.Reverse(DLenBytes)

            Array.Copy(DLenBytes, 0, RetBytes, 4, 4)
            Array.Copy(TelegramBytes, 0, RetBytes, 8, TelegramBytes.Length)

            RetBytes(RetBytes.Length - 1) = CRC

            Return RetBytes


        End Function

        ''' <summary>
        ''' The checksum is the XOR of every data byte, so {&amp;H10, &amp;H20, &amp;H01} gives
        ''' &amp;H31. This also writes the shared CRC field.
        ''' </summary>
        Private Function Calc_CRC(ByVal Bytes() As Byte) As Byte

            CRC = 0

            For i As Integer = 0 To Bytes.Length - 1
                CRC = CRC Xor Bytes(i)
            Next
            Return CRC

        End Function

        Private Sub AppendOutput(ByVal message() As Byte)

            AddData(message)

        End Sub

    End Class

    ''' <summary>
    ''' Reads hand on whatever one receive returned, so a device message can arrive split into
    ''' several pieces.
    ''' </summary>
    <Obsolete("Use class with caution, on small timeout TCP buffers can be cut off at unspecific lengths")> _
    Public Class Socket_Client


        'old version, using socket connection

        Private CB As Concurrent.ConcurrentQueue(Of Byte()) = New Concurrent.ConcurrentQueue(Of Byte())

        Private retval() As Byte

        Public Event NewDataAvailable()

        Public ReadOnly Property Available As Integer
            Get

                Return CB.Count()

            End Get

        End Property

        Public Function Readavailable() As Byte()


            If CB.Count > 0 Then

                CB.TryDequeue(retval)
                Return retval

            Else
                Return Nothing

            End If
        End Function
        Public Function Readavailable_string() As String


            If CB.Count > 0 Then

                CB.TryDequeue(retval)
                Return System.Text.Encoding.ASCII.GetString(retval)
            Else
                Return Nothing

            End If
        End Function


        Private Sub AddData(input As Byte())

            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()

        End Sub


        Private Client As Socket
        Private _Connected As Boolean = False
        Private response As String = String.Empty
        Private receiveDone As New ManualResetEvent(False)

        ' state object for receiving data from remote device.
        Public Class StateObject
            ' Client socket.
            Public workSocket As Socket = Nothing
            ' Receive buffer.
            Public Const BufferSize As Integer = 4096
            ' Receive buffer.
            Public buffer(BufferSize) As Byte
            ' Received data string.
            Public sb As New System.Text.StringBuilder
        End Class 'StateObject

        Public Function Client_Connect(ByVal IPaddress As System.Net.IPAddress, ByVal Port As Integer) As Boolean

            Try

                ' A socket still open from an earlier call is closed first.
                If Client IsNot Nothing Then Client.Close()
                Client = New System.Net.Sockets.Socket(Sockets.AddressFamily.InterNetwork, Sockets.SocketType.Stream, Sockets.ProtocolType.Tcp)

                Dim remoteEndpoint As New System.Net.IPEndPoint(IPaddress, Port)
                Client.Connect(remoteEndpoint)


                Dim state = New StateObject()
                state.workSocket = Client
                ' The send timeout is 1 ms, so large sends to a slow device can time out.
                Client.SendTimeout = 1


                Client.BeginReceive(state.buffer, 0, StateObject.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), state)

                _Connected = True

                Return True

            Catch ex As SocketException

                Return False
            End Try

        End Function
        Public Function Client_Connect(ByVal IPaddress As String, ByVal Port As Integer) As Boolean

            Try

                If Client IsNot Nothing Then Client.Close()
                Client = New System.Net.Sockets.Socket(Sockets.AddressFamily.InterNetwork, Sockets.SocketType.Stream, Sockets.ProtocolType.Tcp)

                Dim remoteEndpoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IPaddress), Port)
                Client.Connect(remoteEndpoint)


                Dim state = New StateObject()
                state.workSocket = Client
                Client.SendTimeout = 1


                Client.BeginReceive(state.buffer, 0, StateObject.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), state)

                _Connected = True

                Return True

            Catch ex As SocketException

                Return False
            End Try

        End Function


        Public Function Client_Disconnect() As Boolean

            Client.Disconnect(False)
            Client.Close()
            Return True
        End Function

        Public Function Send(ByVal S As String) As Boolean
            Try
                If IsConnected = True Then
                    Client.Send(System.Text.Encoding.ASCII.GetBytes(S))
                    Return True
                Else
                    Return False
                End If
            Catch ex As System.Exception
                Return False
            End Try
        End Function

        Public Function Send(ByVal S() As Byte) As Boolean
            Try
                If IsConnected = True Then
                    Client.Send(S)
                    Return True
                Else
                    Return False
                End If
            Catch ex As System.Exception
                Return False
            End Try
        End Function

        Public ReadOnly Property IsConnected
            Get
                Try
                    If _Connected Then
                        ' Poll in read mode is also true when the peer has closed; together with
                        ' zero available bytes that means the connection is gone. The timeout is 1
                        ' microsecond.
                        Return Not ((Client.Poll(1, SelectMode.SelectRead) And (Client.Available = 0)))
                    Else
                        Return False
                    End If
                Catch
                    Return False
                End Try
            End Get
        End Property

        Private Sub ReceiveCallback(ByVal ar As IAsyncResult)

            Try
                Dim state As StateObject = CType(ar.AsyncState, StateObject)

                Dim tempsocket As Socket
                tempsocket = state.workSocket

                Dim read As Integer = tempsocket.EndReceive(ar)
                If read > 0 Then
                    state.sb.Append(System.Text.Encoding.ASCII.GetString(state.buffer, 0, read))

                    ReDim DataBuff(read - 1)

                    Array.Copy(state.buffer, DataBuff, read)

                    AddData(DataBuff)

                    ' The next receive is posted once the data is handed on, since it reuses the
                    ' buffer and DataBuff.
                    tempsocket.BeginReceive(state.buffer, 0, StateObject.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf Me.ReceiveCallback), state)

                Else
                    ' A zero-byte receive means the peer closed the connection; the text collected so
                    ' far is kept and waiters on receiveDone are released. No new receive is started.
                    If state.sb.Length > 1 Then
                        response = state.sb.ToString()
                    End If
                    receiveDone.Set()
                End If
            Catch ex As Exception
                ' The receive ended in an error, such as the socket being disconnected while it
                ' was pending; the receive loop ends here.
            End Try
        End Sub

        Private DataBuff() As Byte = New Byte(0) {}

    End Class

    Public Class UDP

        ' Broadcast receiver for UDP device
        '
        ' Simple Usage:
        '   UDP.UDP_Open(port used by device, port defined as receive port by device) 'opens the connection
        ' Retrieve data by using the Readavailable or readavailable_string function.
        ' Send data by useCan be adjusted by addind a framing as parameter, 
        '               implemented framings: None,Stx/Etx,Cola B => see the framingtypes enumerator
        '
        ' NOTE:  A line can be added to the airdiscovery module to let the timer enable/disable the listening
        '       
        '  Sending commands is limited by the max size of 1 telegram but is the most safe way to communicate

        Private Shared CB As Concurrent.ConcurrentQueue(Of Byte()) = New Concurrent.ConcurrentQueue(Of Byte())

        Private retval() As Byte

        Public Event NewDataAvailable()


        Private _udp_started As Boolean = False

        Public ReadOnly Property UDP_Started As Boolean
            Get
                Return _udp_started
            End Get
        End Property


        Public ReadOnly Property available As Integer
            Get
                Return CB.Count()
            End Get
        End Property

        Public Function Readavailable() As Byte()
            If CB.Count > 0 Then

                CB.TryDequeue(retval)

                Return retval
            Else
                Return Nothing
            End If
        End Function
        Public Function Readavailable_string() As String


            If CB.Count > 0 Then

                CB.TryDequeue(retval)
                Return System.Text.Encoding.ASCII.GetString(retval)
            Else
                Return Nothing

            End If
        End Function

        Private Sub AddData(input As Byte())

            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()

        End Sub

        Public Function UDP_open(ByVal Destinationport As Integer, ByVal Localport As Integer) As Boolean

            ' Localport is the local port the socket binds to; Destinationport is the port
            ' broadcasts are sent to.
            If Ethernet.DestinationPort <> Destinationport Or Ethernet.LocalPort <> Localport Then
                Ethernet.LocalPort = Localport
                Ethernet.DestinationPort = Destinationport
            End If

            ' True only when the socket was built.
            _udp_started = InitializeEP()
            Return _udp_started
        End Function

        Public Function UDP_Close()

            Try
                If Ethernet.UDPlistener IsNot Nothing Then
                    Ethernet.UDPlistener.Close()
                End If
                Ethernet.UDPlistener = Nothing
                _udp_started = False
                Return True
            Catch
                Return False
            End Try

        End Function


        Public Function Send_BroadcastMessage(ByVal Messagebytes() As Byte)

            If Ethernet.EP Is Nothing Then
                If InitializeEP() = False Then
                    Return False
                End If

            End If

            Try
                Ethernet.UDPlistener.Send(Messagebytes, Messagebytes.Length, Ethernet.EP)
                Return True

            Catch
                ' After a failed send the socket is rebuilt after 100 ms and the send is tried
                ' once more. A failure on that retry is not caught here and reaches the caller.
                Thread.Sleep(100)
                If InitializeEP() Then
                    Ethernet.UDPlistener.Send(Messagebytes, Messagebytes.Length, Ethernet.EP)
                    Return True
                Else
                    Return False
                End If
            End Try

        End Function
        Public Function Send_BroadcastMessage(ByVal Message As String)

            If Ethernet.EP Is Nothing Then
                If InitializeEP() = False Then
                    Return False
                End If

            End If

            Try
                ' ASCII gives one byte per character, so the string length is used as the byte
                ' count.
                Ethernet.UDPlistener.Send(System.Text.Encoding.ASCII.GetBytes(Message), Message.Length, Ethernet.EP)
                Return True

            Catch
                Thread.Sleep(100)
                If InitializeEP() Then
                    Ethernet.UDPlistener.Send(System.Text.Encoding.ASCII.GetBytes(Message), Message.Length, Ethernet.EP)
                    Return True
                Else
                    Return False
                End If
            End Try

        End Function

        Friend Class UdpState
            Friend Sub New(ByVal c As UdpClient, ByVal e As IPEndPoint)
                Me.c = c
                Me.e = e
            End Sub
            Friend c As UdpClient
            Friend e As IPEndPoint
        End Class

        Private Function InitializeEP() As Boolean

            Try

                ' The old socket is closed first so its local port is free to be bound again.
                If Ethernet.UDPlistener IsNot Nothing Then
                    Ethernet.UDPlistener.Close()
                    Ethernet.UDPlistener = Nothing
                End If

                Ethernet.UDPlistener = New UdpClient(Ethernet.LocalPort)
                Ethernet.EP = New IPEndPoint(IPAddress.Broadcast, Ethernet.DestinationPort)

                Ethernet.state = New UdpState(Ethernet.UDPlistener, Ethernet.EP)

                Ethernet.UDPlistener.BeginReceive(AddressOf DataReceived, Ethernet.state)

                Return True


            Catch ex As SocketException

                Return False

            Catch
                Return False
            End Try

        End Function

        Private Sub DataReceived(ByVal ar As IAsyncResult)

            Try

                Dim c As UdpClient = CType(ar.AsyncState, UdpState).c

                Dim e As IPEndPoint = CType(ar.AsyncState, UdpState).e

                ' EndReceive fills the local e with the sender's endpoint; the broadcast endpoint
                ' stored in the state stays unchanged.
                Dim receiveBytes As [Byte]() = c.EndReceive(ar, e)

                AddData(receiveBytes)
                ' The next receive is only posted after a datagram arrives. Any exception,
                ' including the one raised once UDP_Close disposes the socket, ends the receive
                ' loop without a trace.
                c.BeginReceive(New AsyncCallback(AddressOf DataReceived), ar.AsyncState)

            Catch ex As Exception


            End Try

        End Sub

        
    End Class

    Public Class NICinfo

        ' Adaptername as retrieved from Leaseconnection Nics. Perfect match with adapter name as generated by windows
        Public Adaptername As String
        
        ' Ip address as retrieved from Leaseconnection Nics
        Public IPaddress As String

        'MAC address as reported by the adapter
        Public MACaddress As String

        ' type of Nic, PCI, USB etc
        Public NICtype As String

        ' dhcp enabled on the selected adapter
        Public DHCPenabled As Boolean

        ' Connection active
        Public AdapterActive As Boolean

        ' Adapter speed (receiving)
        Public AdapterSpeed As Long

        Public SubnetMask As String

        Public Function GetAssignedIPAddresses() As System.Net.IPAddress()
            Dim nics = NetworkInterface.GetAllNetworkInterfaces()
            Dim props = nics.Select(Function(net) net.GetIPProperties).ToArray
            Dim addresses = props.SelectMany(Function(prop) prop.UnicastAddresses.Select(Function(a) a.Address)).ToArray
            ' Loopback addresses are removed; IPv6 addresses stay in the result.
            Return addresses.Where(Function(a) Not System.Net.IPAddress.IsLoopback(a)).ToArray
        End Function

        ''' <summary>
        ''' Public shared function to retrieve all connected network adapters in the computer. Only works on xp and later (shared folder 2009)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetNICs() As NICinfo()

            Try

                Dim host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())

                Dim ip() As System.Net.IPAddress
                ip = host.AddressList
                Dim netInterfaceList() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()

                Dim NicList As New List(Of NICinfo)

                Dim i As Integer = 0
                Dim adapterUp As Boolean
                For Each netInterface As NetworkInterface In netInterfaceList

                    Dim dhcpEnabled As Boolean = False
                    Dim ips As System.Net.NetworkInformation.IPInterfaceProperties
                    ips = netInterface.GetIPProperties()

                    If netInterface.OperationalStatus = OperationalStatus.Up Then
                        adapterUp = True
                    Else
                        adapterUp = False
                    End If
                    Dim ips4 As System.Net.NetworkInformation.IPv4InterfaceProperties
                    ips4 = netInterface.GetIPProperties().GetIPv4Properties()

                    If Not IsNothing(ips4) Then
                        dhcpEnabled = ips4.IsDhcpEnabled

                    End If

                    NicList.Add(New NICinfo)

                    ' i always equals NicList.Count - 1 here, so this is the entry that was just
                    ' added.
                    With NicList.Item(i)

                        .Adaptername = netInterface.Description

                        ' The physical address is padded to 12 hex digits and split into six
                        ' pairs, so "001A2B3C4D5E" becomes "00:1A:2B:3C:4D:5E". An adapter with no
                        ' physical address gives "00:00:00:00:00:00", and for a longer address
                        ' only the first six pairs are kept.
                        Dim mac As String = netInterface.GetPhysicalAddress().ToString.PadLeft(12, "0"c)

                        Dim macString As String = ""
                        For n As Integer = 0 To 5
                            macString &= mac.Substring(n * 2, 2) & ":"
                        Next

                        macString = macString.Substring(0, macString.Length - 1)

                        .MACaddress = macString

                        .NICtype = netInterface.NetworkInterfaceType.ToString

                        Dim ipv4 = ips.UnicastAddresses.Where(Function(u) u.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).ToList()
                        If ipv4.Count > 0 Then

                            ' Only the last IPv4 unicast address of the adapter is kept.
                            .IPaddress = ipv4(ipv4.Count - 1).Address.ToString

                        Else
                            .IPaddress = "0.0.0.0"
                        End If

                        .DHCPenabled = dhcpEnabled
                        .AdapterActive = adapterUp
                        .AdapterSpeed = netInterface.Speed

                        ' Each pass overwrites SubnetMask, so the last IPv4 unicast entry decides
                        ' its value.
                        For Each uipInformation As UnicastIPAddressInformation In ipv4

                            If Not IsNothing(uipInformation.IPv4Mask) Then

                                .SubnetMask = uipInformation.IPv4Mask.ToString

                            Else
                                .SubnetMask = Nothing
                            End If

                        Next

                    End With

                    i += 1
                Next

                Return NicList.ToArray

            Catch
                ' On any failure Nothing is returned, not an empty array.
                Return Nothing
            End Try


        End Function

    End Class

   
End Class
