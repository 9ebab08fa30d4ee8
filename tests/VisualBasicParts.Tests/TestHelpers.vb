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

    ''' <summary>
    ''' Writes 90 short pieces to each client in turn ("a100;", "b100;", "a101;"..., a letter per
    ''' client), in bursts of three with 20 ms between them so that the server's monitor passes see
    ''' data many times, and gives back what each client wrote.
    ''' </summary>
    Public Function WritePieces(ParamArray clients() As Net.Sockets.TcpClient) As String()
        Dim written(clients.Length - 1) As String
        For i = 100 To 189
            For c = 0 To clients.Length - 1
                Dim piece = ChrW(AscW("a"c) + c) & i & ";"
                clients(c).GetStream().Write(Text.Encoding.ASCII.GetBytes(piece), 0, piece.Length)
                written(c) &= piece
            Next
            If i Mod 3 = 2 Then Threading.Thread.Sleep(20)
        Next
        Return written
    End Function

    ''' <summary>
    ''' Writes four megabytes of text to the client in 700-byte writes and tells whether the same
    ''' bytes come out of read, called until it gives Nothing, within five seconds.
    ''' </summary>
    Public Function BulkArrivesWhole(client As Net.Sockets.TcpClient, read As Func(Of Byte())) As Boolean
        Dim bytes = Text.Encoding.ASCII.GetBytes(String.Concat(Enumerable.Range(0, 800000).Select(Function(i) i.ToString("x5"))))
        For offset = 0 To bytes.Length - 1 Step 700
            client.GetStream().Write(bytes, offset, Math.Min(700, bytes.Length - offset))
        Next
        Dim received As New IO.MemoryStream
        WaitFor(Function()
                    Dim message = read()
                    While message IsNot Nothing
                        received.Write(message, 0, message.Length)
                        message = read()
                    End While
                    Return received.Length >= bytes.Length
                End Function)
        Return received.ToArray().SequenceEqual(bytes)
    End Function

    ''' <summary>
    ''' Appends a server message to what its sender's port has sent so far.
    ''' </summary>
    Public Sub JoinPerSender(joined As Dictionary(Of Integer, String), port As Integer, message As Byte())
        SyncLock joined
            joined(port) = If(joined.ContainsKey(port), joined(port), "") & Text.Encoding.ASCII.GetString(message)
        End SyncLock
    End Sub

    Public Function JoinedLength(joined As Dictionary(Of Integer, String)) As Integer
        SyncLock joined
            Return joined.Values.Sum(Function(s) s.Length)
        End SyncLock
    End Function

End Module
