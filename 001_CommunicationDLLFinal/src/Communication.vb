' Wraps four transports behind one receive pattern: TCP server and client, UDP broadcast, a serial
' port, and a USB device via LibUsbDotNet. Each receive path puts byte arrays, or ClientMessage
' records for the server, onto a ConcurrentQueue and raises NewDataAvailable, and callers drain
' that queue with Readavailable while available reports its length. The TCP server runs on Shared
' state: a listener, a connection list guarded by SyncLock, and a long-running monitor task whose
' MonitorInfo state object is how the other methods reach that list. Accept callbacks add
' connections, per-connection async reads fill byte queues, and the monitor task turns those bytes
' into messages and prunes dead clients. UDP, serial and USB each keep one Shared socket, port or
' device that must be opened before sending. NICinfo and getDevices query the machine for network
' adapters and USB devices.
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Threading.Tasks
Imports System.Math
Imports System.Windows.Forms
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports System.Linq
Imports System.Management
Imports System

''' <summary>
''' Holds no state of its own; each transport is a nested class with its own queue and event.
''' </summary>
Public Class Communication

    ''' <summary>
    ''' The UDP socket, broadcast endpoint, receive state and both port numbers live here as Shared
    ''' fields, so every UDP instance works on the same socket.
    ''' </summary>
    Public Class Ethernet

#Region "module variables"


        ''' <summary>
        ''' Broadcast endpoint built by InitializeEP from DestinationPort; Send_BroadcastMessage
        ''' reads Nothing here as "not yet initialised".
        ''' </summary>
        Shared EP As System.Net.IPEndPoint
        ''' <summary>
        ''' The single UdpClient bound to LocalPort, used both to send broadcasts and to receive;
        ''' InitializeEP closes and replaces it, and UDP_Close sets it to Nothing.
        ''' </summary>
        Shared UDPlistener As System.Net.Sockets.UdpClient
        ''' <summary>
        ''' Passed as AsyncState to BeginReceive so DataReceived can find the socket it must end and
        ''' re-arm.
        ''' </summary>
        Shared state As Ethernet.UDP.UdpState
        ''' <summary>
        ''' UDP_open overwrites both ports.
        ''' </summary>
        Shared LocalPort As Integer = &H77FE
        ''' <summary>
        ''' Read only when InitializeEP builds the endpoint, so a new value takes effect only when
        ''' the socket is rebuilt.
        ''' </summary>
        Shared DestinationPort As Integer = &H77FF
#End Region

#Region "Helper methods"
        ''' <summary>
        ''' Compares the two addresses on the bits of the OR of both masks, so whichever mask is
        ''' longer decides. Parse throws on a malformed string, and only the first four address
        ''' bytes are read.
        ''' </summary>
        Public Shared Function IsSameSubnet(IPHost As String, SubnetHost As String, IPGuest As String, SubnetGuest As String) As Boolean

            Dim HostIP As System.Net.IPAddress = System.Net.IPAddress.Parse(IPHost)
            ' ToUInt32 uses the machine's byte order, but all four values are built the same way,
            ' so the bitwise comparison is unaffected.
            Dim HostIPValue As Long = BitConverter.ToUInt32(HostIP.GetAddressBytes(), 0)
            Dim HostSN As System.Net.IPAddress = System.Net.IPAddress.Parse(SubnetHost)
            Dim HostSNValue As Long = BitConverter.ToUInt32(HostSN.GetAddressBytes(), 0)
            Dim GuestIP As System.Net.IPAddress = System.Net.IPAddress.Parse(IPGuest)
            Dim GuestIPValue As Long = BitConverter.ToUInt32(GuestIP.GetAddressBytes(), 0)
            Dim GuestSN As System.Net.IPAddress = System.Net.IPAddress.Parse(SubnetGuest)
            Dim GuestSNValue As Long = BitConverter.ToUInt32(GuestSN.GetAddressBytes(), 0)

            Dim network As Long = (HostSNValue Or GuestSNValue)

            If ((network And GuestIPValue) = (network And HostIPValue)) Then
                Return True
            End If
            Return False
        End Function


        ''' <summary>
        ''' Do not use this function!
        ''' </summary>
        <Obsolete("The IPaddress.Address class used in this function is obsolete and replaced in the .NET4 framework. Please use the IsSameSubnet function instead")>
        Public Shared Function IsSameSubnet_OLD(IPHost As String, SubnetHost As String, IPGuest As String, SubnetGuest As String) As Boolean

            ' Performs the same comparison as IsSameSubnet, but reads each address through the
            ' obsolete Address property instead of BitConverter.
            Dim HostIP As System.Net.IPAddress = System.Net.IPAddress.Parse(IPHost)
            Dim HostSN As System.Net.IPAddress = System.Net.IPAddress.Parse(SubnetHost)
            Dim GuestIP As System.Net.IPAddress = System.Net.IPAddress.Parse(IPGuest)
            Dim GuestSN As System.Net.IPAddress = System.Net.IPAddress.Parse(SubnetGuest)

            Dim network As Long = (HostSN.Address Or GuestSN.Address)

            If ((network And GuestIP.Address) = (network And HostIP.Address)) Then
                Return True
            End If
            Return False
        End Function




#End Region

