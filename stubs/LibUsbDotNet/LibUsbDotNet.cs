// Stand-in for LibUsbDotNet, the .NET binding of libusb, which the package registries don't serve:
// only the members 001_PriberoMisc calls. The attached devices are named by the environment
// variable PRIBERO_LIBUSB_DEVICES, entries "VID:PID:PORT" (hex ids, decimal port) separated by
// spaces or commas; the instrument stand-in plays each device on that port of 127.0.0.1, and an
// opened device's bulk endpoint reads and writes carry the bytes over a TCP connection to it.
// As in a libusb session, the list is read when libusb is first used and kept until Exit.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using LibUsbDotNet.Main;

namespace LibUsbDotNet
{
    public class UsbDevice
    {
        private static readonly object sessionLock = new object();
        private static UsbRegDeviceList session;
        private readonly TcpClient client;

        internal UsbDevice(TcpClient client)
        {
            this.client = client;
        }

        /// <summary>The attached devices, read from PRIBERO_LIBUSB_DEVICES when the session starts.</summary>
        public static UsbRegDeviceList AllLibUsbDevices
        {
            get
            {
                lock (sessionLock)
                {
                    if (session == null)
                    {
                        var entries = (Environment.GetEnvironmentVariable("PRIBERO_LIBUSB_DEVICES") ?? "")
                            .Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);
                        session = new UsbRegDeviceList(entries.Select(e => e.Split(':')).Select(p => new UsbRegistry(
                            int.Parse(p[0], NumberStyles.HexNumber), int.Parse(p[1], NumberStyles.HexNumber), int.Parse(p[2], CultureInfo.InvariantCulture))));
                    }
                    return session;
                }
            }
        }

        /// <summary>Ends the session: the next use of libusb lists the devices anew.</summary>
        public static void Exit()
        {
            lock (sessionLock) session = null;
        }

        public UsbEndpointReader OpenEndpointReader(ReadEndpointID readEndpointID) => new UsbEndpointReader(client.GetStream());

        public UsbEndpointWriter OpenEndpointWriter(WriteEndpointID writeEndpointID) => new UsbEndpointWriter(client.GetStream());

        public bool Close()
        {
            client.Close();
            return true;
        }
    }

    public class UsbEndpointReader
    {
        private readonly NetworkStream stream;

        internal UsbEndpointReader(NetworkStream stream)
        {
            this.stream = stream;
        }

        /// <summary>One bulk transfer: what the device has sent, up to count bytes, within timeout ms.</summary>
        public ErrorCode Read(byte[] buffer, int offset, int count, int timeout, out int transferLength)
        {
            transferLength = 0;
            try
            {
                stream.ReadTimeout = timeout;
                transferLength = stream.Read(buffer, offset, count);
                return ErrorCode.None;
            }
            catch (IOException e)
            {
                return (e.InnerException as SocketException)?.SocketErrorCode == SocketError.TimedOut ? ErrorCode.IoTimedOut : ErrorCode.Error;
            }
        }
    }

    public class UsbEndpointWriter
    {
        private readonly NetworkStream stream;

        internal UsbEndpointWriter(NetworkStream stream)
        {
            this.stream = stream;
        }

        public ErrorCode Write(byte[] buffer, int offset, int count, int timeout, out int transferLength)
        {
            transferLength = 0;
            try
            {
                stream.WriteTimeout = timeout;
                stream.Write(buffer, offset, count);
                transferLength = count;
                return ErrorCode.None;
            }
            catch (IOException e)
            {
                return (e.InnerException as SocketException)?.SocketErrorCode == SocketError.TimedOut ? ErrorCode.IoTimedOut : ErrorCode.Error;
            }
        }
    }
}

namespace LibUsbDotNet.Main
{
    public enum ErrorCode
    {
        None,
        IoTimedOut,
        Error,
    }

    /// <summary>The bulk IN endpoint the instruments send on.</summary>
    public enum ReadEndpointID
    {
        Ep01 = 0x81,
    }

    /// <summary>The bulk OUT endpoint the instruments take commands on.</summary>
    public enum WriteEndpointID
    {
        Ep01 = 0x01,
    }

    public class UsbDeviceFinder
    {
        public UsbDeviceFinder(int vid)
        {
            Vid = vid;
        }

        internal int Vid { get; }
    }

    /// <summary>One attached device's entry: its ids, and where the instrument stand-in plays it.</summary>
    public class UsbRegistry
    {
        private readonly int port;

        internal UsbRegistry(int vid, int pid, int port)
        {
            Vid = vid;
            Pid = pid;
            this.port = port;
        }

        internal int Vid { get; }

        public int Pid { get; }

        /// <summary>Opens the device: a TCP connection to its port; false when nothing plays there.</summary>
        public bool Open(out UsbDevice usbDevice)
        {
            usbDevice = null;
            var client = new TcpClient();
            try
            {
                client.Connect(IPAddress.Loopback, port);
            }
            catch (SocketException)
            {
                client.Close();
                return false;
            }
            usbDevice = new UsbDevice(client);
            return true;
        }
    }

    public class UsbRegDeviceList
    {
        private readonly List<UsbRegistry> devices;

        internal UsbRegDeviceList(IEnumerable<UsbRegistry> devices)
        {
            this.devices = devices.ToList();
        }

        public int Count => devices.Count;

        public UsbRegistry this[int index] => devices[index];

        public UsbRegDeviceList FindAll(UsbDeviceFinder usbDeviceFinder) => new UsbRegDeviceList(devices.Where(d => d.Vid == usbDeviceFinder.Vid));
    }
}
