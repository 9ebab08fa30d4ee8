' Wraps one System.IO.Ports.SerialPort and turns its incoming bytes into whole packets held in a
' first-in-first-out queue. Serial_Open must run first: it closes any earlier port, opens a new
' one and hooks RS232_Recieve_available to DataReceived. That handler cuts packets either by a
' quiet gap or by start and end bytes, depending on which Serial_Open overload ran. It queues each
' packet through AddData and raises NewDataAvailable, after which callers poll available and
' Readavailable. Send writes straight to the open port.
Imports System.Threading
Imports System.IO.Ports

Public Class Serial
    Public Event NewDataAvailable()
    ''' <summary>
    ''' Holds one byte array per finished packet; ConcurrentQueue lets the DataReceived handler,
    ''' which runs on a port thread, enqueue while callers dequeue on another.
    ''' </summary>
    Private CB As New Concurrent.ConcurrentQueue(Of Byte())   'First in first out
    Private Retval() As Byte
    Public ReadOnly Property available As Integer
        Get
            Return CB.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns and removes the oldest packet, or Nothing when the queue is empty; each call hands
    ''' out one packet, however many are queued.
    ''' </summary>
    Public Function Readavailable() As Byte()
        If CB.Count > 0 Then
            CB.TryDequeue(Retval)
            Return Retval
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same as Readavailable, but decodes the packet as ASCII, so bytes above 127 come back as '?'.
    ''' </summary>
    Public Function Readavailable_string() As String
        If CB.Count > 0 Then
            CB.TryDequeue(Retval)
            Return System.Text.Encoding.ASCII.GetString(Retval)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' NewDataAvailable is raised on the thread that queued the data, which is the serial port's
    ''' event thread, not the caller's.
    ''' </summary>
    Private Sub AddData(input As Byte())           'Is thread-safe
        CB.Enqueue(input)
        RaiseEvent NewDataAvailable()
    End Sub
    Dim SP As New SerialPort
    Private _SerialStarted As Boolean = False
    ''' <summary>
    ''' Holds the start byte value from ReadFrom; the framed receive path compares each incoming
    ''' byte with it.
    ''' </summary>
    Dim HeaderBytes As Byte = 0 'Number of first bytes to be the packet-check/identifier
    ''' <summary>
    ''' Chooses the receive path: False cuts packets by a quiet gap, True by start and end bytes;
    ''' each Serial_Open overload sets it.
    ''' </summary>
    Dim UseHeaderbytes As Boolean = False
    Dim FramedReadTimeOut As Integer = 500
    Public ReadOnly Property ConnectionActive As Boolean
        Get
            Return _SerialStarted
        End Get
    End Property

    Public Enum SerialParity
        none = Parity.None
        odd = Parity.Odd
        even = Parity.Even
    End Enum
    Public Enum databits
        _8 = 8
        _7 = 7
    End Enum

    ''' <summary>
    ''' Values 0, 1, 2 line up with System.IO.Ports.StopBits None, One, Two, so a member passes
    ''' straight to the SerialPort constructor.
    ''' </summary>
    Public Enum Stopbits
        [none] 'is not around?
        one
        two
    End Enum
    ''' <summary>
    ''' Each value is the bit rate itself and reaches SerialPort as an Integer.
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

    ''' <summary>
    ''' Unframed open: the previous port is closed and replaced. False comes back when the new port
    ''' can't be opened, leaving ConnectionActive False.
    ''' </summary>
    Public Function Serial_Open(ByVal comport As String, ByVal Baudr As baudrate, ByVal parity As System.IO.Ports.Parity, _
                      ByVal databits As databits, ByVal stopbits As Stopbits, ByVal timeout As Integer) As Boolean
        UseHeaderbytes = False
        If SP IsNot Nothing Then
            SP.Close()
        End If
        _SerialStarted = False
        SP = New System.IO.Ports.SerialPort(comport, Baudr, parity, databits, stopbits)

        Try
            SP.ReadTimeout = timeout
            SP.Open()
        Catch ex As Exception
            Return False
        End Try
        ' Attached only after Open succeeds, and SP is a new object each time, so handlers never
        ' stack on one port.
        AddHandler SP.DataReceived, AddressOf RS232_Recieve_available
        _SerialStarted = True
        Return True
    End Function
    ''' <summary>
    ''' Framed open with ReadFrom as start byte and ReadTo as end byte: for ReadFrom 2 and ReadTo 3,
    ''' incoming bytes 9, 2, 5, 3 queue the packet 2, 5, 3 and drop the 9.
    ''' </summary>
    Public Function Serial_Open(ByVal comport As String, ByVal Baudr As baudrate, ByVal parity As System.IO.Ports.Parity, _
                                    ByVal databits As databits, ByVal stopbits As Stopbits, ByVal ReadFrom As Byte, ByVal ReadTo As Byte, ByVal Timeout As Integer) As Boolean
        UseHeaderbytes = True
        HeaderBytes = ReadFrom

        If SP IsNot Nothing Then
            SP.Close()
        End If
        _SerialStarted = False
        SP = New System.IO.Ports.SerialPort(comport, Baudr, parity, databits, stopbits)

        Try
            SP.ReadTimeout = Timeout
            ' ReadTo is kept as the one-character NewLine so the receive handler can read the end
            ' byte back with AscW.
            SP.NewLine = Chr(ReadTo)
            SP.Open()
        Catch ex As Exception
            Return False
        End Try
        AddHandler SP.DataReceived, AddressOf RS232_Recieve_available
        _SerialStarted = True
        Return True
    End Function
    ''' <summary>
    ''' Returns False once SP is Nothing after an earlier close; Serial_Open copes with a Nothing SP
    ''' and builds a new port.
    ''' </summary>
    Public Function Serial_Close() As Boolean
        If SP IsNot Nothing Then
            SP.Close()
            _SerialStarted = False
            SP = Nothing
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Both Send overloads return False without writing when SP is Nothing or the port is closed; a
    ''' string goes out through the port's Encoding.
    ''' </summary>
    Public Function Send(ByVal str As String) As Boolean
        If SP IsNot Nothing Then
            If SP.IsOpen Then
                SP.Write(str)
                Return True
            End If
        End If
        Return False
    End Function
    Public Function Send(ByVal str As Byte()) As Boolean
        If SP IsNot Nothing Then
            If SP.IsOpen Then
                SP.Write(str, 0, str.Length)
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Any exception, including a ReadByte timeout in the middle of a framed packet, is swallowed
    ''' here, and the partial packet is dropped.
    ''' </summary>
    Private Sub RS232_Recieve_available()
        ' Bytes collect here, and only the finished array reaches the queue through AddData.
        Dim Packet As Concurrent.ConcurrentQueue(Of Byte) = New Concurrent.ConcurrentQueue(Of Byte)        'Temporary package container
        Try
            If UseHeaderbytes = False Then
                Do
                    ' The buffer is drained, then checked again after 20 ms; bytes arriving within
                    ' that pause join the same packet, while a longer gap leaves them for a later
                    ' DataReceived call and a new packet.
                    While SP.BytesToRead > 0
                        Packet.Enqueue(SP.ReadByte)
                    End While
                    Thread.Sleep(20)       '1 character time .. total waitingtime = characters within a message
                Loop While SP.BytesToRead > 0
            Else
                ' Bytes before the start byte are discarded.
                Dim Start As Integer = -1
                ' Start begins at -1, which no byte can equal, so reading goes on until the start
                ' byte appears or the buffer runs dry.
                While SP.BytesToRead > 0 AndAlso Start <> HeaderBytes
                    Start = SP.ReadByte
                End While
                ' Without a start byte there is no packet. The loop above consumed the start byte,
                ' so it is put back at the front of the packet.
                If Start = HeaderBytes Then
                    Packet.Enqueue(HeaderBytes)
                    ' The packet is read up to its end byte (NewLine, from ReadTo); ReadByte waits
                    ' up to the read timeout for bytes still on their way, so a packet that
                    ' arrives in pieces stays whole.
                    Dim Received As Integer
                    Do
                        Received = SP.ReadByte
                        Packet.Enqueue(Received)
                    Loop Until Received = AscW(SP.NewLine)
                End If
            End If

            ' Count is 0 when an earlier handler call already drained the bytes or no start byte
            ' came, so empty packets never reach the queue.
            If Packet.Count > 0 Then AddData(Packet.ToArray)    'Add a complete package 
        Catch ex As Exception
        End Try

    End Sub

    Public Function ListComPorts() As String()
        Dim Portnumber As Integer
        Dim Ports() As String = IO.Ports.SerialPort.GetPortNames

        For i = 0 To Ports.Length - 1
            ' Names are padded to five digits so the string sort follows port number: COM10 and
            ' COM3 become 00010 and 00003 and sort as 3 before 10.
            Ports(i) = Ports(i).Replace("COM", "").PadLeft(5, "0"c)
        Next
        Array.Sort(Ports)

        Dim ComString() As String = New String(Ports.Length - 1) {}
        For i = 0 To Ports.Length - 1
            ' Assigning the padded text to an Integer drops the zeros again, so 00003 becomes
            ' COM3; this relies on each name being COM followed by digits.
            Portnumber = Ports(i)
            ComString(i) = "COM" + CStr(Portnumber)
        Next
        Return ComString
    End Function

End Class