#Region "TCP server"
        ''' <summary>
        ''' Every member is Shared, so there is one server per process. Server_start must have run
        ''' before Server_Send or any callback, since they all reach the connection list through
        ''' _ConnectionMontior.AsyncState.
        ''' </summary>
        Public Class TCP_server


#Region "Server Functions"

            Delegate Sub ActiveClientsChangedEventHandler()
            ''' <summary>
            ''' Rebuilt by UpdateActiveConnections in the same order as the connection list.
            ''' Server_Send relies on that order to pick a connection, and the array stays Nothing
            ''' until the first update.
            ''' </summary>
            Private Shared ActiveClientArray() As ConnectedClient
            Public Shared ReadOnly Property ActiveConnections() As Integer
                Get
                    ' Set at the end of each UpdateActiveConnections to the number of connections
                    ' that passed its probe.
                    Return _ActiveConnections
                End Get
            End Property
            Private Shared _ActiveConnections As Integer = 0
            Public Shared ReadOnly Property GetActiveClients() As ConnectedClient()
                Get
                    ' Returns the array built at the last update, not a live view; it is Nothing
                    ' before any client has connected.
                    Return ActiveClientArray
                End Get
            End Property
            ''' <summary>
            ''' Raised on whichever thread ran UpdateActiveConnections (the accept callback or the
            ''' monitor task), never marshalled to a UI thread.
            ''' </summary>
            Public Shared Event ActiveClientsChanged As ActiveClientsChangedEventHandler

#End Region

#Region "Read Functions"
            Delegate Sub NewDataAvailableEventHandler()
            Private Shared _ActiveClients As New List(Of ConnectedClient)
            ''' <summary>
            ''' The one list object handed to every MonitorInfo, so a reboot keeps the same list.
            ''' Every read or change of it is wrapped in SyncLock on the list.
            ''' </summary>
            Private Shared _Connections As New List(Of ConnectionInfo)
            ''' <summary>
            ''' Nothing means no server is running; Server_start and Server_stop branch on this.
            ''' </summary>
            Private Shared _Listener As TcpListener
            ''' <summary>
            ''' Besides running the monitor loop, this task's AsyncState is the shared MonitorInfo
            ''' that the other server methods read.
            ''' </summary>
            Private Shared _ConnectionMontior As Task
            Private Shared _ServerActive As Boolean

            Private Shared Retval As ClientMessage
            ''' <summary>
            ''' Filled by the monitor task, one ClientMessage per client per pass, and drained by
            ''' Readavailable.
            ''' </summary>
            Private Shared CB As New ConcurrentQueue(Of ClientMessage)
            ''' <summary>
            ''' Raised from the monitor task's thread, once per queued message.
            ''' </summary>
            Public Shared Event NewDataAvailable As NewDataAvailableEventHandler


            ''' <summary>
            ''' A default instance has a Nothing address and port 0; Server_Send reads port 0 as
            ''' "send to all clients".
            ''' </summary>
            Public Structure ConnectedClient
                Public IPadd As IPAddress
                Public RemotePort As Integer
            End Structure


            Public Shared ReadOnly Property ConnectionActive As Boolean
                Get
                    Return _ServerActive
                End Get
            End Property
            Public Shared ReadOnly Property available As Integer
                Get
                    Return CB.Count
                End Get
            End Property
            ''' <summary>
            ''' Holds the bytes one client sent since the previous monitor pass, so it can contain
            ''' several sends from the peer or only part of one.
            ''' </summary>
            Structure ClientMessage
                Dim ip As IPAddress
                Dim port As Integer
                Dim Message As Byte()
            End Structure
            ''' <summary>
            ''' Returns the oldest queued message, or a default ClientMessage with Nothing fields
            ''' when the queue is empty.
            ''' </summary>
            Public Shared Function Readavailable() As ClientMessage

                If (CB.Count > 0) Then
                    CB.TryDequeue(Retval)
                    Return Retval
                End If
                Return Nothing
            End Function
            ''' <summary>
            ''' Runs on the monitor task, so NewDataAvailable handlers run there too.
            ''' </summary>
            Private Shared Sub AddData(input As ClientMessage)
                CB.Enqueue(input)
                RaiseEvent NewDataAvailable()
            End Sub

#End Region

#Region "Start Method"
            ''' <summary>
            ''' Opens the listener on all interfaces. If a listener already exists, RebootServer
            ''' True stops it and its monitor task, which closes their clients, and builds a new
            ''' listener and monitor task over the same connection list; RebootServer False returns
            ''' False and changes nothing.
            ''' </summary>
            Public Shared Function Server_start(Port As Integer, Optional ByVal RebootServer As Boolean = True) As Boolean
                ' A SocketException from binding on the first-start path shows a message box; any
                ' other failure there returns False.
                Try
                    Trace.WriteLine("start server by Talvenor")
                    ' First start: bind on every interface, create and start the monitor task,
                    ' then begin accepting, in that order.
                    If (_Listener Is Nothing) Then
                        _Listener = New TcpListener(IPAddress.Any, Port)
                        _Listener.Start()
                        Try
                            Trace.WriteLine("test start initial loop")
                            ' The MonitorInfo given as task state is the object Server_stop,
                            ' Server_Send and the callbacks reach through
                            ' _ConnectionMontior.AsyncState, so the task is made before the first
                            ' accept starts.
                            _ConnectionMontior = New Task(AddressOf DoMonitorConnections, New MonitorInfo(_Listener, _Connections), TaskCreationOptions.LongRunning)
                            _ConnectionMontior.Start()

                        Catch ex As Exception
                            Trace.WriteLine(ex)

                        End Try
                        ' Starts the accept chain; DoAcceptClient re-arms it after every accepted
                        ' client.
                        ListenForNewClient()

                        _ServerActive = True
                        Return True
                    Else
                        If (RebootServer) Then
                            Try
                                ' The running listener and monitor are stopped first, so the port
                                ' is free again and the old monitor has closed its clients and
                                ' ended before the new one starts.
                                CType(_ConnectionMontior.AsyncState, MonitorInfo).Cancel = True
                                _Listener.Stop()
                                ' Returns only after DoMonitorConnections sees Cancel on its next
                                ' pass, closes every client and leaves.
                                _ConnectionMontior.Wait()
                                _Listener = Nothing
                                _Listener = New TcpListener(IPAddress.Any, Port)
                                _Listener.Start()
                                Try
                                    Trace.WriteLine("test rebootserver loop")
                                    _ConnectionMontior = New Task(AddressOf DoMonitorConnections, New MonitorInfo(_Listener, _Connections), TaskCreationOptions.LongRunning)
                                    _ConnectionMontior.Start()

                                Catch ex As Exception
                                    Trace.WriteLine(ex)

                                End Try
                                ListenForNewClient()

                                _ServerActive = True
                                Return True

                            Catch

                                ' Any failure on the reboot path, including a taken port, lands
                                ' here, so the outer SocketException message box is not shown;
                                ' the old server is stopped by then.
                                _ServerActive = False
                                Return False
                            End Try


                        Else
                            ' A running server is left as it is when RebootServer is False.
                            Return False
                        End If

                    End If

                Catch ex As Net.Sockets.SocketException
                    ' Shown only for the first-start path, since the reboot path has its own
                    ' Catch.
                    MessageBox.Show("Port is opened by another application", "Socket exception", MessageBoxButtons.OK)
                    Return False

                Catch

                    Return False
                End Try
            End Function


#End Region


#Region "stop method"
            ''' <summary>
            ''' Sets Cancel and stops the listener, but does not wait for the monitor task, which
            ''' closes and clears the connections afterwards on its own thread. Returns False when
            ''' no server is running.
            ''' </summary>
            Public Shared Function Server_stop() As Boolean
                Try
                    If Not (_Listener Is Nothing) Then
                        ' Cancel is set before Stop, so the accept callback that Stop completes
                        ' sees Cancel and returns before calling EndAcceptTcpClient.
                        CType(_ConnectionMontior.AsyncState, MonitorInfo).Cancel = True
                        _Listener.Stop()
                        ' Clearing the field lets the next Server_start take the first-start path,
                        ' which replaces the task and its MonitorInfo.
                        _Listener = Nothing
                        _ServerActive = False
                        Return True
                    Else
                        Return False
                    End If
                Catch
                    Return False
                End Try

            End Function
#End Region

#Region "server send"
            ''' <summary>
            ''' Text is ASCII-encoded, so characters outside that range are sent as '?'. With Cl
            ''' omitted, its RemotePort is 0, which equals Nothing for an Integer, so the text goes
            ''' to every connected client; otherwise it goes only to the connection matching Cl.
            ''' Write errors are not caught here and reach the caller.
            ''' </summary>
            Public Shared Sub Server_Send(ByVal message As String, Optional ByVal Cl As ConnectedClient = Nothing)
                If Cl.RemotePort = Nothing Then
                    Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
                    ' Needs Server_start to have created the monitor task, whose state object
                    ' holds the list.
                    Dim NFO As MonitorInfo = CType(_ConnectionMontior.AsyncState, MonitorInfo)

                    ' A copy taken under the lock is walked, since the accept callback and the
                    ' monitor task change the list, and no lock is held while writing.
                    Dim Snapshot As ConnectionInfo()
                    SyncLock NFO.Connections
                        Snapshot = NFO.Connections.ToArray()
                    End SyncLock
                    For Each C In Snapshot
                        If C.Client.Connected = True Then
                            C.Client.GetStream.Write(data, 0, data.Length)
                        End If
                    Next

                Else

                    Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
                    Dim NFO As MonitorInfo = CType(_ConnectionMontior.AsyncState, MonitorInfo)

                    ' The position of Cl in ActiveClientArray, matched by address and port, is
                    ' used as the index into Connections; the two line up only while no connection
                    ' was added or removed since the last UpdateActiveConnections. Before the
                    ' first update the array is Nothing and nothing is sent. Both are read together
                    ' under the lock.
                    Dim Snapshot As ConnectionInfo()
                    Dim num As Integer
                    SyncLock NFO.Connections
                        Snapshot = NFO.Connections.ToArray()
                        num = If(ActiveClientArray Is Nothing, -1, Array.IndexOf(ActiveClientArray, Cl))
                    End SyncLock
                    ' Example: ActiveClientArray has three entries and Cl is at index 2, but one
                    ' client has since been removed so the snapshot holds two; index 2 fails the
                    ' bound and nothing is sent.
                    If num <= Snapshot.Length - 1 And num > -1 Then
                        If Snapshot(num).Client.Connected = True Then
                            Snapshot(num).Client.GetStream.Write(data, 0, data.Length)
                        End If
                    End If
                End If
            End Sub

#End Region

#Region "connection monitor"
            ''' <summary>
            ''' Each pending accept gets its own ConnectionInfo tied to the listener current at that
            ''' moment, which DoAcceptClient later compares against MonitorInfo.Listener.
            ''' </summary>
            Private Shared Sub ListenForNewClient()
                Dim NFO As New ConnectionInfo(_Listener)
                _Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, NFO)
            End Sub
            ''' <summary>
            ''' Runs on a pool thread when a client arrives or the listener is stopped. It finishes
            ''' the accept, adds the connection to the list, arms the next accept, refreshes the
            ''' client array, and only then starts the read chain for the new connection.
            ''' </summary>
            Private Shared Sub DoAcceptClient(result As IAsyncResult)
                Dim NMI As MonitorInfo = CType(_ConnectionMontior.AsyncState, MonitorInfo)
                ' Cancel ends the accept chain after Server_stop; the accept of a listener that was
                ' stopped before a restart finds another listener in MonitorInfo and ends too.
                If NMI.Listener IsNot CType(result.AsyncState, ConnectionInfo).Listener OrElse NMI.Cancel Then
                    Exit Sub ' Server stop was called probably
                End If

                Dim NCI As ConnectionInfo = CType(result.AsyncState, ConnectionInfo)
                NCI.AcceptClient(result)
                ' Added only once its Client is set, since the monitor pass reads it at once.
                SyncLock NMI.Connections
                    NMI.Connections.Add(NCI)
                End SyncLock
                ' The next accept is armed before the refresh and the read start, so further
                ' clients can connect while this callback continues.
                ListenForNewClient()

                Dim remoteEP As IPEndPoint = CType(NCI.Client.Client.RemoteEndPoint, IPEndPoint)
                Trace.WriteLine("New Client at: " & remoteEP.Address.ToString & ":" & remoteEP.Port.ToString)
                UpdateActiveConnections()


                ' Reading starts after the refresh; bytes the client sends meanwhile wait in the
                ' socket's receive buffer.
                NCI.AwaitData()
            End Sub
            ''' <summary>
            ''' Loop of the monitor task. Each pass snapshots the list, drains each live client's
            ''' byte queue into one ClientMessage, and collects disconnected or failing clients for
            ''' removal. It then pauses about 1 ms. Once Cancel is seen, it closes every client
            ''' still listed, empties the list and publishes the empty client array.
            ''' </summary>
            Private Shared Sub DoMonitorConnections()
                Try
                    ' _ConnectionMontior already refers to this task, because it is assigned
                    ' before Start is called.
                    Dim NMI As MonitorInfo = CType(_ConnectionMontior.AsyncState, MonitorInfo)

                    Do

                        Try
                            Dim ClearList As New List(Of ConnectionInfo)
                            ' A copy taken under the lock is walked, so the accept callback can add
                            ' meanwhile and no lock is held while NewDataAvailable is raised.
                            Dim Snapshot As ConnectionInfo()
                            SyncLock NMI.Connections
                                Snapshot = NMI.Connections.ToArray()
                            End SyncLock

                            For Each NCI As ConnectionInfo In Snapshot
                                Try
                                    ' RemoteEndPoint throws for a closed socket; that lands in the
                                    ' Catch below and marks the client for removal.
                                    Dim remoteEP As IPEndPoint = CType(NCI.Client.Client.RemoteEndPoint, IPEndPoint)

                                    If NCI.Client.Connected Then
                                        ' Count is read without the lock; a stale value only moves
                                        ' the bytes to the next pass.
                                        If NCI.DataQueue.Count > 0 Then
                                            Trace.WriteLine("Current Client at: " & remoteEP.Address.ToString & ":" & remoteEP.Port.ToString)
                                            Trace.WriteLine("In buffer" & NCI.DataQueue.Count & " Bytes")
                                            Dim receivedBytes As New List(Of Byte)
                                            ' Held while draining, because DoReadData enqueues
                                            ' into the same queue from its own thread.
                                            SyncLock NCI.DataQueue
                                                While (NCI.DataQueue.Count > 0)
                                                    receivedBytes.Add(NCI.DataQueue.Dequeue())
                                                End While
                                            End SyncLock
                                            Dim clientMessage As New ClientMessage

                                            If receivedBytes.Count > 0 Then
                                                clientMessage.ip = remoteEP.Address
                                                clientMessage.port = remoteEP.Port
                                                clientMessage.Message = receivedBytes.ToArray
                                                AddData(clientMessage)

                                            End If

                                        End If
                                    Else
                                        ' Connected turns False after DoReadData closes the client
                                        ' on a 0-byte read or a socket operation fails.
                                        ClearList.Add(NCI)
                                    End If

                                Catch ex As Exception
                                    Trace.WriteLine(ex)
                                    ClearList.Add(NCI)
                                End Try
                            Next

                            ' Dead connections are removed after the For Each, under the lock.
                            If ClearList.Count > 0 Then
                                SyncLock NMI.Connections
                                    While (ClearList.Count > 0)
                                        NMI.Connections.Remove(ClearList(0))
                                        ClearList.RemoveAt(0)
                                    End While
                                End SyncLock
                                UpdateActiveConnections()
                            End If

                            ' Waiting on its own running task cannot succeed, so this acts as a 1
                            ' ms timed pause between passes.
                            _ConnectionMontior.Wait(1)
                        Catch ex As Exception
                            Trace.WriteLine(ex)
                        End Try
                    Loop Until NMI.Cancel

                    SyncLock NMI.Connections
                        For Each NCI In NMI.Connections
                            ' Closing the client makes its pending BeginRead complete, which ends
                            ' that connection's read chain.
                            NCI.Client.Close()
                            Trace.WriteLine("CLient close")
                        Next NCI

                        NMI.Connections.Clear()
                    End SyncLock
                    UpdateActiveConnections()
                Catch ex As Exception
                    Trace.WriteLine(ex)
                End Try
            End Sub
            ''' <summary>
            ''' Probes each listed connection with a zero-byte non-blocking send. A socket error
            ''' other than WouldBlock, a client no longer connected, or any exception removes that
            ''' connection from the list. The remote endpoints of the rest become ActiveClientArray,
            ''' in list order, and their count becomes ActiveConnections.
            ''' </summary>
            Private Shared Sub UpdateActiveConnections()
                ' Provisional value; it is replaced under the lock by the number of connections
                ' that pass the probe.
                _ActiveConnections = _Connections.Count

                Dim ActiveClients As New List(Of ConnectedClient)
                ' CL is a structure, so Add stores a copy and reusing CL for the next client
                ' leaves earlier entries unchanged.
                Dim CL As ConnectedClient = Nothing
                Dim NFO As MonitorInfo = CType(_ConnectionMontior.AsyncState, MonitorInfo)


                ' The accept callback and the monitor task both run this, so the list is locked
                ' until the array is set, and the event is raised after the lock.
                SyncLock NFO.Connections
                    ' ToList iterates over a copy, because entries are removed from the real list
                    ' inside this loop and changing a list during For Each over it throws.
                    For Each NCI As ConnectionInfo In NFO.Connections.ToList()
                        Try
                            Dim sock As Socket = NCI.Client.Client
                            ' The socket's blocking mode is saved here and restored in Finally, so
                            ' the probe leaves the socket as the read chain expects it.
                            Dim blockingState = sock.Blocking

                            Try
                                Dim tmp As Byte() = New Byte(0) {}

                                sock.Blocking = False
                                ' Sends no data; it only makes the socket report its state.
                                ' WouldBlock still counts as connected.
                                sock.Send(tmp, 0, SocketFlags.None)
                            Catch e As SocketException
                                If e.SocketErrorCode <> SocketError.WouldBlock Then
                                    Trace.WriteLine("Disconnected: error code: " & e.NativeErrorCode)
                                    NFO.Connections.Remove(NCI)
                                End If
                            Finally
                                sock.Blocking = blockingState
                            End Try
                            ' Connected reflects the outcome of the last socket operation, which
                            ' includes the probe just made.
                            If NCI.Client.Connected Then
                                Dim remoteEP As IPEndPoint = CType(NCI.Client.Client.RemoteEndPoint, IPEndPoint)
                                CL.IPadd = remoteEP.Address
                                CL.RemotePort = remoteEP.Port
                                ActiveClients.Add(CL)
                                Trace.WriteLine("Current active client :" & remoteEP.Address.ToString & ":" & remoteEP.Port.ToString)
                            Else
                                NFO.Connections.Remove(NCI)
                            End If


                        Catch ex As Exception
                            Trace.WriteLine(ex)
                            NFO.Connections.Remove(NCI)
                        End Try

                    Next

                    _ActiveConnections = ActiveClients.Count
                    ActiveClientArray = ActiveClients.ToArray
                End SyncLock
                ' Raised after the lock is released, so handlers may call back into the server
                ' without waiting on the list.
                RaiseEvent ActiveClientsChanged()
            End Sub
#End Region

#Region "Class Helpers"


            ''' <summary>
            ''' State object of the monitor task, reached by reference from every callback. Cancel
            ''' is a plain property written by Server_start or Server_stop and read by the monitor
            ''' loop and accept callbacks.
            ''' </summary>
            Private Class MonitorInfo
                Public Property Cancel As Boolean
                Private _Connections As List(Of ConnectionInfo)
                Private _Listener As TcpListener
                Public ReadOnly Property Connections As List(Of ConnectionInfo)
                    Get
                        Return _Connections
                    End Get
                End Property
                Public ReadOnly Property Listener As TcpListener
                    Get
                        Return _Listener
                    End Get
                End Property
                ''' <summary>
                ''' Stores the given list reference, so every MonitorInfo built from _Connections
                ''' works on the same list.
                ''' </summary>
                Public Sub New(listener As TcpListener, connectionInfoList As List(Of ConnectionInfo))
                    _Listener = listener
                    _Connections = connectionInfoList
                End Sub
            End Class

            ''' <summary>
            ''' One accepted connection: its TcpClient and stream, a read buffer, and a byte queue
            ''' that DoReadData fills and the monitor task empties.
            ''' </summary>
            Private Class ConnectionInfo
                Private _Listener As TcpListener
                Private _Client As TcpClient
                Private _Stream As NetworkStream
                Private _DataQueue As Queue(Of Byte)
                Private _LastReadLength As Integer
                Private _Buffer As Byte()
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
                Public Sub New(listener As TcpListener)
                    ' VB array bounds are inclusive, so this buffer has 1025 bytes, the most one
                    ' read can return.
                    _Buffer = New Byte(1024) {}
                    _Listener = listener
                    _DataQueue = New Queue(Of Byte)
                End Sub
                ''' <summary>
                ''' _Stream is set only when the accepted client comes back connected.
                ''' </summary>
                Public Sub AcceptClient(result As IAsyncResult)
                    _Client = _Listener.EndAcceptTcpClient(result)
                    If _Client IsNot Nothing AndAlso _Client.Connected Then
                        _Stream = _Client.GetStream
                    End If
                End Sub
                ''' <summary>
                ''' Keeps one read outstanding; DoReadData re-arms it after each read that returned
                ''' data.
                ''' </summary>
                Public Sub AwaitData()
                    _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf DoReadData, Me)
                End Sub

                ''' <summary>
                ''' Completion callback on a pool thread. It ends the read, copies the bytes under
                ''' the queue lock, then re-arms or closes the client. On an exception it sets
                ''' LastReadLength to -1 and the read chain for this client stops.
                ''' </summary>
                Private Sub DoReadData(result As IAsyncResult)
                    Dim info As ConnectionInfo = CType(result.AsyncState, ConnectionInfo)
                    Try
                        If (info.Stream IsNot Nothing) AndAlso (info.Stream.CanRead) Then
                            info._LastReadLength = info.Stream.EndRead(result)
                            If (info._LastReadLength > 0) Then
                                Dim remoteEP As IPEndPoint = CType(info.Client.Client.RemoteEndPoint, IPEndPoint)
                                Trace.WriteLine(remoteEP.Address)
                                Trace.WriteLine("in stream buffer" & info._LastReadLength & " Bytes")

                            End If
                            ' The monitor task takes from the same queue, so both lock it.
                            SyncLock info._DataQueue
                                ' _LastReadLength here is the same field as info._LastReadLength,
                                ' because AwaitData passes Me as the state object.
                                For i As Integer = 0 To _LastReadLength - 1
                                    info._DataQueue.Enqueue(info._Buffer(i))
                                Next
                            End SyncLock
                            ' A read of 0 bytes means the peer closed; the monitor pass then drops the client.
                            If info._LastReadLength > 0 Then info.AwaitData() Else info.Client.Close()
                        Else
                            Trace.WriteLine("info client close on read")
                            info.Client.Close()
                        End If

                    Catch ex As Exception
                        Trace.WriteLine(ex)
                        info._LastReadLength = -1
                    End Try
                End Sub

                ''' <summary>
                ''' Writes ASCII text to this connection only when its stream was opened.
                ''' </summary>
                Private Sub SendMessage(message As String)
                    If _Stream IsNot Nothing Then
                        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
                        Stream.Write(data, 0, data.Length)
                    End If
                End Sub
            End Class

#End Region

        End Class


#End Region

#Region "TCP client"


        ''' <summary>
        ''' One instance per outgoing connection. Received chunks are queued per instance, but the
        ''' connection flag is Shared, so every instance reports the same ConnectionActive.
        ''' </summary>
        Public Class TCP_client
#Region "read functions"
            Private _Connection As ConnectionInfo
            Private _ServerAddress As IPAddress
            Delegate Sub NewDataAvailableEventHandler()
            Private CB As New ConcurrentQueue(Of Byte())
            Private retval() As Byte
            Public Event NewDataAvailable As NewDataAvailableEventHandler
            ''' <summary>
            ''' Written by ConnectionInfo when a connect succeeds and when a read ends, and by
            ''' Client_Disconnect.
            ''' </summary>
            Private Shared _ConnectionActive As Boolean = False
            Public ReadOnly Property ConnectionActive As Boolean
                Get
                    Return _ConnectionActive
                End Get
            End Property
            Public ReadOnly Property Available As Integer
                Get
                    Return CB.Count
                End Get
            End Property
            ''' <summary>
            ''' Each array is the data of one completed socket read, so the sender's message
            ''' boundaries are not preserved. Returns Nothing when the queue is empty.
            ''' </summary>
            Public Function Readavailable() As Byte()

                If CB.Count > 0 Then
                    CB.TryDequeue(retval)
                    Return retval

                End If
                Return Nothing
            End Function
            ''' <summary>
            ''' Runs on the read callback's thread, so NewDataAvailable handlers run there as well.
            ''' </summary>
            Private Sub AddData(input() As Byte)
                Me.CB.Enqueue(input)
                RaiseEvent NewDataAvailable()
            End Sub

