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

End Module
