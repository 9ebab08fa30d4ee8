Imports Communication_DLL_Final
Imports ConvertBytes = VelveRia.NORVATEC_ConvertBytes

''' <summary>
''' Uses each library once on this machine alone: a WelteRio server and client on 127.0.0.1
''' exchanging a framed telegram, the stand-in TiM over Communication.USB, and VelveRia reading a
''' field of the telegram back.
''' </summary>
Module Program

    ''' <summary>
    ''' The TCP part runs first and closes both of its ends before the USB loop starts, and the
    ''' server listens on 2112 before the client connects to that same port.
    ''' </summary>
    Sub Main()
        Dim server As New WelteRio.Ethernet.TCP_server
        server.Server_start(2112)
        Dim client As New WelteRio.Ethernet.TCP_client
        Console.WriteLine("TCP client connected: " & client.Client_Connect("127.0.0.1", 2112))
        client.SendString("sRN LMDscandata", WelteRio.Ethernet.TCP_client.FramingTypes.ColaB_Binairy)
        ' Readavailable is only called once the server reports a queued item; WaitFor does not
        ' signal a timeout, so the next line runs either way.
        WaitFor(Function() server.available > 0)
        Dim telegram = server.Readavailable()
        Console.WriteLine("Server got from " & telegram.ip.ToString & ": " & BitConverter.ToString(telegram.Message))
        Dim lengthField(3) As Byte
        ' The command has 15 characters, so a big-endian write into the four zeroed bytes puts 0F
        ' in the last one, giving 00-00-00-0F to set beside the length bytes of the telegram
        ' printed above.
        ConvertBytes.WriteBytes(lengthField, 0, ConvertBytes.Endian.BigEndian, CUInt("sRN LMDscandata".Length))
        Console.WriteLine("Length field as VelveRia writes it: " & BitConverter.ToString(lengthField))
        ' Sent without naming a client, the reply goes to every connected client, which here is
        ' only the one.
        server.Server_Send("sRA LMDscandata 1")
        WaitFor(Function() client.Available > 0)
        Console.WriteLine("Client got: " & client.Readavailable_string())
        client.Client_Disconnect()
        server.Server_stop()

        For Each device In Communication.USB.getDevices()
            Console.WriteLine("USB device: " & device.Device_Description & " " & device.USB_String)
            ' Communication.USB is used through its type, so each device is connected, asked and
            ' disconnected before the loop moves on to the next.
            Communication.USB.USB_Connect(device)
            Communication.USB.Send("sRN DeviceIdent")
            WaitFor(Function() Communication.USB.available > 0)
            Console.WriteLine("USB answer: " & Text.Encoding.Default.GetString(Communication.USB.Readavailable()))
            Communication.USB.USB_Disconnect()
        Next
    End Sub

    ''' <summary>
    ''' Returns at the first true result or, after 500 tries 10 ms apart (about five seconds), just
    ''' returns, leaving the caller to go on.
    ''' </summary>
    Private Sub WaitFor(condition As Func(Of Boolean))
        For i As Integer = 1 To 500
            If condition() Then Return
            Threading.Thread.Sleep(10)
        Next
    End Sub

End Module