#End Region

#Region "client connect"
            ''' <summary>
            ''' Connect failures are handled inside ConnectionInfo's constructor with a message box;
            ''' _Stream is then Nothing, AwaitData does nothing, and this returns False.
            ''' </summary>
            Public Function Client_Connect(IP As IPAddress, port As Integer) As Boolean
                Try
                    ' A connection still open from an earlier call is closed first.
                    If _Connection IsNot Nothing Then Client_Disconnect()
                    ' The constructor connects synchronously, so this call blocks until the
                    ' connection succeeds or fails.
                    _Connection = New ConnectionInfo(IP, port, AddressOf InvokeAppendOutput)
                    _Connection.AwaitData()
                    Return _Connection.Stream IsNot Nothing
                Catch
                    Return False
                End Try

            End Function
#End Region

#Region "Client disconnect"
            ''' <summary>
            ''' When no connection exists, _Connection.Close throws, the Catch returns False and the
            ''' Shared flag is left unchanged.
            ''' </summary>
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
#End Region

#Region "send message"
            ''' <summary>
            ''' Handed to ConnectionInfo as its append action and invoked once per completed read.
            ''' </summary>
            Private Sub InvokeAppendOutput(message() As Byte)
                AppendOutput(message)
            End Sub
            ''' <summary>
            ''' Sends ASCII text only when a connection with an open stream exists; any exception,
            ''' including a failed write, ends in the "Connection to host is lost" message box.
            ''' </summary>
            Public Sub SendString(Message As String)

                Try

                    If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then
                        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(Message)
                        _Connection.Stream.Write(data, 0, data.Length)
                    Else
                        ' Only the flag changes here; the connection object stays until
                        ' Client_Disconnect or the next Client_Connect.
                        If _Connection.Client.Connected = False Then _ConnectionActive = False
                    End If
                Catch
                    MessageBox.Show("Connection to host is lost", "Send error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try
            End Sub
            Private Sub AppendOutput(message() As Byte)
                AddData(message)
            End Sub
#End Region

#Region "Class helpers"


            ''' <summary>
            ''' Opens the TCP connection in its constructor and runs an async read chain that hands
            ''' each received chunk to the append action. It sets and clears TCP_client's Shared
            ''' connection flag.
            ''' </summary>
            Private Class ConnectionInfo
                Private _AppendMethod As Action(Of Byte())
                Private _Client As TcpClient
                Private _Stream As NetworkStream
                Private _LastReadLength As Integer
                Private _Buffer As Byte()
                Public ReadOnly Property AppendMethod As Action(Of Byte())
                    Get
                        Return _AppendMethod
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
                Public ReadOnly Property LastReadLength As Integer
                    Get
                        Return _LastReadLength
                    End Get
                End Property

                Public Sub New(address As IPAddress, port As Integer, append As Action(Of Byte()))

                    ' The inclusive upper bound gives 65536 bytes per read.
                    _Buffer = New Byte(&HFFFF) {}
                    Try
                        _AppendMethod = append
                        _Client = New TcpClient()
                        _Client.Connect(address, port)
                        _Stream = _Client.GetStream
                        Ethernet.TCP_client._ConnectionActive = True

                    Catch

                        ' After this message box _Stream stays Nothing, which AwaitData and
                        ' Client_Connect both check.
                        MessageBox.Show("Host refused connection", "Connection to " & address.ToString & " failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End Sub
                Public Sub AwaitData()
                    If _Stream IsNot Nothing Then
                        ' Clearing does not change what is delivered, since DoReadData copies only
                        ' the bytes this read returned.
                        System.Array.Clear(Me._Buffer, 0, Me._Buffer.Length)
                        _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf DoReadData, Me)
                    End If
                End Sub
                ''' <summary>
                ''' A read still pending after Close completes into DoReadData, which finds _Stream
                ''' Nothing and does not re-arm.
                ''' </summary>
                Public Sub Close()
                    If _Client IsNot Nothing Then
                        _Client.Close()
                    End If
                    _Client = Nothing
                    _Stream = Nothing
                End Sub

                Private Sub DoReadData(result As IAsyncResult)
                    Dim info As ConnectionInfo = CType(result.AsyncState, ConnectionInfo)
                    Try
                        If (info._Stream IsNot Nothing) AndAlso (info._Stream.CanRead) Then
                            info._LastReadLength = info._Stream.EndRead(result)
                            If (info._LastReadLength > 0) Then
                                ' The array is sized to the read, for example 10 bytes read gives
                                ' data(9), ten elements, so no stale buffer bytes are passed on.
                                Dim data(info._LastReadLength - 1) As Byte
                                Array.Copy(info._Buffer, data, info._LastReadLength)
                                info._AppendMethod.Invoke(data)
                            End If
                            ' A read of 0 bytes means the server closed the connection.
                            If info._LastReadLength > 0 Then info.AwaitData() Else Ethernet.TCP_client._ConnectionActive = False
                        End If
                    Catch ex As Exception
                        ' Any read failure ends the chain and clears the Shared flag without
                        ' closing the client.
                        info._LastReadLength = -1
                        Ethernet.TCP_client._ConnectionActive = False
                    End Try
                End Sub

            End Class

