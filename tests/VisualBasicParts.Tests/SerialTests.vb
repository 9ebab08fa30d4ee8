Imports System.Reflection
Imports Xunit
Imports CommSerial = Communication_DLL_Final.Communication.Serial

Public Class SerialTests

    ''' <summary>
    ''' The other end of a serial line: socat makes a pty whose one end is the port (Port) and
    ''' writes what arrives there to a file (Received), or, as a device, hands on to the port what
    ''' is written to a second pty (Device). /dev/ptmx here is not the mounted /dev/pts's, hence
    ''' the bind mount in a mount namespace of socat's own.
    ''' </summary>
    Private NotInheritable Class PtyPeer
        Implements IDisposable
        Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Private ReadOnly socat As Process
        Public ReadOnly Property Port As String = IO.Path.Combine(folder, "tty")
        Public ReadOnly Property Device As String = IO.Path.Combine(folder, "device")

        Public Sub New(Optional asDevice As Boolean = False)
            IO.Directory.CreateDirectory(folder)
            socat = Process.Start("unshare", "-m sh -c 'mount --bind /dev/pts/ptmx /dev/ptmx; exec socat " &
                                  If(asDevice, "", "-u ") & "pty,raw,echo=0,link=" & Port &
                                  If(asDevice, " pty,raw,echo=0,link=" & Device, " OPEN:" & IO.Path.Combine(folder, "received") & ",creat") & "'")
            Assert.True(WaitFor(Function() IO.File.Exists(Port) AndAlso (Not asDevice OrElse IO.File.Exists(Device))))
        End Sub

        Public Sub Write(bytes As Byte())
            Using stream As New IO.FileStream(Device, IO.FileMode.Open, IO.FileAccess.Write)
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End Sub

        Public Function Received() As Byte()
            Dim file = IO.Path.Combine(folder, "received")
            Return If(IO.File.Exists(file), IO.File.ReadAllBytes(file), New Byte() {})
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not socat.HasExited Then socat.Kill()
            socat.WaitForExit()
            IO.Directory.Delete(folder, True)
        End Sub
    End Class

    <Fact>
    Public Sub WelteRioSerial_OpensSendsAndCloses()
        Dim serial As New WelteRio.Serial()
        Using plain As New PtyPeer(), framed As New PtyPeer()
            Assert.True(serial.Serial_Open(plain.Port, WelteRio.Serial.baudrate._9600, IO.Ports.Parity.None, WelteRio.Serial.databits._8, WelteRio.Serial.Stopbits.one, 500))
            Assert.True(serial.ConnectionActive)
            Assert.True(serial.Send("hello"))
            Assert.True(serial.Send(New Byte() {1, 2, 255}))
            Assert.True(WaitFor(Function() plain.Received().SequenceEqual(New Byte() {104, 101, 108, 108, 111, 1, 2, 255})))

            Assert.True(serial.Serial_Open(framed.Port, WelteRio.Serial.baudrate._115200, IO.Ports.Parity.None, WelteRio.Serial.databits._8, WelteRio.Serial.Stopbits.one, 2, 3, 500))
            Assert.True(serial.ConnectionActive)
            Assert.True(serial.Send(New Byte() {2, 65, 66, 67, 3}))
            Assert.True(WaitFor(Function() framed.Received().SequenceEqual(New Byte() {2, 65, 66, 67, 3})))

            Assert.True(serial.Serial_Close())
            Assert.False(serial.ConnectionActive)
            Assert.False(serial.Send("late"))
            Assert.False(serial.Send(New Byte() {1}))
        End Using
        Assert.False(serial.Serial_Open("/dev/no-such-port", WelteRio.Serial.baudrate._9600, IO.Ports.Parity.None, WelteRio.Serial.databits._8, WelteRio.Serial.Stopbits.one, 500))
    End Sub

    ''' <summary>
    ''' Mono never raises SerialPort.DataReceived, so this does what that event does on Windows:
    ''' once the port holds the given number of bytes, it calls the class's handler.
    ''' </summary>
    Private Shared Sub RaiseDataReceived(owner As Type, instance As Object, count As Integer)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
        Dim port = CType(owner.GetField("SP", flags).GetValue(instance), IO.Ports.SerialPort)
        Assert.True(WaitFor(Function() port.BytesToRead >= count))
        owner.GetMethod("RS232_Recieve_available", flags).Invoke(instance, Nothing)
    End Sub

    ''' <summary>
    ''' A framed packet (start byte 02, end byte 03) that comes in two pieces, after a stray byte,
    ''' is queued whole; bytes without a start byte give no packet. The port of owner (of instance,
    ''' or Nothing for the Shared class) is open on the peer with those start and end bytes.
    ''' </summary>
    Private Shared Sub AssertFramedPacketsWhole(peer As PtyPeer, owner As Type, instance As Object, read As Func(Of Byte()), available As Func(Of Integer))
        peer.Write(New Byte() {&H41, 2, &H42})
        Dim rest = Threading.Tasks.Task.Delay(200).ContinueWith(Sub(t) peer.Write(New Byte() {&H43, 3}))
        RaiseDataReceived(owner, instance, 3)
        Assert.Equal(New Byte() {2, &H42, &H43, 3}, read())

        peer.Write(New Byte() {&H41, &H42})
        RaiseDataReceived(owner, instance, 2)
        Assert.Equal(0, available())
    End Sub

    <Fact>
    Public Sub WelteRioSerial_ReceivesFramedPacketsWhole()
        Dim serial As New WelteRio.Serial()
        Using peer As New PtyPeer(True)
            Assert.True(serial.Serial_Open(peer.Port, WelteRio.Serial.baudrate._9600, IO.Ports.Parity.None, WelteRio.Serial.databits._8, WelteRio.Serial.Stopbits.one, 2, 3, 1000))
            AssertFramedPacketsWhole(peer, GetType(WelteRio.Serial), serial, AddressOf serial.Readavailable, Function() serial.available)
            Assert.True(serial.Serial_Close())
        End Using
    End Sub

    <Fact>
    Public Sub CommunicationSerial_ReceivesFramedMessagesWhole()
        Using peer As New PtyPeer(True)
            Assert.True(CommSerial.Serial_Open(peer.Port, CommSerial.baudrate._9600, IO.Ports.Parity.None, CommSerial.databits._8, CommSerial.Stopbits.one, 2, 3, 1000))
            AssertFramedPacketsWhole(peer, GetType(CommSerial), Nothing, AddressOf CommSerial.Readavailable, Function() CommSerial.available)
            Assert.True(CommSerial.Serial_Close())
        End Using
    End Sub

    <Fact>
    Public Sub CommunicationSerial_OpensSendsAndCloses()
        Using peer As New PtyPeer()
            Assert.True(CommSerial.Serial_Open(peer.Port, CommSerial.baudrate._9600, IO.Ports.Parity.None, CommSerial.databits._8, CommSerial.Stopbits.one, 500))
            Assert.True(CommSerial.ConnectionActive)
            Assert.True(CommSerial.Send("world"))
            Assert.True(CommSerial.Send(New Byte() {9, 8}))
            Assert.True(WaitFor(Function() peer.Received().SequenceEqual(New Byte() {119, 111, 114, 108, 100, 9, 8})))

            Assert.True(CommSerial.Serial_Close())
            Assert.False(CommSerial.ConnectionActive)
            Assert.False(CommSerial.Send("late"))
            Assert.False(CommSerial.Send(New Byte() {1}))
        End Using
    End Sub

End Class
