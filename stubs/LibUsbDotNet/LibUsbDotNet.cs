// Stand-in for the LibUsbDotNet library, which NuGet does not serve. It holds only the members
// that the two USB classes call, and one plain stand-in device: a "TiM" with vendor id 0ABC and
// product id 1234 that sends back on endpoint 01 each block written to endpoint 02. Like a whole
// device, it transfers only while its interface 0 is claimed.
using System;
using System.Collections.Concurrent;
using System.Threading;
using LibUsbDotNet.Main;

namespace LibUsbDotNet
{
    public interface IUsbDevice
    {
        bool SetConfiguration(byte config);
        bool ClaimInterface(int interfaceID);
        bool ReleaseInterface(int interfaceID);
    }

    public abstract class UsbDevice
    {
        public static string LastErrorString { get; internal set; } = "";

        /// <summary>Returns null when no device answers to the finder's ids.</summary>
        public static UsbDevice OpenUsbDevice(UsbDeviceFinder finder)
        {
            if (finder != null && finder.Vid == EchoDevice.VendorID && finder.Pid == EchoDevice.ProductID)
                return new EchoDevice();
            LastErrorString = "Device not found";
            return null;
        }

        /// <summary>
        /// Exit does nothing in this stub, while LibUsbDotNet uses it to release the library's
        /// resources.
        /// </summary>
        public static void Exit() { }

        public abstract bool IsOpen { get; }
        public abstract bool Close();
        public abstract UsbEndpointWriter OpenEndpointWriter(WriteEndpointID writeEndpointID);
        public abstract UsbEndpointReader OpenEndpointReader(ReadEndpointID readEndpointID);
    }

    /// <summary>The stand-in device: what endpoint 02 takes, endpoint 01 hands back.</summary>
    internal class EchoDevice : UsbDevice, IUsbDevice
    {
        internal const int VendorID = 0x0ABC;
        internal const int ProductID = 0x1234;
        internal readonly BlockingCollection<byte[]> Loop = new BlockingCollection<byte[]>();
        private bool _open = true;
        internal bool Claimed;

        public override bool IsOpen { get { return _open; } }

        public override bool Close()
        {
            _open = false;
            return true;
        }

        public bool SetConfiguration(byte config) { return _open && config == 1; }

        public bool ClaimInterface(int interfaceID)
        {
            Claimed = _open && interfaceID == 0;
            return Claimed;
        }

        public bool ReleaseInterface(int interfaceID)
        {
            Claimed = false;
            return _open;
        }

        /// <summary>
        /// The endpoint id is ignored here, and every writer and reader of one device shares a
        /// single queue; LibUsbDotNet opens the endpoint that is asked for.
        /// </summary>
        public override UsbEndpointWriter OpenEndpointWriter(WriteEndpointID writeEndpointID)
        {
            return new UsbEndpointWriter(this);
        }

        public override UsbEndpointReader OpenEndpointReader(ReadEndpointID readEndpointID)
        {
            return new UsbEndpointReader(this);
        }
    }

    public class UsbEndpointWriter : IDisposable
    {
        private readonly EchoDevice _device;
        private bool _disposed;

        internal UsbEndpointWriter(EchoDevice device) { _device = device; }

        /// <summary>
        /// This stub ignores timeout because Add never waits, whereas LibUsbDotNet passes the
        /// timeout to the transfer and reports a time-out when it runs out.
        /// </summary>
        public ErrorCode Write(byte[] buffer, int timeout, out int transferLength)
        {
            transferLength = 0;
            if (_disposed || !_device.IsOpen || !_device.Claimed)
            {
                UsbDevice.LastErrorString = _disposed || !_device.IsOpen ? "Write on a closed device" : "Interface 0 not claimed";
                return ErrorCode.IoEndpointClosed;
            }
            _device.Loop.Add((byte[])buffer.Clone());
            transferLength = buffer.Length;
            return ErrorCode.None;
        }

        public void Dispose() { _disposed = true; }
    }

    public class UsbEndpointReader
    {
        private readonly EchoDevice _device;
        private Thread _thread;
        private volatile bool _enabled;

        internal UsbEndpointReader(EchoDevice device) { _device = device; }

        public event EventHandler<EndpointDataEventArgs> DataReceived;

        /// <summary>True starts the read thread that raises DataReceived; False ends it.</summary>
        public bool DataReceivedEnabled
        {
            get { return _enabled; }
            set
            {
                _enabled = value;
                if (value && _thread == null)
                {
                    _thread = new Thread(ReadLoop) { IsBackground = true };
                    _thread.Start();
                }
            }
        }

        private void ReadLoop()
        {
            byte[] block;
            while (_enabled && _device.IsOpen)
            {
                if (!_device.Loop.TryTake(out block, 20)) continue;
                var handler = DataReceived;
                if (handler != null) handler(this, new EndpointDataEventArgs(block, block.Length));
            }
            _thread = null;
        }
    }
}

namespace LibUsbDotNet.Main
{
    public enum ErrorCode
    {
        None = 0,
        Success = 0,
        IoEndpointClosed = -1
    }

    public enum WriteEndpointID : byte
    {
        Ep02 = 0x02
    }

    public enum ReadEndpointID : byte
    {
        Ep01 = 0x81
    }

    public class UsbDeviceFinder
    {
        public int Vid { get; private set; }
        public int Pid { get; private set; }

        public UsbDeviceFinder(int vid, int pid)
        {
            Vid = vid;
            Pid = pid;
        }
    }

    public class EndpointDataEventArgs : EventArgs
    {
        public byte[] Buffer { get; private set; }
        public int Count { get; private set; }

        public EndpointDataEventArgs(byte[] buffer, int count)
        {
            Buffer = buffer;
            Count = count;
        }
    }
}