#End Region

        End Class


#End Region

#Region "UDP"
        ''' <summary>
        ''' The socket, endpoint and receive queue are Shared, so data received on the socket shows
        ''' up through any instance's Readavailable. Only the started flag is per instance, and
        ''' NewDataAvailable fires on the instance whose InitializeEP started the receive loop.
        ''' </summary>
        Public Class UDP
            Private _udp_started As Boolean
            Private retval() As Byte
            Delegate Sub NewDataAvailableEventHandler()
            Public Event NewDataAvailable As NewDataAvailableEventHandler

            Public Sub New()
                _udp_started = False
            End Sub

            ''' <summary>
            ''' Shared across all UDP instances, unlike the event and the started flag.
            ''' </summary>
            Private Shared CB As New ConcurrentQueue(Of Byte())

            Public ReadOnly Property UDP_Started As Boolean
                Get
                    Return _udp_started
                End Get
            End Property
            Public ReadOnly Property available As Integer
                Get
                    Return CB.Count
                End Get
            End Property
            ''' <summary>
            ''' Returns the oldest datagram's payload, or Nothing when the queue is empty.
            ''' </summary>
            Public Function Readavailable() As Byte()

                If CB.Count > 0 Then
                    CB.TryDequeue(retval)
                    Return retval

                End If
                Return Nothing
            End Function

            Private Sub AddData(input As Byte())
                CB.Enqueue(input)

                RaiseEvent NewDataAvailable()
            End Sub
            ''' <summary>
            ''' Stores the ports in the Shared fields and rebuilds the socket. The If only skips
            ''' writing equal values; InitializeEP runs on every call, so an already open socket is
            ''' closed and reopened.
            ''' </summary>
            Public Function UDP_open(Destinationport As Integer, Localport As Integer) As Boolean
                If (Ethernet.DestinationPort <> Destinationport) Or (Ethernet.LocalPort <> Localport) Then
                    Ethernet.LocalPort = Localport
                    Ethernet.DestinationPort = Destinationport

                End If
                ' True only when the socket was built.
                _udp_started = InitializeEP()
                Return _udp_started
            End Function

            ''' <summary>
            ''' Closing the socket makes the pending receive complete, and DataReceived's EndReceive
            ''' then throws into its empty Catch, which ends the receive loop. EP is not cleared
            ''' here.
            ''' </summary>
            Public Function UDP_Close()

                Try
                    If Not Ethernet.UDPlistener Is Nothing Then
                        Ethernet.UDPlistener.Close()
                    End If
                    Ethernet.UDPlistener = Nothing
                    _udp_started = False

                    Return True
                Catch
                    Return False
                End Try


            End Function

            ''' <summary>
            ''' Sends one datagram to the broadcast address on DestinationPort. A missing endpoint
            ''' or a failed send leads to InitializeEP, which rebuilds the socket and its receive
            ''' loop. The retry send after the 100 ms pause sits inside the Catch, so its exception
            ''' reaches the caller.
            ''' </summary>
            Public Function Send_BroadcastMessage(ByVal Messagebytes As Byte())

                ' After UDP_Close, EP is still set but UDPlistener is Nothing, so this test
                ' passes; the send below then throws and the Catch reopens the socket.
                If Ethernet.EP Is Nothing Then
                    'App crashed once, no ep
                    If InitializeEP() = False Then
                        Return False
                    End If

                End If

                Try

                    Ethernet.UDPlistener.Send(Messagebytes, Messagebytes.Length(), Ethernet.EP)

                    Return True

                Catch
                    System.Threading.Thread.Sleep(100) 'found a app crash during cleanup, so added a safety
                    If InitializeEP() = True Then
                        Ethernet.UDPlistener.Send(Messagebytes, Messagebytes.Length(), Ethernet.EP)
                        Return True
                    End If
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' Closes any existing socket, binds a new UdpClient to LocalPort, points EP at the
            ''' limited broadcast address on DestinationPort and starts receiving. If LocalPort is
            ''' taken, binding throws, False is returned and UDPlistener stays Nothing.
            ''' </summary>
            Private Function InitializeEP() As Boolean
                Try

                    If Not Ethernet.UDPlistener Is Nothing Then
                        Ethernet.UDPlistener.Close()
                        Ethernet.UDPlistener = Nothing
                    End If
                    Ethernet.UDPlistener = New System.Net.Sockets.UdpClient(Ethernet.LocalPort)
                    Ethernet.EP = New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, Ethernet.DestinationPort)

                    Ethernet.state = New Ethernet.UDP.UdpState(Ethernet.UDPlistener, Ethernet.EP)
                    ' The callback is bound to this instance, so received datagrams raise this
                    ' instance's NewDataAvailable.
                    Ethernet.UDPlistener.BeginReceive(AddressOf DataReceived, Ethernet.state)

                    Return True

                Catch ex As System.Net.Sockets.SocketException
                    Return False

                Catch
                    Return False

                End Try
            End Function
            ''' <summary>
            ''' Runs on a pool thread for each datagram. EndReceive writes the sender's endpoint
            ''' into the local variable only, so the state's endpoint stays the broadcast target.
            ''' Any exception, including one from a closed socket, ends the loop silently.
            ''' </summary>
            Private Sub DataReceived(ar As IAsyncResult)

                Try
                    Dim c As UdpClient = DirectCast(ar.AsyncState, UdpState).c

                    Dim receivedIpEndPoint As IPEndPoint = DirectCast(ar.AsyncState, UdpState).e

                    Dim receiveBytes As [Byte]() = c.EndReceive(ar, receivedIpEndPoint)


                    AddData(receiveBytes)


                    ' Re-arms with the same state object, so one receive is outstanding at a time.
                    c.BeginReceive(AddressOf DataReceived, ar.AsyncState)
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' Pairs the socket with an endpoint so the receive callback gets both through one
            ''' AsyncState.
            ''' </summary>
            Friend Class UdpState
                Friend c As UdpClient
                Friend e As IPEndPoint

                Friend Sub New(c As UdpClient, e As IPEndPoint)
                    Me.c = c
                    Me.e = e
                End Sub
            End Class
        End Class

#End Region

#Region "NIC info"
        Public Class NICinfo

            ''' <summary>
            ''' Collects every unicast address of every interface, IPv4 and IPv6, whatever the
            ''' interface's status, and drops the loopback addresses.
            ''' </summary>
            Public Function GetAssignedIPAddresses() As IPAddress()
                Dim networkInterfaces = NetworkInterface.GetAllNetworkInterfaces()

                Dim ipInterfaceProperties = networkInterfaces.[Select](Function(adapter) adapter.GetIPProperties()).ToArray()

                Dim addresses = ipInterfaceProperties.SelectMany(Function(prop) prop.UnicastAddresses.[Select](Function(a) a.Address)).ToArray()

                Dim nonLocalHostAddresses = addresses.Where(Function(a) (Not (IPAddress.IsLoopback(a)))).ToArray()
                Return nonLocalHostAddresses
            End Function

            ''' <summary>
            ''' Builds one SWNICinfo per network interface, in the order the system lists them,
            ''' including interfaces that are down.
            ''' </summary>
            Public Shared Function GetNICinfo() As SWNICinfo()
                Dim hostname = System.Net.Dns.GetHostName()
                Dim Adresses = System.Net.Dns.GetHostEntry(hostname).AddressList
                Dim N As System.Net.NetworkInformation.NetworkInterface
                Dim AllNICs As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                Dim listresults As New List(Of SWNICinfo)


                ' Index of the entry just added, kept equal to listresults.Count - 1 so the With
                ' block fills the new entry.
                Dim updatenumber As Integer = 0

                Dim AdapterUp As Boolean
                Dim BoolDHCP As Boolean
                Dim ipProperties As Net.NetworkInformation.IPInterfaceProperties
                For Each N In AllNICs

                    BoolDHCP = False
                    ipProperties = N.GetIPProperties()
                    If N.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up Then
                        AdapterUp = True
                    Else
                        AdapterUp = False
                    End If
                    Dim ipv4prop As Net.NetworkInformation.IPv4InterfaceProperties = N.GetIPProperties.GetIPv4Properties
                    If Not IsNothing(ipv4prop) Then
                        BoolDHCP = ipv4prop.IsDhcpEnabled
                    End If

                    listresults.Add(New SWNICinfo)
                    With listresults(updatenumber)

                        .Adaptername = N.Description
                        ' Padded to 12 hex digits, then split into six pairs joined by colons. For
                        ' example, 001122AABBCC becomes 00:11:22:AA:BB:CC, and an interface with
                        ' no physical address yields 00:00:00:00:00:00.
                        Dim mac As String = N.GetPhysicalAddress.ToString.PadLeft(12, "0"c)
                        Dim macstring As String = ""
                        For i As Integer = 0 To 5
                            macstring &= mac.Substring(i * 2, 2) & ":"
                        Next
                        ' Drops the colon added after the last pair.
                        macstring = macstring.Substring(0, macstring.Length - 1)
                        .MACaddress = macstring
                        .NICtype = N.NetworkInterfaceType.ToString
                        ' Only IPv4 unicast entries are kept, so the address and mask below never
                        ' come from an IPv6 entry.
                        Dim ipv4 = ipProperties.UnicastAddresses.Where(Function(u) u.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).ToList()
                        If ipv4.Count > 0 Then
                            ' The last IPv4 unicast address is taken, and the mask loop below also
                            ' ends on it, so IPaddress and SubnetMask come from the same entry.
                            .IPaddress = ipv4(ipv4.Count - 1).Address.ToString()
                        Else
                            ' Without IPv4 unicast addresses the mask loop does not run and
                            ' SubnetMask keeps its default.
                            .IPaddress = "0.0.0.0"
                        End If
                        .DHCPenabled = BoolDHCP
                        .AdapterActive = AdapterUp
                        ' Speed is reported by the interface in bits per second.
                        .AdapterSpeed = N.Speed
                        Dim v As Net.NetworkInformation.UnicastIPAddressInformation
                        For Each v In ipv4


                            If Not IsNothing(v.IPv4Mask) Then
                                .SubnetMask = v.IPv4Mask.ToString
                            Else
                                .SubnetMask = Nothing
                            End If
                        Next
                    End With
                    updatenumber += 1


                Next

                Return listresults.ToArray

            End Function

        End Class


#End Region

    End Class

    ''' <summary>
    ''' All state is Shared, so there is one serial port per process. One Serial_Open overload
    ''' queues whatever bytes are waiting at each receive event; the other queues frames from a
    ''' header byte to an end byte.
    ''' </summary>
    Public Class Serial

