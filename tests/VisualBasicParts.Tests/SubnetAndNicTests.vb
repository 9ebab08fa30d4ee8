Imports System.Net
Imports Xunit
Imports CommEthernet = Communication_DLL_Final.Communication.Ethernet

Public Class SubnetAndNicTests

    <Fact>
    Public Sub WelteRioIsSameSubnet_ComparesUnderBothMasks()
        Dim mask24 = IPAddress.Parse("255.255.255.0")
        ' Both addresses under /24 share 192.168.1, so the result is true; the next line differs
        ' in the third octet and is false.
        Assert.True(WelteRio.NetTools.IsSameSubnet(IPAddress.Parse("192.168.1.10"), mask24, IPAddress.Parse("192.168.1.200"), mask24))
        Assert.False(WelteRio.NetTools.IsSameSubnet(IPAddress.Parse("192.168.1.10"), mask24, IPAddress.Parse("192.168.2.10"), mask24))
        Assert.True(WelteRio.NetTools.IsSameSubnet("10.1.2.3", "255.0.0.0", "10.200.2.3", "255.0.0.0"))
        ' Under /16 both would be in 10.1, but the masks differ and the result is false; the
        ' fourth case below, with equal /16 masks, is true.
        Assert.False(WelteRio.NetTools.IsSameSubnet("10.1.1.5", "255.255.0.0", "10.1.2.5", "255.255.255.0"))
        ' A Nothing address gives False rather than an exception, whereas an unparsable string
        ' gives FormatException.
        Assert.False(WelteRio.NetTools.IsSameSubnet(Nothing, mask24, IPAddress.Parse("192.168.1.200"), mask24))
        Assert.Throws(Of FormatException)(Function() WelteRio.NetTools.IsSameSubnet("192.168.1.10", "255.255.255.0", "not an address", "255.255.255.0"))
    End Sub

#Disable Warning BC40000 ' IsSameSubnet_OLD is marked obsolete
    <Fact>
    Public Sub CommunicationIsSameSubnet_AndTheOldFormAgree()
        Dim cases = {
            ({"192.168.1.10", "255.255.255.0", "192.168.1.200", "255.255.255.0"}, True),
            ({"192.168.1.10", "255.255.255.0", "192.168.2.10", "255.255.255.0"}, False),
            ({"10.1.1.5", "255.255.0.0", "10.1.2.5", "255.255.255.0"}, False),
            ({"10.1.1.5", "255.255.0.0", "10.1.2.5", "255.255.0.0"}, True)}
        For Each c In cases
            Dim a = c.Item1
            Assert.Equal(c.Item2, CommEthernet.IsSameSubnet(a(0), a(1), a(2), a(3)))
            ' The obsolete form must give the same answer as the current one in every case.
            Assert.Equal(c.Item2, CommEthernet.IsSameSubnet_OLD(a(0), a(1), a(2), a(3)))
        Next
        Assert.Throws(Of FormatException)(Function() CommEthernet.IsSameSubnet("x", "255.0.0.0", "10.0.0.1", "255.0.0.0"))
    End Sub
#Enable Warning BC40000

    ''' <summary>
    ''' Six pairs of uppercase hex digits joined by colons, as in 00:06:77:5A:17:01; lowercase
    ''' digits or dashes would fail it.
    ''' </summary>
    Private Shared ReadOnly MacPattern As String = "^([0-9A-F]{2}:){5}[0-9A-F]{2}$"

    ''' <summary>
    ''' The test network's host adapter holds its IPv4 address and, listed after it, an IPv6 one.
    ''' </summary>
    Private Shared Function HostAdapterName() As String
        ' Single fails if no adapter, or more than one, is named veth-host; the Description is
        ' returned because NICinfo's Adaptername is compared against descriptions.
        Dim host = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Single(Function(n) n.Name = "veth-host")
        ' With an IPv6 address also present, the later IPaddress check shows that the library
        ' picks the IPv4 one.
        Assert.Contains(host.GetIPProperties().UnicastAddresses, Function(u) u.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6)
        Return host.Description
    End Function

    <TestbedFact>
    Public Sub WelteRioNicInfo_ListsAdaptersWithoutLoopbackAddresses()
        Dim nics = WelteRio.Ethernet.NICinfo.GetNICs()
        ' The library must list the same adapters as the platform, and in the same order.
        Assert.Equal(Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Select(Function(n) n.Description), nics.Select(Function(n) n.Adaptername))
        Assert.All(nics, Sub(n) Assert.Matches(MacPattern, n.MACaddress))
        Dim host = nics.Single(Function(n) n.Adaptername = HostAdapterName())
        Assert.Equal(Environment.GetEnvironmentVariable("TESTBED_HOST_IP"), host.IPaddress)
        Assert.Equal("255.255.255.0", host.SubnetMask)
        ' An instance method, unlike the Shared GetNICs, and no loopback address may appear in its
        ' result.
        Dim addresses = New WelteRio.Ethernet.NICinfo().GetAssignedIPAddresses()
        Assert.DoesNotContain(addresses, Function(a) IPAddress.IsLoopback(a))
    End Sub

    <TestbedFact>
    Public Sub CommunicationNicInfo_ListsAdaptersWithoutLoopbackAddresses()
        ' The same checks as the WelteRio test, made on the Communication form, whose list method
        ' is GetNICinfo.
        Dim nics = CommEthernet.NICinfo.GetNICinfo()
        Assert.Equal(Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Select(Function(n) n.Description), nics.Select(Function(n) n.Adaptername))
        Assert.All(nics, Sub(n) Assert.Matches(MacPattern, n.MACaddress))
        Dim host = nics.Single(Function(n) n.Adaptername = HostAdapterName())
        Assert.Equal(Environment.GetEnvironmentVariable("TESTBED_HOST_IP"), host.IPaddress)
        Assert.Equal("255.255.255.0", host.SubnetMask)
        Dim addresses = New CommEthernet.NICinfo().GetAssignedIPAddresses()
        Assert.DoesNotContain(addresses, Function(a) IPAddress.IsLoopback(a))
    End Sub

End Class
