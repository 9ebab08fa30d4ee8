Imports Xunit
Imports CommUSB = Communication_DLL_Final.Communication.USB

''' <summary>
''' Both tests take the two USB libraries through the same steps against a single listed device:
''' connect, send and read back the echo, then disconnect. They run one at a time because each
''' library keeps its state in Shared members.
''' </summary>
Public Class UsbTests

    <Fact>
    Public Sub WelteRioUsb_FindsConnectsEchoesAndDisconnects()
        Dim events As Integer = 0
        ' The counter is raised with Interlocked in case the event fires on another thread. Each
        ' Send should raise the event once, so the waits look for 1 and then 2.
        Dim handler As WelteRio.USB.NewDataAvailableEventHandler = Sub() Threading.Interlocked.Increment(events)
        AddHandler WelteRio.USB.NewDataAvailable, handler
        Try
            Dim devices = WelteRio.USB.getDevices()
            Dim tim = Assert.Single(devices)
            Assert.Equal("TiM", tim.Device_Description)
            Assert.Equal("0ABC", tim.Vendor_ID)
            Assert.Equal("1234", tim.Product_ID)
            Assert.Equal("USB\VID_0ABC&PID_1234\TIM0001", tim.USB_String)

            Assert.True(WelteRio.USB.USB_Connect(tim))
            Assert.True(WelteRio.USB.ConnectionActive)
            Assert.True(WelteRio.USB.Send("sRN LMDscandata"))
            ' Waiting for the event before reading makes sure the echoed data has arrived.
            Assert.True(WaitFor(Function() events = 1))
            Assert.Equal("sRN LMDscandata", WelteRio.USB.Readavailable_string())
            Assert.True(WelteRio.USB.Send(New Byte() {2, 0, 255, 3}))
            Assert.True(WaitFor(Function() events = 2))
            Assert.Equal(New Byte() {2, 0, 255, 3}, WelteRio.USB.Readavailable())
            ' An empty string is expected to throw with "Writer Error" in the message, not to
            ' return False.
            Assert.Contains("Writer Error", Assert.ThrowsAny(Of Exception)(Function() WelteRio.USB.Send("")).Message)

            Assert.True(WelteRio.USB.USB_Disconnect())
            Assert.False(WelteRio.USB.ConnectionActive)
            ' A second disconnect, with no connection open, returns False.
            Assert.False(WelteRio.USB.USB_Disconnect())
            Assert.Contains("Writer Error", Assert.ThrowsAny(Of Exception)(Function() WelteRio.USB.Send(New Byte() {1})).Message)
        Finally
            ' Removing the handler in Finally stops this Shared event from counting into later
            ' tests.
            RemoveHandler WelteRio.USB.NewDataAvailable, handler
        End Try
    End Sub

    <Fact>
    Public Sub CommunicationUsb_FindsConnectsEchoesAndDisconnects()
        Dim events As Integer = 0
        Dim handler As CommUSB.NewDataAvailableEventHandler = Sub() Threading.Interlocked.Increment(events)
        AddHandler CommUSB.NewDataAvailable, handler
        Try
            Dim tim = Assert.Single(CommUSB.getDevices())
            Assert.Equal("TiM", tim.Device_Description)
            Assert.Equal("0ABC", tim.Vendor_ID)
            Assert.Equal("1234", tim.Product_ID)

            Assert.True(CommUSB.USB_Connect(tim))
            Assert.True(CommUSB.ConnectionActive)
            Assert.True(CommUSB.Send("sRN DeviceIdent"))
            Assert.True(WaitFor(Function() events = 1))
            ' This library's read gives bytes, so the expected value is the sent string encoded
            ' with Encoding.Default.
            Assert.Equal(Text.Encoding.Default.GetBytes("sRN DeviceIdent"), CommUSB.Readavailable())
            Assert.True(CommUSB.Send(New Byte() {16, 32, 1}))
            Assert.True(WaitFor(Function() events = 2))
            Assert.Equal(New Byte() {16, 32, 1}, CommUSB.Readavailable())
            ' An empty byte array gets the same writer error as an empty string.
            Assert.Contains("Writer Error", Assert.ThrowsAny(Of Exception)(Function() CommUSB.Send(New Byte() {})).Message)

            Assert.True(CommUSB.USB_Disconnect())
            Assert.False(CommUSB.ConnectionActive)
            ' After disconnecting, a send throws the writer error.
            Assert.Contains("Writer Error", Assert.ThrowsAny(Of Exception)(Function() CommUSB.Send("after close")).Message)
        Finally
            RemoveHandler CommUSB.NewDataAvailable, handler
        End Try
    End Sub

End Class