#Region "Module varibles"
        ''' <summary>
        ''' The values line up with System.IO.Ports.Parity None, Odd and Even.
        ''' </summary>
        Public Enum SerialParity
            none = 0
            odd = 1
            even = 2
        End Enum

        ''' <summary>
        ''' Cast straight to System.IO.Ports.StopBits in Serial_Open, so the numeric values must
        ''' match that enum's members.
        ''' </summary>
        Public Enum Stopbits
            none = 0
            one = 1
            two = 2
        End Enum
        ''' <summary>
        ''' The numeric value is passed to SerialPort as the data bit count.
        ''' </summary>
        Public Enum databits
            _8 = 8
            _7 = 7

        End Enum

        ''' <summary>
        ''' The numeric value is passed to SerialPort as the baud rate.
        ''' </summary>
        Public Enum baudrate
            _1200 = 1200
            _2400 = 2400
            _4800 = 4800
            _9600 = 9600
            _19200 = 19200
            _38400 = 38400
            _57600 = 57600
            _115200 = 115200
        End Enum


        Private Shared Retval As Byte()
        Delegate Sub NewDataAvailableEventHandler()
        Public Shared Event NewDataAvailable As NewDataAvailableEventHandler
        Private Shared CB As New ConcurrentQueue(Of Byte())
        ''' <summary>
        ''' Replaced on each Serial_Open and set to Nothing by Serial_Close; Send checks it before
        ''' writing.
        ''' </summary>
        Private Shared SP As New System.IO.Ports.SerialPort
        Private Shared _SerialStarted As Boolean = False
        ''' <summary>
        ''' The start byte of a frame, set by the framed Serial_Open overload.
        ''' </summary>
        Private Shared HeaderBytes As Byte = Nothing
        Private Shared UseHeaderbytes As Boolean = False
        Private Shared FramedReadTimeOut As Integer = 500


