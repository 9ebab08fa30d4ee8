' Network helpers: an ARP lookup that turns an IPv4 address into a MAC string, a subnet
' comparison, a UDP broadcast discovery that collects devices replying with XML, and a subnet
' sweep that pings candidate addresses and resolves the ones that answer. Devicediscovery and
' NetPopulation each start their worker thread in the constructor and report progress through
' events and status fields or properties. Their result getters return Nothing while their busy
' flag is set. NetPopulation's worker passes adapter data through CalCulate_Subnet_IPs and
' ListSubnetIPs into Whos_Online, then hands the answering addresses to ResolveIPs, which calls
' Resolve_IP2MAC. Some state is Shared, so all instances use the same ping queues, checked-address
' list, counters and telegram ID.
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Collections.Concurrent
Imports VelveRia
Imports VelveRia.NORVATEC_NetTools

Public Class NetTools

    ''' <summary>
    ''' Returns the MAC of an address on the local link as twelve hex digits, or Nothing when
    ''' SendARP reports any non-zero result.
    ''' </summary>
    Public Shared Function Resolve_IP2MAC(ByVal address As IPAddress) As String
        ' The four address bytes are read as one UInteger in machine order, so in memory the value
        ' keeps the byte layout that GetAddressBytes returned, which is the layout SendARP
        ' expects.
        Dim intAddress As UInteger = BitConverter.ToUInt32(address.GetAddressBytes, 0)
        Dim macAddr As Byte() = New Byte(5) {}
        Dim MacAddrLen As Integer = macAddr.Length
        ' A source address of 0 leaves the choice of interface to the system. MacAddrLen is passed
        ' ByRef with the buffer size of six bytes.
        Dim intReturn As Integer = CInt(NativeMethods.IPHelper.SendARP(intAddress, 0, macAddr, MacAddrLen))
        If intReturn = NativeMethods.IPHelper.NO_ERROR Then
            ' PhysicalAddress.ToString gives twelve hex digits with no separators.
            Return (New PhysicalAddress(macAddr)).ToString()
        Else
            ' A failed lookup gives Nothing.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' IPAddress.Parse throws on a malformed string; nothing here catches it.
    ''' </summary>
    Public Shared Function Resolve_IP2MAC(ByVal address As String) As String
        Return Resolve_IP2MAC(IPAddress.Parse(address))
    End Function


    Public Shared Function IsSameSubnet(ByVal IPHost As IPAddress, ByVal SubnetHost As IPAddress, ByVal IPGuest As IPAddress, ByVal SubnetGuest As IPAddress) As Boolean

        Try
            ' Widening to Long keeps every value non-negative. Because every operand goes through
            ' the same byte-to-integer conversion, the bitwise comparison does not depend on byte
            ' order.
            Dim ipHostValue As Long = BitConverter.ToUInt32(IPHost.GetAddressBytes, 0)
            Dim subnetHostValue As Long = BitConverter.ToUInt32(SubnetHost.GetAddressBytes, 0)
            Dim ipGuestValue As Long = BitConverter.ToUInt32(IPGuest.GetAddressBytes, 0)
            Dim subnetGuestValue As Long = BitConverter.ToUInt32(SubnetGuest.GetAddressBytes, 0)
            Dim origMacGuest As Long = BitConverter.ToUInt32(IPHost.GetAddressBytes, 0)
            If ((subnetHostValue Or subnetGuestValue) And ipGuestValue) = ((subnetHostValue Or subnetGuestValue) And ipHostValue) Then
                Return True
            Else
                Return False
            End If
        Catch
            ' Any exception, such as a Nothing argument, gives False rather than an error.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Parsing happens outside the Try in the other overload, so malformed strings throw here
    ''' instead of giving False.
    ''' </summary>
    Public Shared Function IsSameSubnet(ByVal IPHost As String, ByVal SubnetHost As String, ByVal IPGuest As String, ByVal SubnetGuest As String) As Boolean
        Return IsSameSubnet(IPAddress.Parse(IPHost), IPAddress.Parse(SubnetHost), IPAddress.Parse(IPGuest), IPAddress.Parse(SubnetGuest))
    End Function


    Protected Friend NotInheritable Class NativeMethods
        Private Sub New()
        End Sub

        Protected Friend NotInheritable Class IPHelper
            ''' <summary>
            ''' Win32 error codes that SendARP may return; only NO_ERROR is tested.
            ''' </summary>
            Friend Const NO_ERROR As Integer = 0
            Friend Const ERROR_BAD_NET_NAME As Integer = 67
            Friend Const ERROR_BUFFER_OVERFLOW As Integer = 111
            Friend Const ERROR_GEN_FAILURE As Integer = 31
            Friend Const ERROR_INVALID_PARAMETER As Integer = 87
            Friend Const ERROR_INVALID_USER_BUFFER As Integer = 1784
            Friend Const ERROR_NOT_FOUND As Integer = 1168
            Friend Const ERROR_NOT_SUPPORTED As Integer = 50

            ''' <summary>
            ''' P/Invoke declaration for the IP helper library's SendARP; the body is empty because
            ''' the runtime binds it to the native export.
            ''' </summary>
            <DllImport("iphlpapi.dll", EntryPoint:="SendARP", SetLastError:=True)> _
            Friend Shared Function SendARP(ByVal DestIP As UInteger, ByVal SrcIP As UInteger, ByVal pMacAddr() As Byte, ByRef PhyAddrLen As Integer) As UInteger
            End Function

            Private Sub New()
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Broadcasts one discovery telegram on UDP port 30718 and collects distinct replying devices
    ''' for about a hundred polling steps; the work runs on a thread started by the constructor.
    ''' </summary>
    Public Class Devicediscovery


        ''' <summary>
        ''' Public progress value: 0 to 100 while running, -2 when the port can't be opened, -3
        ''' after an ArgumentNullException while opening.
        ''' </summary>
        Public AutoDiscovery_ProcentCompleted As Integer = -1
        Public AutoDiscovery_Status As String = "Stop"

        ''' <summary>
        ''' Written only by the worker thread; the concurrent queue still lets
        ''' AutoDiscovery_Get_found_Devices snapshot it from another thread.
        ''' </summary>
        Private _Devicesfound As New ConcurrentQueue(Of Discovery_Device)

        Private T As Threading.Thread

        ''' <summary>
        ''' Starts True and is cleared only after the listening loop completes; on the early exits
        ''' it stays True, so the device getter keeps returning Nothing.
        ''' </summary>
        Private _Busy As Boolean = True
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return _Busy
            End Get
        End Property

        Public Event AutoDiscovery_Progress_Changed(ByVal PercentComplete As Integer)
        Public Event AutoDiscovery_Completed()

        ''' <summary>
        ''' Discovery begins immediately on construction; handlers attached after New may miss the
        ''' first progress events.
        ''' </summary>
        Sub New()
            T = New Threading.Thread(AddressOf WorkerThread)
            T.Start()

        End Sub

        Private DiscoverByte() As Byte


        Private Sub WorkerThread()

            ' Each run starts with an empty result queue.
            _Devicesfound = New ConcurrentQueue(Of Discovery_Device)

            Dim counter As Integer = 0
