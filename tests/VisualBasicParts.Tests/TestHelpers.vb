Imports Xunit

' The libraries keep process-wide Shared state (one TCP server, serial port, USB device and UDP
' socket per library), so the tests of this assembly run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestHelpers

    ''' <summary>
    ''' Polls the condition for up to five seconds and tells whether it became true.
    ''' </summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim watch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < timeoutMs
            If condition() Then Return True
            Threading.Thread.Sleep(10)
        End While
        Return condition()
    End Function


    ''' <summary>
    ''' One read of what has arrived on a plain socket, waiting up to two seconds.
    ''' </summary>
    Public Function Receive(client As Net.Sockets.TcpClient) As Byte()
        Dim buffer(4095) As Byte
        client.ReceiveTimeout = 2000
        Dim count = client.GetStream().Read(buffer, 0, buffer.Length)
        Return buffer.Take(count).ToArray()
    End Function

    Public Function ReceiveString(client As Net.Sockets.TcpClient) As String
        Return Text.Encoding.ASCII.GetString(Receive(client))
    End Function

    Public Function LocalPort(client As Net.Sockets.TcpClient) As Integer
        Return CType(client.Client.LocalEndPoint, Net.IPEndPoint).Port
    End Function

End Module