#End Region

#Region "read functions"
        Public Shared ReadOnly Property available As Integer
            Get
                Return CB.Count
            End Get
        End Property
        ''' <summary>
        ''' Returns the oldest received block, or Nothing when the queue is empty.
        ''' </summary>
        Public Shared Function Readavailable() As Byte()

            If CB.Count > 0 Then
                CB.TryDequeue(Retval)
                Return Retval

            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Called from the SerialPort's receive thread, so NewDataAvailable handlers run there.
        ''' </summary>
        Private Shared Sub AddData(input As Byte())
            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()
        End Sub

        Public Shared ReadOnly Property ConnectionActive As Boolean
            Get
                Return _SerialStarted
            End Get
        End Property
#End Region

#Region "Open"
        ''' <summary>
        ''' Closes any previous port and builds a new one, using COM1 when the name is empty. The
        ''' receive handler is attached only after Open succeeds. On failure the exception text is
        ''' shown and False returned, with ConnectionActive False.
        ''' </summary>
        Public Shared Function Serial_Open(comport As String, Baudr As baudrate, parity As System.IO.Ports.Parity, databits As databits, stopbits As Stopbits, timeout As Integer) As Boolean
            UseHeaderbytes = False
            ' The old port is closed before a new one is built, so the same port name can be
            ' opened again.
            If Not SP Is Nothing Then SP.Close()
            _SerialStarted = False
            SP = New System.IO.Ports.SerialPort(If(String.IsNullOrEmpty(comport), "COM1", comport), CInt(Baudr), parity, CInt(databits), CType(stopbits, System.IO.Ports.StopBits))
            Try
                ' Timeout is the read timeout in milliseconds; raw mode reads only bytes already
                ' waiting, so it matters mostly in framed mode.
                SP.ReadTimeout = timeout
                SP.Open()
            Catch ex As Exception
                Windows.Forms.MessageBox.Show(ex.Message)
                Return False
            End Try
            AddHandler SP.DataReceived, AddressOf RS232_Recieve_available

            _SerialStarted = True
            Return True
        End Function

        ''' <summary>
        ''' ReadFrom becomes the header byte and ReadTo the one-character NewLine that ends a frame.
        ''' Timeout bounds each wait for a byte while a frame is being read.
        ''' </summary>
        Public Shared Function Serial_Open(comport As String, Baudr As baudrate, parity As System.IO.Ports.Parity, databits As databits, stopbits As Stopbits, ReadFrom As Byte, ReadTo As Byte, Timeout As Integer) As Boolean
            UseHeaderbytes = True
            HeaderBytes = ReadFrom
            If Not SP Is Nothing Then SP.Close()
            _SerialStarted = False
            SP = New System.IO.Ports.SerialPort(If(String.IsNullOrEmpty(comport), "COM1", comport), CInt(Baudr), parity, CInt(databits), CType(stopbits, System.IO.Ports.StopBits))
            Try
                SP.ReadTimeout = Timeout
                SP.NewLine = Chr(ReadTo)
                SP.Open()
            Catch ex As Exception
                Windows.Forms.MessageBox.Show(ex.Message)
                Return False
            End Try
            AddHandler SP.DataReceived, AddressOf RS232_Recieve_available
            _SerialStarted = True
            Return True

        End Function


#End Region

#Region "Close com"
        ''' <summary>
        ''' Returns False when no port object exists, for example after an earlier Serial_Close.
        ''' </summary>
        Public Shared Function Serial_Close() As Boolean
            If Not SP Is Nothing Then
                SP.Close()
                _SerialStarted = False
                SP = Nothing
                Return True
            End If
            Return False
        End Function