' Retry point: after a failed open the socket is closed and a new one is created here.
lBl_RestartUDP:
            Dim UDPsocket As New Ethernet.UDP

            Try
                ' A False return ends the worker without a retry and without raising a progress
                ' event.
                If Not UDPsocket.UDP_open(30718, 30718) Then
                    AutoDiscovery_ProcentCompleted = -2
                    Exit Sub
                End If

                RaiseEvent AutoDiscovery_Progress_Changed(1)
                AutoDiscovery_Status = "UPD port 30718 opened"
            Catch ex As ArgumentNullException
                ' An ArgumentNullException is not retried; it ends the worker at once.
                AutoDiscovery_Status = "Error, thread terminated"
                AutoDiscovery_ProcentCompleted = -3
                RaiseEvent AutoDiscovery_Progress_Changed(-3)
                Exit Sub
            Catch
                AutoDiscovery_Status = "UPD port 30718 error opening"
                AutoDiscovery_ProcentCompleted = -2
                UDPsocket.UDP_Close()
                UDPsocket = Nothing
                RaiseEvent AutoDiscovery_Progress_Changed(-2)
                ' Other exceptions are retried after 25 ms while counter is below 5, so there are
                ' at most six attempts in all before the worker gives up.
                If counter < 5 Then
                    System.Threading.Thread.Sleep(25)
                    counter += 1
                    GoTo lBl_RestartUDP
                Else
                    Exit Sub
                End If

            End Try

            RaiseEvent AutoDiscovery_Progress_Changed(1)
            AutoDiscovery_Status = "Sending telegram"
            AutoDiscovery_ProcentCompleted = 0
            ' Each run builds a fresh telegram, so every broadcast carries a new ID.
            DiscoverByte = Discovery_CreateDiscoverTelegram()

            UDPsocket.Send_BroadcastMessage(DiscoverByte)

            System.Threading.Thread.Sleep(10)
            AutoDiscovery_Status = "Listening for reply"

            ' Each step either reads one pending datagram or sleeps 50 ms, so with no traffic the
            ' window lasts about five seconds, and the reported percentage is simply the step
            ' number.
            For index As Integer = 1 To 100
                RaiseEvent AutoDiscovery_Progress_Changed(index)
                AutoDiscovery_ProcentCompleted = index

                If UDPsocket.available > 0 Then
                    returnbyte = UDPsocket.Readavailable()
                    If Not IsNothing(returnbyte) Then
                        ' Only datagrams whose first byte is &H90 are parsed; any other datagram
                        ' is read and dropped.
                        If returnbyte(0) = &H90 Then

                            Try

                                ' If the converter returns Nothing, ReplyDevice.MAC throws. The empty
                                ' Catch then drops that reply.
                                ReplyDevice = Discovery_ConvertBytesToDevice(System.Text.Encoding.ASCII.GetString(returnbyte))
                                ' Duplicates are detected by MAC against a snapshot of the devices
                                ' already queued, so a device that replies twice is kept once.
                                doubledevice = False
                                If _Devicesfound.Count > 0 Then
                                    KnownDevices = _Devicesfound.ToArray
                                    For Each S As Discovery_Device In KnownDevices
                                        If S.MAC = ReplyDevice.MAC Then doubledevice = True
                                    Next
                                End If
                                If doubledevice = False Then
                                    RaiseEvent AutoDiscovery_Progress_Changed(index)
                                    AutoDiscovery_Status = "Device found Converting"
                                    _Devicesfound.Enqueue(ReplyDevice)
                                End If
                            Catch

                            End Try
                            AutoDiscovery_Status = "Listening for reply"
                        End If

                    End If
                Else
                    System.Threading.Thread.Sleep(50)
                End If
            Next

            AutoDiscovery_ProcentCompleted = 100
            RaiseEvent AutoDiscovery_Progress_Changed(100)
            AutoDiscovery_Status = "Done"
            UDPsocket.UDP_Close()
            _Busy = False
            RaiseEvent AutoDiscovery_Completed()


        End Sub

        ''' <summary>
        ''' Per-reply scratch fields used only inside the worker loop.
        ''' </summary>
        Private ReplyDevice As VelveRia.NORVATEC_NetTools.Discovery_Device
        Private KnownDevices As Discovery_Device()
        Private doubledevice As Boolean = False

        ''' <summary>
        ''' Returns a snapshot array once discovery has finished, or Nothing while _Busy is set.
        ''' </summary>
        ReadOnly Property AutoDiscovery_Get_found_Devices As VelveRia.NORVATEC_NetTools.Discovery_Device()
            Get
                If _Busy Then
                    Return Nothing
                End If
                Return _Devicesfound.ToArray
            End Get

        End Property


        ''' <summary>
        ''' Shared by every instance and by both telegram builders; each built telegram takes the
        ''' current value and increments it.
        ''' </summary>
        Private Shared TelegramID As UInt32 = 50


        Private returnbyte() As Byte

        ''' <summary>
        ''' Builds the 16-byte discovery request: a fixed header, the 4-byte telegram ID and two
        ''' random bytes.
        ''' </summary>
        Private Function Discovery_CreateDiscoverTelegram() As Byte()
            Dim ID As Byte() = BitConverter.GetBytes(TelegramID)
            TelegramID += 1
            Dim tmpbyte(15) As Byte
            Dim RND As New Random

            tmpbyte(0) = &H10
            tmpbyte(1) = &H0
            tmpbyte(2) = &H0
            tmpbyte(3) = &H0
            tmpbyte(4) = &HFF
            tmpbyte(5) = &HFF
            tmpbyte(6) = &HFF
            tmpbyte(7) = &HFF
            tmpbyte(8) = &HFF
            tmpbyte(9) = &HFF
            ' The ID goes into bytes 10 to 13 in BitConverter order.
            tmpbyte(10) = ID(0)
            tmpbyte(11) = ID(1)
            tmpbyte(12) = ID(2)
            tmpbyte(13) = ID(3)
            ' Random.Next(0, 255) excludes its upper bound, so these bytes range from 0 to 254.
            tmpbyte(14) = CType(RND.Next(0, 255), Byte)
            tmpbyte(15) = CType(RND.Next(0, 255), Byte)
            Return tmpbyte
        End Function
        ''' <summary>
        ''' Parses one reply as XML and fills a Discovery_Device. Any failure, including missing
        ''' attributes or a MAC with fewer than six parts, returns Nothing.
        ''' </summary>
        Private Function Discovery_ConvertBytesToDevice(ByVal Input As String) As Discovery_Device
            Try
                Dim dev = New Discovery_Device
                ' Drops leading bytes up to the first "<". Input without any "<" shrinks to an
                ' empty string, the next Substring then throws, and the function returns Nothing.
                While Not Input.StartsWith("<")
                    Input = Input.Substring(1, Input.Length - 1)
                End While
                ' Every NUL character is removed before parsing, since XML rejects it.
                Dim tr As New System.IO.StringReader(Input.Replace(vbNullChar, ""))
                Dim DF As New System.Xml.XmlDocument
                ' With no resolver, loading the document cannot fetch external DTDs or entities.
                DF.XmlResolver = Nothing
                DF.Load(tr)

                With dev
                    ' The stored raw text is the trimmed input, still including any NUL
                    ' characters.
                    .RAWxmlString = Input
                    ' Each child element of the root is one key/value item: its first attribute
                    ' names the key and its second attribute holds the value.
                    For Each node As System.Xml.XmlElement In DF.DocumentElement

                        ' The MAC comes from the root element's first attribute, uppercased and
                        ' normalized to six colon-separated pairs. Example: "a:b:1c:2:3:4" becomes
                        ' "0A:0B:1C:02:03:04".
                        .MAC = DF.DocumentElement.Attributes.Item(0).Value.ToString.ToUpper

                        Dim tmp() As String = .MAC.Split(CChar(":"))
                        For i As Integer = 0 To tmp.Length - 1
                            tmp(i) = tmp(i).PadLeft(2, "0"c)
                        Next
                        .MAC = tmp(0) & ":" & tmp(1) & ":" & tmp(2) & ":" & tmp(3) & ":" & tmp(4) & ":" & tmp(5)

                        ' Keys are matched case-insensitively; unknown keys are ignored.
                        Select Case node.Attributes(0).Value.ToString.ToLower
                            Case "ipaddress"
                                .IPaddress = node.Attributes(1).Value.ToString
                            Case "macaddr"
                                .MAC = node.Attributes(1).Value.ToString
                            Case "ipmask"
                                .SubnetMask = node.Attributes(1).Value.ToString
                            Case "ipgateway"
                                .GateWay = node.Attributes(1).Value.ToString
                            Case "hostportno"
                                .Hostport = node.Attributes(1).Value.ToString
                            Case "devicetype"
                                .DeviceType = node.Attributes(1).Value.ToString
                            Case "firmwareversion"
                                .FirmWareVersion = node.Attributes(1).Value.ToString
                            Case "serialnumber"
                                .SerialNumber = node.Attributes(1).Value.ToString
                            Case "ordernumber"
                                .Ordernumber = node.Attributes(1).Value.ToString
                            Case "locationname"
                                .LocationName = node.Attributes(1).Value.ToString
                            Case "hasdhcpclient"
                                Dim hasDhcp As Boolean
                                ' Boolean.TryParse accepts "true" or "false" in any case; an
                                ' unparsable value leaves the flag unchanged.
                                If Boolean.TryParse(node.Attributes(1).Value, hasDhcp) Then .HAsDHCPclient = hasDhcp
                            Case "dhcpclientenabled"
                                ' This comparison is case-sensitive: only the exact text "TRUE"
                                ' counts. An enabled DHCP client also implies that one exists.
                                If node.Attributes(1).Value.ToString = "TRUE" Then
                                    .DHCPenabled = True
                                    .HAsDHCPclient = True
                                Else
                                    .DHCPenabled = False
                                End If
                                ' The read-only flag comes from a third attribute, so a
                                ' dhcpclientenabled item without one throws, and the whole reply
                                ' is dropped.
                                If node.Attributes(2).Value.ToString = "TRUE" Then
                                    .DHCPisReadOnly = True
                                Else
                                    .DHCPisReadOnly = False
                                End If

                        End Select
                    Next
                End With


                Return dev
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Broadcasts an XML request that assigns a static address and mask to the device
        ''' identified by its MAC. It returns False if the socket can't be opened or sending throws.
        ''' </summary>
        Private Function Discovery_ChangeIPSettings(ByVal Device As Discovery_Device, ByVal IPaddress As String, ByVal SubnetMask As String) As Boolean
            Dim data As String = Nothing
            ' For devices with a DHCP client, the request also switches that client off.
            If Device.HAsDHCPclient Then
                data = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & _
                        "<IPconfig MACAddr=""" & Device.MAC.ToLower & """>" & vbNewLine & _
                        "<Item key=""IPAddress"" value=""" & IPaddress & """/><Item key=""IPMask"" value=""" & SubnetMask & """/>" & vbNewLine & _
                        "<Item key=""DHCPClientEnabled"" value=""FALSE""/></IPconfig>"
            Else
                data = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & _
                        "<IPconfig MACAddr=""" & Device.MAC.ToLower & """>" & vbNewLine & _
                        "<Item key=""IPAddress"" value=""" & IPaddress & """/><Item key=""IPMask"" value=""" & SubnetMask & """/>" & vbNewLine & _
                        "</IPconfig>"
            End If

            ' The length counts characters and must fit in 16 bits; a longer string makes this
            ' conversion throw, outside the Try.
            Dim StrLength As UInt16 = CType(data.Length, UInt16)
            Dim StringLengthLsb() As Byte = BitConverter.GetBytes(StrLength)

            Dim DatabytesToSend() As Byte = System.Text.Encoding.ASCII.GetBytes(data)
            Dim ID As Byte() = BitConverter.GetBytes(TelegramID)
            TelegramID += 1

            Dim RND As New Random
            Dim tmpbyte(15) As Byte
            tmpbyte(0) = &H11
            tmpbyte(1) = &H0
            ' Bytes 2 and 3 take the length's bytes in the reverse of BitConverter order. On a
            ' little-endian machine that puts the high byte first, so 300 characters (&H012C) give
            ' &H01 then &H2C.
            tmpbyte(2) = StringLengthLsb(1)
            tmpbyte(3) = StringLengthLsb(0)
            ' Reads hex pairs at offsets 0, 3, 6, 9, 12 and 15, so Device.MAC must be in the
            ' "XX:XX:XX:XX:XX:XX" form that Discovery_ConvertBytesToDevice produces.
            tmpbyte(4) = Convert.ToByte(Device.MAC.Substring(0, 2), 16)
            tmpbyte(5) = Convert.ToByte(Device.MAC.Substring(3, 2), 16)
            tmpbyte(6) = Convert.ToByte(Device.MAC.Substring(6, 2), 16)
            tmpbyte(7) = Convert.ToByte(Device.MAC.Substring(9, 2), 16)
            tmpbyte(8) = Convert.ToByte(Device.MAC.Substring(12, 2), 16)
            tmpbyte(9) = Convert.ToByte(Device.MAC.Substring(15, 2), 16)
            tmpbyte(10) = ID(0)
            tmpbyte(11) = ID(1)
            tmpbyte(12) = ID(2)
            tmpbyte(13) = ID(3)
            tmpbyte(14) = CType(RND.Next(0, 255), Byte)
            tmpbyte(15) = CType(RND.Next(0, 255), Byte)


            ' Grows the array to 17 plus the data length while keeping the header, so a 300-byte
            ' payload gives 317 bytes, and the final byte stays zero after the copy.
            ReDim Preserve tmpbyte(15 + DatabytesToSend.Length + 1)
            For index As Integer = 0 To DatabytesToSend.Length - 1
                tmpbyte(16 + index) = DatabytesToSend(index)
            Next

            ' This uses its own socket, separate from the discovery worker's, and closes it after
            ' the single send.
            Dim UDPsocket As New Ethernet.UDP
            Try

                If Not UDPsocket.UDP_open(30718, 30718) Then
                    Return False
                End If

                UDPsocket.Send_BroadcastMessage(tmpbyte)
                UDPsocket.UDP_Close()
            Catch
                UDPsocket.UDP_Close()
                Return False
            End Try


            Return True
        End Function

    End Class

    ''' <summary>
    ''' Finds the host's active IPv4 subnets, pings every candidate address in them, and resolves
    ''' the answering ones to MACs, all on a thread started by the constructor.
    ''' </summary>
    Public Class NetPopulation
        Public Event AutoPopulate_NetWork_Status_Changed(ByVal PercentComplete As Integer)
        Public Event AutoPopulate_NetWork_Completed()
        Private NICs() As Ethernet.NICinfo
        Private IPstr() As String
        Private IPpop As IPpopulation
        Private ret As AutoNet
        ''' <summary>
        ''' Shared and never cleared, so adapter addresses from earlier calls keep being excluded in
        ''' later calls.
        ''' </summary>
        Private Shared CheckedIPs As Queue(Of String)

        Private Shared counter As Integer = 0

        ''' <summary>
        ''' Shared result queues. Whos_Online replaces them on each call, so concurrent sweeps would
        ''' write into the same queues.
        ''' </summary>
        Private Shared OnlineIP As New ConcurrentQueue(Of String)
        Private Shared OfflineIP As New ConcurrentQueue(Of String)
        Private _AutoPopulate_NetWork_ProcentCompleted As Integer = -1

        Private AutoPopulate_NetWork_Status As String = ""
        Private T As Threading.Thread

        Private _Netpopulation As AutoNet = Nothing

        Private _ThreadBusy As Boolean = False

        ''' <summary>
        ''' The busy flag is set before the thread starts, so the getters return Nothing from the
        ''' first moment.
        ''' </summary>
        Sub New()
            T = New Threading.Thread(AddressOf WorkerThread)
            _ThreadBusy = True
            T.Start()
        End Sub

        ''' <summary>
        ''' These are the answering addresses before MAC resolution, in the order their ping threads
        ''' finished.
        ''' </summary>
        ReadOnly Property OnlineIPs As String()
            Get
                If _ThreadBusy Then Return Nothing
                Return IPpop.Online
            End Get
        End Property
        ReadOnly Property OfflineIPs As String()
            Get
                If _ThreadBusy Then Return Nothing
                Return IPpop.Offline
            End Get
        End Property

        ''' <summary>
        ''' The offline addresses, and the online ones with their MACs; Nothing while the worker is
        ''' running.
        ''' </summary>
        ReadOnly Property Netpopulation As AutoNet
            Get
                If _ThreadBusy Then Return Nothing
                Return _Netpopulation
            End Get
        End Property

        ReadOnly Property Busy As Boolean
            Get
                Return _ThreadBusy
            End Get
        End Property

        ReadOnly Property PercentCompleted As Integer
            Get
                Return _AutoPopulate_NetWork_ProcentCompleted
            End Get
        End Property

        ReadOnly Property Status As String
            Get
                Return AutoPopulate_NetWork_Status
            End Get
        End Property

        ''' <summary>
        ''' Runs the steps in a fixed order and reports 0, 15, 30, 45, 60, 75 and 100 percent along
        ''' the way.
        ''' </summary>
        Private Sub WorkerThread()
            _AutoPopulate_NetWork_ProcentCompleted = 0
            RaiseEvent AutoPopulate_NetWork_Status_Changed(0)

            AutoPopulate_NetWork_Status = "Creating array's"
            ret = New AutoNet

            _AutoPopulate_NetWork_ProcentCompleted = 15
            RaiseEvent AutoPopulate_NetWork_Status_Changed(15)
            IPpop = New IPpopulation

            _AutoPopulate_NetWork_ProcentCompleted = 30
            AutoPopulate_NetWork_Status = "Retrieving networkadapters"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(30)
            NICs = Ethernet.NICinfo.GetNICs

            _AutoPopulate_NetWork_ProcentCompleted = 45
            AutoPopulate_NetWork_Status = "Calculating possible subnets"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(45)
            IPstr = CalCulate_Subnet_IPs(NICs)
            _AutoPopulate_NetWork_ProcentCompleted = 60
            AutoPopulate_NetWork_Status = "Checking online IP's"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(60)

            IPpop = Whos_Online(IPstr)
            _AutoPopulate_NetWork_ProcentCompleted = 75
            AutoPopulate_NetWork_Status = "Resolving online IP's"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(75)

            ' Results are stored before _ThreadBusy is cleared, so a caller that sees Busy as
            ' False also sees complete data.
            ret.Offline = IPpop.Offline
            ret.Online = ResolveIPs(IPpop.Online)
            _Netpopulation = ret

            _ThreadBusy = False
            _AutoPopulate_NetWork_ProcentCompleted = 100
            AutoPopulate_NetWork_Status = "Done"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(100)
            RaiseEvent AutoPopulate_NetWork_Completed()


        End Sub

        Private Class IPpopulation
            Public Online() As String
            Public Offline() As String
        End Class
        ''' <summary>
        ''' This starts one thread per address, so a /24 gives 253 threads, and waits for all of
        ''' them before the arrays are taken.
        ''' </summary>
        Private Shared Function Whos_Online(ByVal IPnumbers() As String) As IPpopulation
            ' Fresh queues for each sweep, so results from an earlier sweep are not mixed in.
            OnlineIP = New ConcurrentQueue(Of String)
            OfflineIP = New ConcurrentQueue(Of String)
            Dim Tmp As System.Net.IPAddress = Nothing
            Dim Pings As New List(Of Threading.Thread)

            ' Strings that don't parse as an address are skipped and appear in neither list.
            For index As Integer = 0 To IPnumbers.Length - 1
                If IPAddress.TryParse(IPnumbers(index), Tmp) Then
                    Dim T As New Threading.Thread(AddressOf Ping)
                    T.Start(IPnumbers(index))
                    Pings.Add(T)
                End If
            Next
            ' Joining every thread guarantees that each address has been queued as online or
            ' offline before the arrays are taken.
            Pings.ForEach(Sub(P) P.Join())

            Dim ret As New IPpopulation
            ret.Online = OnlineIP.ToArray
            ret.Offline = OfflineIP.ToArray

            Return ret
        End Function

        Private Shared Sub Ping(ByVal IP As String)

            ' An error, rather than a status, counts as offline too: it would end the process on
            ' this worker thread.
            Try
                Using pingSender As New System.Net.NetworkInformation.Ping
                    ' Each address gets a single echo request with a 100 ms timeout.
                    Dim reply As PingReply = pingSender.Send(IP, 100)

                    If reply.Status = IPStatus.Success Then
                        OnlineIP.Enqueue(IP)
                    Else
                        OfflineIP.Enqueue(IP)
                    End If
                End Using
            Catch
                OfflineIP.Enqueue(IP)
            End Try

        End Sub


        ''' <summary>
        ''' Collects candidate addresses for every active adapter that has a non-zero address and
        ''' mask. Duplicates across adapters on the same subnet are removed, and any adapter address
        ''' recorded in CheckedIPs is left out.
        ''' </summary>
        Public Shared Function CalCulate_Subnet_IPs(ByVal EthernetAdapters() As Ethernet.NICinfo) As String()
            Dim Q As New Queue(Of String)
            Dim SubnetIPstrings() As String = Nothing

            ' Created on first use and kept for the life of the process.
            If IsNothing(CheckedIPs) Then
                CheckedIPs = New Queue(Of String)
            End If

            For Each NIC As Ethernet.NICinfo In EthernetAdapters
                If Not IsNothing(NIC) AndAlso NIC.AdapterActive = True Then
                    If NIC.SubnetMask <> "0.0.0.0" And Not IsNothing(NIC.SubnetMask) Then
                        If NIC.IPaddress <> "0.0.0.0" And Not IsNothing(NIC.IPaddress) Then

                            SubnetIPstrings = ListSubnetIPs(NIC.IPaddress, NIC.SubnetMask)
                            ' The adapter's address is recorded before this adapter's list is
                            ' filtered, so it is also excluded from the lists of later adapters
                            ' that share the subnet.
                            CheckedIPs.Enqueue(NIC.IPaddress)
                            For Each IP As String In SubnetIPstrings
                                Dim skip As Boolean = False
                                ' A linear scan of every checked address for each candidate; skip
                                ' ends True on any match.
                                For Each ip2 As String In CheckedIPs.ToArray
                                    If ip2 = IP And Not skip Then skip = True

                                Next
                                If Not skip Then
                                    ' Queue.Contains is linear, so removing duplicates costs grow
                                    ' with the square of the candidate count.
                                    If Not Q.Contains(IP) Then
                                        Q.Enqueue(IP)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next


            Return Q.ToArray
        End Function

        ''' <summary>
        ''' Lists every host address in the subnet of IPaddr, except IPaddr itself, capped at 32766
        ''' entries. It returns Nothing on any parse error.
        ''' </summary>
        Private Shared Function ListSubnetIPs(ByVal IPaddr As String, ByVal Subnet As String) As String()

            Try
                Dim ipHost As System.Net.IPAddress = System.Net.IPAddress.Parse(IPaddr)
                Dim ipNetmask As System.Net.IPAddress = System.Net.IPAddress.Parse(Subnet)
                ' The Shared counter is reset on each call, and is used for the entry cap below.
                counter = 0

                Dim ResultQ As New Queue(Of String)
                Dim Q1 As New Queue(Of String)
                Dim Q2 As New Queue(Of String)
                Dim Q3 As New Queue(Of String)
                Dim Q4 As New Queue(Of String)
                Dim IPstrings() As String = IPaddr.Split(CChar("."))
                Dim Subnetstrings() As String = Subnet.Split(CChar("."))
                Dim Q As Queue(Of String) = Nothing
                Dim digit As Integer = 0
                Dim digitTest As Integer = 0
                For index As Integer = 0 To 3
                    Select Case index
                        Case 0
                            Q = Q1
                        Case 1
                            Q = Q2
                        Case 2
                            Q = Q3
                        Case 3
                            Q = Q4
                    End Select
                    ' An octet whose mask is 255 is fixed to the host's value. Other octets take
                    ' every value from 0 to 254 that keeps the same masked bits, so 255 never
                    ' appears in a varying octet.
                    If Subnetstrings(index) <> 255 Then
                        For i As Integer = 0 To 254
                            ' A value of 0 is excluded for the first and last octets only.
                            If Not ((index = 0 Or index = 3) And i = 0) Then
                                digit = CType(i And Subnetstrings(index), Integer)
                                digitTest = CType(IPstrings(index) And Subnetstrings(index), Integer)
                                If digit = digitTest Then
                                    Q.Enqueue(i)
                                End If
                            End If
                        Next
                    Else
                        Q.Enqueue(IPstrings(index))
                    End If
                Next

                ' The four candidate lists are combined as a cross product, in ascending order
                ' with the last octet changing fastest.
                For Each s1Str As String In Q1
                    For Each S2Str As String In Q2
                        For Each S3Str As String In Q3
                            For Each S4Str As String In Q4
                                Dim IPadresStr As String = String.Format("{0}.{1}.{2}.{3}", s1Str, S2Str, S3Str, S4Str)
                                If Not IPadresStr = IPaddr Then
                                    counter += 1
                                    ' The counter is checked before the enqueue, so the 32767th
                                    ' address is the first one dropped.
                                    If counter = 32767 Then
                                        Return ResultQ.ToArray
                                    End If
                                    ResultQ.Enqueue(IPadresStr)
                                End If
                            Next
                        Next
                    Next
                Next


                Return ResultQ.ToArray
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns an array the same length as the input. Addresses that fail ARP resolution leave
        ''' Nothing at their index.
        ''' </summary>
        Private Shared Function ResolveIPs(ByVal IPnumbers() As String) As VelveRia.NORVATEC_NetTools.NetInfo()
            Dim ret(IPnumbers.Length - 1) As VelveRia.NORVATEC_NetTools.NetInfo
            Dim deviceName As String = Nothing
            For index As Integer = 0 To IPnumbers.Length - 1


                ' Resolution uses ARP, so it only succeeds for hosts on a directly attached link.
                Dim mac As String = Resolve_IP2MAC(IPnumbers(index))
                If Not IsNothing(mac) Then
                    ' Splits the twelve hex digits into colon-separated pairs, for example
                    ' "001122334455" becomes "00:11:22:33:44:55".
                    deviceName = String.Format("{0}:{1}:{2}:{3}:{4}:{5}", mac.Substring(0, 2), mac.Substring(2, 2), mac.Substring(4, 2), mac.Substring(6, 2), mac.Substring(8, 2), mac.Substring(10, 2))
                    ret(index) = New VelveRia.NORVATEC_NetTools.NetInfo
                    ret(index).IPaddress = IPnumbers(index)
                    ' Addresses with this prefix are shown as NORVATEC followed by the last
                    ' three octets.
                    If deviceName.StartsWith("00:06:77:") Then deviceName = deviceName.Replace("00:06:77:", "NORVATEC")
                    ret(index).MACaddress = deviceName
                End If
            Next

            Return ret
        End Function
    End Class

End Class
