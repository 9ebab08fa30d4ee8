Imports System.Net
Imports Xunit
Imports CommEthernet = Communication_DLL_Final.Communication.Ethernet

''' <summary>
''' A test that broadcasts, pings, asks ARP or reads the test network's adapter: it runs only on
''' the test network that tests/testbed.sh makes, which names its addresses in TESTBED_HOST_IP and
''' TESTBED_DEVICE_IP, and is skipped elsewhere so that no such traffic reaches this machine's own
''' network.
''' </summary>
Public Class TestbedFactAttribute
    Inherits FactAttribute

    Public Sub New()
        ' Only the device address is checked, although the tests also read TESTBED_HOST_IP and
        ' TESTBED_UNUSED_IP and count on them being set along with it.
        If Environment.GetEnvironmentVariable("TESTBED_DEVICE_IP") Is Nothing Then Skip = "runs only inside tests/testbed.sh"
    End Sub
End Class

Public Class NetworkTests

    ''' <summary>
    ''' Read when the instance is built; outside the test network these are Nothing, but every test
    ''' that uses them is skipped there.
    ''' </summary>
    Private ReadOnly HostIP As String = Environment.GetEnvironmentVariable("TESTBED_HOST_IP")
    Private ReadOnly DeviceIP As String = Environment.GetEnvironmentVariable("TESTBED_DEVICE_IP")
    Private ReadOnly UnusedIP As String = Environment.GetEnvironmentVariable("TESTBED_UNUSED_IP")
    ''' <summary>
    ''' Sent as is by both UDP tests; the device is expected to answer it with a packet whose first
    ''' byte is 0x90.
    ''' </summary>
    Private Shared ReadOnly Discover As Byte() = {&H10, 0, 0, 0, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, 1, 0, 0, 0, 0, 0}

    ''' <summary>
    ''' Reads what arrives until the device's reply (first byte 90) shows; the sender's own
    ''' broadcast comes back to it as well and is passed over.
    ''' </summary>
    Private Shared Function AwaitReply(read As Func(Of Byte())) As Byte()
        ' Stays Nothing until a matching packet is read, and once set it also ends the wait.
        Dim reply As Byte() = Nothing
        WaitFor(Function()
                    Dim data = read()
                    ' Each poll takes one queued item; an item with any other first byte is
                    ' dropped for good rather than put back.
                    If data IsNot Nothing AndAlso data(0) = &H90 Then reply = data
                    Return reply IsNot Nothing
                End Function)
        ' Nothing when the wait ran out before any matching packet came.
        Return reply
    End Function

    <TestbedFact>
    Public Sub Devicediscovery_FindsTheDeviceOnce()
        Dim progress As New Concurrent.ConcurrentBag(Of Integer)
        Dim completed As Boolean = False
        ' No start call is made: the test relies on discovery beginning when the object is built
        ' and on IsBusy staying true until it ends.
        Dim discovery As New WelteRio.NetTools.Devicediscovery
        ' A concurrent bag collects progress values, because the handler may run while the test
        ' thread is reading them.
        AddHandler discovery.AutoDiscovery_Progress_Changed, Sub(p) progress.Add(p)
        AddHandler discovery.AutoDiscovery_Completed, Sub() completed = True
        Assert.True(WaitFor(Function() Not discovery.IsBusy, 20000))
        ' IsBusy and the Completed event are waited for separately, so the test does not depend on
        ' which of the two happens first.
        Assert.True(WaitFor(Function() completed))
        Assert.Equal(100, progress.Max())
        Assert.Equal(100, discovery.AutoDiscovery_ProcentCompleted)

        ' Assert.Single fails if the device answers more than once or if any other device answers.
        Dim device = Assert.Single(discovery.AutoDiscovery_Get_found_Devices)
        Assert.Equal("00:06:77:5A:17:01", device.MAC)
        Assert.Equal(DeviceIP, device.IPaddress)
        Assert.Equal("255.255.255.0", device.SubnetMask)
        Assert.Equal("StandIn_Scanner", device.DeviceType)
        Assert.Equal("2112", device.Hostport)
        Assert.True(device.HAsDHCPclient)
        Assert.False(device.DHCPenabled)
        Assert.True(device.DHCPisReadOnly)
    End Sub

    <TestbedFact>
    Public Sub NetPopulation_FindsTheDeviceOnlineWithItsMac()
        Dim population As New WelteRio.NetTools.NetPopulation
        Dim onCompleted As VelveRia.NORVATEC_NetTools.AutoNet = Nothing
        ' The population is taken at event time, so it reflects the finished scan and not a later
        ' state.
        AddHandler population.AutoPopulate_NetWork_Completed, Sub() onCompleted = population.Netpopulation
        Assert.True(WaitFor(Function() onCompleted IsNot Nothing, 30000))
        Assert.Equal(100, population.PercentCompleted)
        Assert.Equal({DeviceIP}, population.OnlineIPs)

        Dim online = Assert.Single(onCompleted.Online)
        Assert.Equal(DeviceIP, online.IPaddress)
        Assert.Equal("NORVATEC5A:17:01", online.MACaddress)
        ' For a device at a.b.c.d this keeps a.b.c. with its dot; the other 252 of the 254 host
        ' addresses must all come out offline, and both lists are sorted so their order plays no
        ' part.
        Dim subnet = DeviceIP.Substring(0, DeviceIP.LastIndexOf(".") + 1)
        Dim others = Enumerable.Range(1, 254).Select(Function(n) subnet & n).Except({HostIP, DeviceIP})
        Assert.Equal(others.OrderBy(Function(ip) ip), onCompleted.Offline.OrderBy(Function(ip) ip))
    End Sub

    <TestbedFact>
    Public Sub ResolveIP2MAC_GivesTheDeviceMacAndNothingForNobody()
        ' The same MAC as discovery gives, written as 12 hex digits without colons; the string and
        ' IPAddress overloads must agree, and an address nobody holds gives Nothing.
        Assert.Equal("0006775A1701", WelteRio.NetTools.Resolve_IP2MAC(DeviceIP))
        Assert.Equal("0006775A1701", WelteRio.NetTools.Resolve_IP2MAC(IPAddress.Parse(DeviceIP)))
        Assert.Null(WelteRio.NetTools.Resolve_IP2MAC(UnusedIP))
    End Sub

    <TestbedFact>
    Public Sub WelteRioUdp_BroadcastsAndReceivesTheDeviceReply()
        Dim udp As New WelteRio.Ethernet.UDP
        Dim events As Integer = 0
        AddHandler udp.NewDataAvailable, Sub() Threading.Interlocked.Increment(events)
        ' Local and remote port are both 30718, which the other UDP test also uses.
        Assert.True(udp.UDP_open(30718, 30718))
        Try
            ' Empties the queue first, so the reply that is awaited belongs to this broadcast.
            While udp.Readavailable() IsNot Nothing : End While
            Assert.True(udp.Send_BroadcastMessage(Discover))
            Assert.Contains(DeviceIP, Text.Encoding.ASCII.GetString(AwaitReply(AddressOf udp.Readavailable)))
            ' Counted with Interlocked, because the handler may run alongside the test thread.
            Assert.True(WaitFor(Function() events >= 1))
            Assert.True(udp.Send_BroadcastMessage(Chr(&H10) & "discover"))
            Assert.NotNull(AwaitReply(AddressOf udp.Readavailable))
        Finally
            Assert.True(udp.UDP_Close())
        End Try
        Assert.False(udp.UDP_Started)
    End Sub

    <TestbedFact>
    Public Sub CommunicationUdp_BroadcastsAndReceivesTheDeviceReply()
        Dim udp As New CommEthernet.UDP
        Dim events As Integer = 0
        AddHandler udp.NewDataAvailable, Sub() Threading.Interlocked.Increment(events)
        Assert.True(udp.UDP_open(30718, 30718))
        Try
            Assert.True(udp.Send_BroadcastMessage(Discover))
            Dim reply = AwaitReply(AddressOf udp.Readavailable)
            ' Unlike the other UDP test, this one expects the device address in the form of an
            ' Item element whose key is IPAddress.
            Assert.Contains("<Item key=""IPAddress"" value=""" & DeviceIP & """/>", Text.Encoding.ASCII.GetString(reply))
            Assert.True(WaitFor(Function() events >= 1))
        Finally
            Assert.True(udp.UDP_Close())
        End Try
        Assert.False(udp.UDP_Started)
    End Sub

End Class