#End Region
#Region "Send"
        ''' <summary>
        ''' SerialPort encodes the text with its Encoding property before sending. Returns False
        ''' when the port is missing or not open.
        ''' </summary>
        Public Shared Function Send(str As String)

            If Not SP Is Nothing Then
                If SP.IsOpen Then
                    SP.Write(str)

                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Writes the whole array; returns False when the port is missing or not open.
        ''' </summary>
        Public Shared Function Send(str As Byte()) As Boolean

            If Not SP Is Nothing Then
                If SP.IsOpen Then
                    SP.Write(str, 0, str.Length)
                    Return True
                End If
            End If

            Return False
        End Function

#End Region

#Region "Receive function"

        ''' <summary>
        ''' Handler for SerialPort.DataReceived on a secondary thread. If ReadByte times out waiting
        ''' for the end byte, the empty Catch takes the exception and the partial frame is not
        ''' queued.
        ''' </summary>
        Private Shared Sub RS232_Recieve_available()

            Dim Datareceived As New ConcurrentQueue(Of Byte)

            Try
                If UseHeaderbytes = False Then

                    ' Bytes that arrive while this loop runs join the same block.
                    While SP.BytesToRead > 0
                        Datareceived.Enqueue(CByte(SP.ReadByte()))
                    End While


                Else

                    ' Bytes before the first header byte are dropped. Example with header 02 and
                    ' end byte 03: 41 02 42 43 03 becomes 02 42 43 03. If no header byte is in the
                    ' batch, everything is dropped and there is no message. Later header bytes
                    ' stay inside the message.
                    Dim Found As Boolean = False
                    While SP.BytesToRead > 0
                        ' Header bytes are looked for only at the start of each receive event; a
                        ' frame split across events loses the part before its header.
                        If SP.ReadByte = HeaderBytes Then
                            Found = True
                            Exit While
                        End If
                    End While

                    If Found Then
                        Datareceived.Enqueue(HeaderBytes)

                        ' The message is read up to its end byte (NewLine, from ReadTo); ReadByte
                        ' waits up to the read timeout for bytes still on their way, so a message
                        ' that arrives in pieces stays whole.
                        Dim Received As Byte
                        Do
                            Received = CByte(SP.ReadByte)
                            Datareceived.Enqueue(Received)
                        Loop Until Received = AscW(SP.NewLine)
                    End If

                End If

                If Datareceived.Count > 0 Then
                    'Fire event
                    AddData(Datareceived.ToArray)
                End If

            Catch ex As Exception

            End Try


        End Sub

        ''' <summary>
        ''' Returns port names sorted by number: the digits are left-padded to five characters so a
        ''' string sort orders them numerically. For example COM10 and COM3 become 00010 and 00003,
        ''' sort as 00003, 00010, and come back as COM3, COM10. Each name must be COM followed by
        ''' digits, since CInt converts the rest.
        ''' </summary>
        Public Shared Function ListComPorts() As String()
            Dim portNames = System.IO.Ports.SerialPort.GetPortNames
            Dim portNumber As Integer

            For i As Integer = 0 To portNames.Length - 1
                portNames(i) = portNames(i).Replace("COM", "").PadLeft(5, "0"c)
            Next
            Array.Sort(portNames)

            Dim lst(portNames.Length - 1) As String

            For i As Integer = 0 To portNames.Length - 1
                portNumber = CInt(portNames(i))
                lst(i) = "COM" & portNumber
            Next

            Return lst
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Shared state for one USB device opened through LibUsbDotNet. Incoming data arrives through
    ''' the endpoint reader's DataReceived event, and writes block for up to 5 seconds.
    ''' </summary>
    Public Class USB
#Region "Module variables"
        Delegate Sub NewDataAvailableEventHandler()

        ''' <summary>
        ''' Holds bytes for the que
        ''' </summary>
        Private Shared Retval As Byte()

        ''' <summary>
        ''' Handler for new data on USB
        ''' </summary>
        Public Shared Event NewDataAvailable As NewDataAvailableEventHandler

        ''' <summary>
        ''' Object to find Usb devices
        ''' </summary>
        Private Shared MyUsbFinder As Object

        ''' <summary>
        ''' Devices itself
        ''' </summary>
        Private Shared MyUsbDevice As LibUsbDotNet.UsbDevice

        ''' <summary>
        ''' ViD for TIM
        ''' </summary>
        Private Shared VID As Integer

        ''' <summary>
        ''' Product id for TIM
        ''' </summary>
        Private Shared PID As Integer

        ''' <summary>
        ''' usb writer
        ''' </summary>
        Private Shared writer As LibUsbDotNet.UsbEndpointWriter

        ''' <summary>
        ''' Reader on usb
        ''' </summary>
        Private Shared reader As LibUsbDotNet.UsbEndpointReader

        ''' <summary>
        ''' Holds the data received
        ''' </summary>
        Private Shared CB As New ConcurrentQueue(Of Byte())

        ''' <summary>
        ''' Errorcode on USb
        ''' </summary>
        Private Shared ec As ErrorCode = ErrorCode.None

