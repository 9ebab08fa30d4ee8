' Talks to one USB device at a time through LibUsbDotNet, with all state Shared, so every caller
' works on the same connection and receive queue. getDevices finds supported devices through WMI
' and returns their descriptions and hex VID/PID strings. One of these goes to USB_Connect, which
' opens the device, a writer on endpoint 2 and an event-driven reader on endpoint 1. Each reader
' event is copied into the queue and announced with NewDataAvailable, and callers drain it with
' Readavailable. Send writes with a 5 second timeout and throws on failure, and USB_Disconnect
' undoes the connection.
Imports System.Management
Imports System.Windows.Forms
Imports LibUsbDotNet
Imports LibUsbDotNet.Main

Public Class USB
    Public Shared Event NewDataAvailable()
    ''' <summary>
    ''' A single queue for the whole process, since the class is all Shared; every block from
    ''' OnRxEndPointData lands here.
    ''' </summary>
    Private Shared CB As New Concurrent.ConcurrentQueue(Of Byte())   'First in first out
    Private Shared Retval() As Byte
    Shared MyUsbFinder As Object           ' Find a specific USB device by VID and PID
    Shared MyUsbDevice As UsbDevice     ' This is the device that is opened by OpenUsbDevice method. 
    Shared VID As Integer               'Usb Vendor ID
    Shared PID As Integer               'Usb Product ID
    Private Shared writer As UsbEndpointWriter
    Private Shared reader As UsbEndpointReader
    ''' <summary>
    ''' Result of the latest write, checked by both Send overloads.
    ''' </summary>
    Shared ec As ErrorCode = Nothing
    ''' <summary>
    ''' Device descriptions accepted by getDevices and checked by USB_Connect; they must equal the
    ''' WMI Description exactly.
    ''' </summary>
    Shared SupportedDevices() As String = {"TiM"}

    Public Shared ReadOnly Property available As Integer
        Get
            Return CB.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns and removes the oldest received block, or Nothing when none is queued.
    ''' </summary>
    Public Shared Function Readavailable() As Byte()
        If CB.Count > 0 Then
            CB.TryDequeue(Retval)
            Return Retval
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Decodes as ASCII, while the string Send encodes with Encoding.Default, so text beyond ASCII
    ''' does not come back as it was sent.
    ''' </summary>
    Public Shared Function Readavailable_string() As String
        If CB.Count > 0 Then
            CB.TryDequeue(Retval)
            Return System.Text.Encoding.ASCII.GetString(Retval)
        Else
            Return Nothing
        End If
    End Function
    Private Shared Sub AddData(input As Byte())           'Is thread-safe
        CB.Enqueue(input)
        RaiseEvent NewDataAvailable()
    End Sub
    Private Shared _isconnected As Boolean = False 'Boolean to indicate current connection state
    Public Shared ReadOnly Property ConnectionActive As Boolean
        Get
            Return _isconnected
        End Get
    End Property

    ''' <summary>
    ''' Structure to hold Device data
    ''' </summary>
    Structure USBdev
        Dim Device_Description As String
        Dim Vendor_ID As String
        Dim Product_ID As String
        Dim Class_GUID As String
        Dim USB_String As String
    End Structure

    ''' <summary>
    ''' Connect to and USB device
    ''' </summary>
    ''' <param name="Dev">Structure of type USBdev to be connected</param>
    Public Shared Function USB_Connect(ByVal Dev As USBdev) As Boolean
        ' An unlisted description only shows a message box; the connection attempt still goes on.
        If Not SupportedDevices.Contains(Dev.Device_Description) Then MessageBox.Show("Unsupported Device")
        ' Every failure inside this Try, including OpenUsbDevice finding no device and the next
        ' call then failing, ends as the same generic exception, so USB_Connect returns True or
        ' throws, never False.
        Try
            ' Vendor_ID and Product_ID are hex text as cut from the PnP ID by getDevices; the &h
            ' prefix makes CInt read them as hex, so 1A2B gives 6699.
            MyUsbFinder = New UsbDeviceFinder(CInt("&h" & Dev.Vendor_ID), CInt("&h" & Dev.Product_ID))
            MyUsbDevice = UsbDevice.OpenUsbDevice(MyUsbFinder)

            ' A whole (libusb-win32) device needs its configuration set and interface 0 claimed
            ' before its endpoints transfer; USB_Disconnect releases the interface again.
            Dim wholeUsbDevice As IUsbDevice = TryCast(MyUsbDevice, IUsbDevice)
            If Not wholeUsbDevice Is Nothing Then
                wholeUsbDevice.SetConfiguration(1)
                wholeUsbDevice.ClaimInterface(0)
            End If

            'Seteup writer
            writer = MyUsbDevice.OpenEndpointWriter(WriteEndpointID.Ep02)

            ' Send writes to endpoint 2 and data arrives on endpoint 1. Enabling DataReceived
            ' starts the reader raising events, and _isconnected is set only after both endpoints
            ' are open.
            reader = MyUsbDevice.OpenEndpointReader(ReadEndpointID.Ep01)
            AddHandler reader.DataReceived, AddressOf OnRxEndPointData
            reader.DataReceivedEnabled = True
            _isconnected = True
            Return True
        Catch ex As Exception
            Throw New Exception("Error opening device")
        End Try

    End Function

    ''' <summary>
    ''' Disconnect from USB device
    ''' </summary>
    Public Shared Function USB_Disconnect() As Boolean

        ' Returns False when no device object exists; otherwise it tears down, calls
        ' UsbDevice.Exit and returns True even if the device was already closed.
        If Not MyUsbDevice Is Nothing Then
            If MyUsbDevice.IsOpen Then

                'If device needs to be released, an IUsbDevice has to be used
                Dim wholeUsbDevice As IUsbDevice = TryCast(MyUsbDevice, IUsbDevice)
                If Not wholeUsbDevice Is Nothing Then
                    ' Release wholeUsbDevice, To use libusb-win32-device
                    wholeUsbDevice.ReleaseInterface(0)
                End If

                ' The reader's thread and handler end with the device.
                reader.DataReceivedEnabled = False
                RemoveHandler reader.DataReceived, AddressOf OnRxEndPointData
                writer.Dispose()
                MyUsbDevice.Close()
            End If
            ' Clearing MyUsbDevice makes a second call return False.
            MyUsbDevice = Nothing

            'Free usb resources
            UsbDevice.Exit()
            _isconnected = False
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Send a string to USB
    ''' </summary>
    Public Shared Function Send(ByVal str As String) As Boolean
        ' Empty text and a write that doesn't report Success both throw, and the catch wraps the
        ' message again as Writer Error, so this returns True or throws. The write waits up to
        ' 5000 ms, text is encoded in the system's ANSI code page, and before USB_Connect writer
        ' is Nothing, so the call throws too.
        Try
            If Not String.IsNullOrEmpty(str) Then
                Dim bytesWritten As Integer
                ec = writer.Write(System.Text.Encoding.Default.GetBytes(str), 5000, bytesWritten)
                If ec <> ErrorCode.Success Then
                    Throw New Exception(UsbDevice.LastErrorString)
                End If
                Return True
            Else
                Throw New Exception("Nothing to do.")
            End If
        Catch ex As Exception
            Throw New Exception("Writer Error: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Send a datastring (Byte()) to USB
    ''' </summary>
    Public Shared Function Send(ByVal str As Byte()) As Boolean
        ' Same rules as the string overload, with the bytes sent unchanged; an empty array throws.
        Try
            If str.Length <> 0 Then
                Dim bytesWritten As Integer
                ec = writer.Write(str, 5000, bytesWritten)
                If ec <> ErrorCode.Success Then
                    Throw New Exception(UsbDevice.LastErrorString)
                End If
                Return True
            Else
                Throw New Exception("Nothing to do.")
            End If
        Catch ex As Exception
            Throw New Exception("Writer Error: " & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Copies only the e.Count bytes actually received into a fresh array, so the queued block
    ''' holds just this transfer and is separate from the reader's buffer.
    ''' </summary>
    Private Shared Sub OnRxEndPointData(sender As Object, e As EndpointDataEventArgs)
        Dim RecBuffer As Byte() = New Byte(e.Count - 1) {}
        Array.Copy(e.Buffer, RecBuffer, e.Count)
        AddData(RecBuffer)
    End Sub

    ''' <summary>
    ''' Get a list of supported USB devices
    ''' </summary>
    Public Shared Function getDevices() As USBdev()

        ' Lists each device attached to a USB controller; each Dependent is a WMI object path
        ' whose part after the first '=' is the PnP DeviceID.
        Dim searcher As New ManagementObjectSearcher( _
            "Select * from Win32_USBControllerDevice")
        Dim collection As ManagementObjectCollection = searcher.Get()
        Dim Ret As New List(Of USBdev)
        For Each device As ManagementObject In collection
            Dim Dependent As String = device("Dependent").ToString().Replace("""", "")
            ' Removing the quotes keeps the path's doubled backslashes, which is the escaping the
            ' WQL string literal below needs.
            Dim DeviceID As String = Dependent.Substring(Dependent.IndexOf("=") + 1)

            Dim searcher2 As ManagementObjectSearcher = _
               New ManagementObjectSearcher( _
                   "Select * From Win32_PnPEntity Where DeviceID = '" & DeviceID & "'")
            Dim collection2 As ManagementObjectCollection = searcher2.Get()
            For Each device2 As ManagementObject In collection2
                ' A device missing a field throws here and is skipped by the empty Catch, so one
                ' odd entry doesn't end the scan.
                Try
                    ' Hubs are left out by their service name, compared in lower case.
                    If device2("SERVICE").tolower <> "usbhub" Then
                        If SupportedDevices.Contains(device2("Description")) Then
                            Dim FoundDevice As USBdev = Nothing
                            Dim USBString As String = device2("PNPDeviceID")
                            ' VID and PID are the four hex characters after VID_ and PID_:
                            ' USB\VID_1A2B&PID_0003\... gives 1A2B and 0003, the form USB_Connect
                            ' parses.
                            Dim USBVID As String = USBString.Substring(USBString.IndexOf("VID_") + 4, 4)
                            Dim USBPID As String = USBString.Substring(USBString.IndexOf("PID_") + 4, 4)

                            FoundDevice.Device_Description = device2("Description")
                            FoundDevice.Vendor_ID = USBVID
                            FoundDevice.Product_ID = USBPID
                            FoundDevice.Class_GUID = device2("CLASSGUID")
                            FoundDevice.USB_String = USBString
                            Ret.Add(FoundDevice)
                        End If
                    End If
                Catch
                End Try
            Next
        Next
        ' An empty array comes back when no supported device is found.
        Return Ret.ToArray
    End Function
End Class