#End Region

        ''' <summary>
        ''' Needs to be one of these devices to be able to connect
        ''' </summary>
        Private Shared SupportedDevices() As String = {"TiM"}

        ''' <summary>
        ''' Amount of bytes
        ''' </summary>
        Public Shared ReadOnly Property available As Integer
            Get
                Return CB.Count
            End Get
        End Property

        ''' <summary>
        ''' read the bytes
        ''' </summary>
        Public Shared Function Readavailable() As Byte()

            ' Returns the oldest received block, or Nothing when the queue is empty.
            If CB.Count > 0 Then
                CB.TryDequeue(Retval)
                Return Retval

            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Add bytes to que
        ''' </summary>
        Private Shared Sub AddData(input As Byte())
            ' Called from the LibUsbDotNet reader thread, so NewDataAvailable handlers run there.
            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()
        End Sub

        ''' <summary>
        ''' Is connection active
        ''' </summary>
        Private Shared _isconnected As Boolean = False
        Public Shared ReadOnly Property ConnectionActive As Boolean
            Get
                Return _isconnected
            End Get
        End Property

        ''' <summary>
        ''' Connect a USB device
        ''' </summary>
        Public Shared Function USB_Connect(Dev As USBdev) As Boolean


            ' An unsupported description only shows a message box; the connection is still
            ' attempted.
            If SupportedDevices.Contains(Dev.Device_Description) = False Then
                MessageBox.Show("Unsupported Device")
            End If
            Try

                ' The IDs are hex strings, so the &h prefix makes CInt read them as hexadecimal,
                ' for example 1A2B becomes the integer whose hex digits are 1A2B.
                MyUsbFinder = New UsbDeviceFinder(CInt("&h" + Dev.Vendor_ID), CInt("&h" + Dev.Product_ID))

                MyUsbDevice = LibUsbDotNet.UsbDevice.OpenUsbDevice(MyUsbFinder)

                ' A whole (libusb-win32) device needs its configuration set and interface 0
                ' claimed before its endpoints transfer; USB_Disconnect releases it again.
                Dim wholeUsbDevice As IUsbDevice = TryCast(MyUsbDevice, IUsbDevice)
                If Not ReferenceEquals(wholeUsbDevice, Nothing) Then
                    wholeUsbDevice.SetConfiguration(1)
                    wholeUsbDevice.ClaimInterface(0)
                End If

                ' Endpoint IDs are fixed: writes go to Ep02 and reads come from Ep01.
                writer = MyUsbDevice.OpenEndpointWriter(LibUsbDotNet.Main.WriteEndpointID.Ep02)
                reader = MyUsbDevice.OpenEndpointReader(LibUsbDotNet.Main.ReadEndpointID.Ep01)

                AddHandler reader.DataReceived, AddressOf USB.OnRxEndPointData
                ' Enabling DataReceived starts the reader's background thread that raises the
                ' event for each transfer.
                reader.DataReceivedEnabled = True
                _isconnected = True
                Return True

            Catch ex As Exception
                ' Every failure becomes the same exception without the inner one, and _isconnected
                ' is left as it was.
                Throw New Exception("Error opening device")
            End Try
        End Function

        ''' <summary>
        ''' Disconnect the USB device
        ''' </summary>
        Public Shared Function USB_Disconnect() As Boolean
            ' Returns False when no device was opened. Otherwise it releases, closes and exits the
            ' library, and clears the connected flag.
            If MyUsbDevice Is Nothing = False Then

                If MyUsbDevice.IsOpen Then
                    Dim wholeUsbDevice As IUsbDevice = TryCast(MyUsbDevice, IUsbDevice)
                    If Not ReferenceEquals(wholeUsbDevice, Nothing) Then
                        wholeUsbDevice.ReleaseInterface(0)
                    End If

                    ' The reader's thread and handler end, the writer is disposed before the
                    ' device closes, and UsbDevice.Exit runs last, after Close.
                    reader.DataReceivedEnabled = False
                    RemoveHandler reader.DataReceived, AddressOf USB.OnRxEndPointData
                    writer.Dispose()

                    MyUsbDevice.Close()
                End If
                MyUsbDevice = Nothing
                ' Runs whenever a device object existed, even if it was no longer open.
                UsbDevice.Exit()
                _isconnected = False
                Return True
            End If
            Return False

        End Function

        ''' <summary>
        ''' Send a string to TIM over the usb device
        ''' </summary>
        Public Shared Function Send(str As String) As Boolean

            Try
                ' An empty or Nothing string throws "Nothing to do."; every failure is rethrown
                ' wrapped as "Writer Error", so this never returns False.
                If String.IsNullOrEmpty(str) = False Then
                    Dim iBytesWritten As Integer
                    ' Encoding.Default uses the system's default code page; the write waits up to
                    ' 5000 ms.
                    ec = writer.Write(Text.Encoding.Default.GetBytes(str), 5000, iBytesWritten)
                    If ec <> ErrorCode.None Then
                        Throw New Exception(UsbDevice.LastErrorString)
                    End If
                    Return True

                Else
                    Throw New Exception("Nothing to do.")
                End If
            Catch ex As Exception
                Throw New Exception("Writer Error: " & ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Send data over USB connection
        ''' </summary>
        Public Shared Function Send(str As Byte()) As Boolean

            Try
                ' A zero-length array throws "Nothing to do."; a Nothing array or a missing writer
                ' throws inside the Try and is wrapped as "Writer Error".
                If str.Length <> 0 Then
                    Dim iBytesWritten As Integer
                    ec = writer.Write(str, 5000, iBytesWritten)
                    If ec <> ErrorCode.None Then
                        Throw New Exception(UsbDevice.LastErrorString)
                    End If
                    Return True

                Else
                    Throw New Exception("Nothing to do.")
                End If
            Catch ex As Exception
                Throw New Exception("Writer Error: " & ex.ToString)
            End Try
        End Function

        ''' <summary>
        ''' Some data has arrived from TIM over the usb
        ''' </summary>
        Private Shared Sub OnRxEndPointData(sender As Object, e As LibUsbDotNet.Main.EndpointDataEventArgs)

            ' e.Buffer can be larger than the transfer, so only e.Count bytes are copied into an
            ' array of exactly that size.
            Dim Buffer(e.Count - 1) As Byte
            Array.Copy(e.Buffer, Buffer, e.Count)

            'To be raised in main program with AnyObject_NewDataAvailable
            AddData(Buffer)

        End Sub

        ''' <summary>
        ''' get a list of devices connected
        ''' </summary>
        Public Shared Function getDevices() As USBdev()
            Dim HayStack As New Management.ManagementObjectSearcher("Select * from Win32_USBControllerDevice")
            Dim collection As Management.ManagementObjectCollection = HayStack.Get
            Dim listresults As New List(Of USBdev)
            For Each mo As Management.ManagementObject In collection

                Dim dep As String = mo("Dependent").ToString.Replace("""", "")

                Dim devID As String = dep.Substring(dep.IndexOf("=") + 1)

                Dim DeviceSearcher = New Management.ManagementObjectSearcher("Select * From Win32_PnPEntity Where DeviceID = " & "'" & devID & "'")
                Dim Devices As Management.ManagementObjectCollection = DeviceSearcher.Get


                For Each d As Management.ManagementObject In Devices
                    Try

                        ' Hubs are skipped. An entity without a SERVICE value fails the late-bound
                        ' ToLower, and the Catch skips that entity.
                        If d.Item("SERVICE").tolower <> "usbhub" Then
                            If SupportedDevices.Contains(d.Item("Description")) Then
                                Dim usd As New USBdev
                                Dim USBstring As String = CStr(d.Item("PNPDeviceID"))
                                ' VID and PID are the four characters after "VID_" and "PID_" in
                                ' PNPDeviceID, kept as hex strings for USB_Connect to parse.
                                Dim vidString As String = USBstring.Substring(USBstring.IndexOf("VID_") + 4, 4)
                                Dim pidString As String = USBstring.Substring(USBstring.IndexOf("PID_") + 4, 4)


                                usd.Device_Description = CStr(d.Item("Description"))
                                usd.Vendor_ID = vidString
                                usd.Product_ID = pidString
                                usd.Class_GUID = CStr(d.Item("CLASSGUID"))
                                usd.USB_String = USBstring

                                listresults.Add(usd)


                            End If


                        End If
                    Catch

                    End Try

                Next
            Next
            Return listresults.ToArray
        End Function


        ''' <summary>
        ''' Carries what getDevices found; USB_Connect reads the description and both ID strings.
        ''' </summary>
        Public Structure USBdev
            Dim Device_Description As String
            Dim Vendor_ID As String
            Dim Product_ID As String
            Dim Class_GUID As String
            Dim USB_String As String

        End Structure
    End Class

End Class
