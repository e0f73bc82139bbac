/*
 * Finds the data-acquisition devices attached to the machine and wraps each one in a device
 * object, layered over a protocol object over a connection. AllDevicesAsync scans on a thread-pool
 * task. It first matches libusb devices with vendor ID 0x0683 by product ID, then finds serial
 * devices through the registry enumeration of a serial driver service and opens them by COM port
 * name. ByModelAsync and BySerialAsync both run that full scan, filter its result and dispose the
 * devices they do not return, so the caller owns whatever comes back. Each overload without a
 * token passes CancellationToken.None.
 */
using Pribero.Devices;
using Pribero.Devices.DI1100;
using Pribero.Devices.DI1110;
using Pribero.Devices.DI1120;
using Pribero.Devices.DI2008;
using Pribero.Devices.DI2108;
using Pribero.Devices.DI2108P;
using Pribero.Devices.DI245;
using Pribero.Devices.DI4108;
using Pribero.Devices.DI4208;
using Pribero.Protocols.DI1100;
using Pribero.Protocols.DI1110;
using Pribero.Protocols.DI1120;
using Pribero.Protocols.DI2008;
using Pribero.Protocols.DI2108;
using Pribero.Protocols.DI2108P;
using Pribero.Protocols.DI245;
using Pribero.Protocols.DI4108;
using Pribero.Protocols.DI4208;
using LibUsbDotNet;
using LibUsbDotNet.Main;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO.Ports;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;

namespace Pribero.Misc
{
    /// <summary>
    /// Device discovery.
    /// </summary>
    public sealed class Discovery
    {
        /// <summary>
        /// Asynchronously lists all devices.
        /// </summary>
        /// <returns>A <see cref="Task"/> representing the asynchronous operation.</returns>
        public static async Task<IReadOnlyList<IDevice>> AllDevicesAsync()
        {
            // Behaves like the token overload, but the scan can't be cancelled.
            return await AllDevicesAsync(CancellationToken.None).ConfigureAwait(false);
        }

        /// <summary>
        /// Asynchronously lists all devices.
        /// </summary>
        /// <param name="cancellationToken">The token for cooperative cancellation.</param>
        /// <returns>A <see cref="Task"/> representing the asynchronous operation.</returns>
        public static async Task<IReadOnlyList<IDevice>> AllDevicesAsync(CancellationToken cancellationToken)
        {
            //Check for cancellation
            cancellationToken.ThrowIfCancellationRequested();

            // The libusb and registry calls block, so the scan runs on the thread pool; an
            // OperationCanceledException thrown inside it is rethrown to the caller by the await.
            return await Task.Run<IReadOnlyList<IDevice>>(() =>
            {
                // USB devices are added first and serial devices after them, and BySerialAsync
                // returns the first match in this order.
                var ret = new List<IDevice>();

                //Find USB devices
                var usbDevs = UsbDevice.AllLibUsbDevices.FindAll(new UsbDeviceFinder(0x0683));
                cancellationToken.ThrowIfCancellationRequested();
                // Each found entry gets its own LibusbConnection, wrapped in the protocol and
                // device types chosen by its product ID.
                for (var i = 0; i < usbDevs.Count; ++i)
                {
                    // The product ID picks the family; for example, Pid 0x2008 becomes a DI2008
                    // Device over a DI2008 Protocol.
                    switch (usbDevs[i].Pid)
                    {
                        case 0x1100:
                            ret.Add(new Pribero.Devices.DI1100.Device(new Pribero.Protocols.DI1100.Protocol(new LibusbConnection(usbDevs[i]))));
                            break;
                        case 0x1110:
                            ret.Add(new Pribero.Devices.DI1110.Device(new Pribero.Protocols.DI1110.Protocol(new LibusbConnection(usbDevs[i]))));
                            break;
                        case 0x1120:
                            ret.Add(new Pribero.Devices.DI1120.Device(new Pribero.Protocols.DI1120.Protocol(new LibusbConnection(usbDevs[i]))));
                            break;
                        case 0x2008:
                            ret.Add(new Pribero.Devices.DI2008.Device(new Pribero.Protocols.DI2008.Protocol(new LibusbConnection(usbDevs[i]))));
                            break;
                        case 0x2108:
                            ret.Add(new Pribero.Devices.DI2108.Device(new Pribero.Protocols.DI2108.Protocol(new LibusbConnection(usbDevs[i]))));
                            break;
                        // This is the one USB case whose family name differs from its number:
                        // product ID 0x2109 maps to the DI2108P types.
                        case 0x2109:
                            ret.Add(new Pribero.Devices.DI2108P.Device(new Pribero.Protocols.DI2108P.Protocol(new LibusbConnection(usbDevs[i]))));
                            break;
                        case 0x4108:
                            ret.Add(new Pribero.Devices.DI4108.Device(new Pribero.Protocols.DI4108.Protocol(new LibusbConnection(usbDevs[i]))));
                            break;
                        case 0x4208:
                            ret.Add(new Pribero.Devices.DI4208.Device(new Pribero.Protocols.DI4208.Protocol(new LibusbConnection(usbDevs[i]))));
                            break;
                        // Devices of this vendor with any other product ID are left out of the
                        // result and are not wrapped.
                        default:
                            break;
                    }
                    // Checked once per USB device, so a cancel is seen between wraps rather than
                    // only at the end.
                    cancellationToken.ThrowIfCancellationRequested();
                }

                cancellationToken.ThrowIfCancellationRequested();

                // Serial devices are listed under this service's Enum key in HKEY_LOCAL_MACHINE;
                // when the key is absent, OpenSubKey returns null and the result holds only the
                // USB devices.
                using (var key = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\FTSER2K\Enum"))
                {
                    // Values are read by the names "0", "1", and so on, up to ValueCount minus 3,
                    // so two values are never read; with ValueCount 4, only "0" and "1" are read.
                    // Each value is tested against the prefixes below in turn, and the first
                    // prefix that matches decides the device type.
                    if (key != null)
                    {
                        //Find serial devices
                        for (int i = 0, loop = key.ValueCount - 2; i < loop; ++i)
                        {
                            //DI-245
                            if ((key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string).StartsWith(@"FTDIBUS\VID_0683+PID_2450", StringComparison.Ordinal))
                            {
                                // The matched value is appended to the Enum path to reach that
                                // instance's Device Parameters key; an instance without that key
                                // is skipped.
                                using (var subKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Enum\" + (key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string) + @"\Device Parameters"))
                                {
                                    if (subKey != null)
                                    {
                                        // The PortName value names the COM port, opened as a
                                        // SerialPort at 115200 baud inside a SerialPortConnection;
                                        // each branch below repeats this pattern.
                                        ret.Add(new Pribero.Devices.DI245.Device(new Pribero.Protocols.DI245.Protocol(new SerialPortConnection(new SerialPort(subKey.GetValue("PortName") as string, 115200)))));
                                    }
                                }
                            }
                            //DI-1100
                            else if ((key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string).StartsWith(@"FTDIBUS\VID_0683+PID_1101", StringComparison.Ordinal))
                            {
                                // The serial product IDs differ from the USB ones: PID_1101 here
                                // maps to the same DI1100 types that USB product ID 0x1100 uses.
                                using (var subKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Enum\" + (key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string) + @"\Device Parameters"))
                                {
                                    if (subKey != null)
                                    {
                                        ret.Add(new Pribero.Devices.DI1100.Device(new Pribero.Protocols.DI1100.Protocol(new SerialPortConnection(new SerialPort(subKey.GetValue("PortName") as string, 115200)))));
                                    }
                                }
                            }
                            //DI-1110
                            else if ((key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string).StartsWith(@"FTDIBUS\VID_0683+PID_1111", StringComparison.Ordinal))
                            {
                                using (var subKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Enum\" + (key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string) + @"\Device Parameters"))
                                {
                                    if (subKey != null)
                                    {
                                        ret.Add(new Pribero.Devices.DI1110.Device(new Pribero.Protocols.DI1110.Protocol(new SerialPortConnection(new SerialPort(subKey.GetValue("PortName") as string, 115200)))));
                                    }
                                }
                            }
                            //DI-1120
                            else if ((key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string).StartsWith(@"FTDIBUS\VID_0683+PID_1121", StringComparison.Ordinal))
                            {
                                using (var subKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Enum\" + (key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string) + @"\Device Parameters"))
                                {
                                    if (subKey != null)
                                    {
                                        ret.Add(new Pribero.Devices.DI1120.Device(new Pribero.Protocols.DI1120.Protocol(new SerialPortConnection(new SerialPort(subKey.GetValue("PortName") as string, 115200)))));
                                    }
                                }
                            }
                            //DI-2008
                            else if ((key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string).StartsWith(@"FTDIBUS\VID_0683+PID_2009", StringComparison.Ordinal))
                            {
                                // PID_2009 maps to DI2008, just as PID_4109 and PID_4209 below map
                                // to DI4108 and DI4208; no serial branch creates the DI2108 or
                                // DI2108P types.
                                using (var subKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Enum\" + (key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string) + @"\Device Parameters"))
                                {
                                    if (subKey != null)
                                    {
                                        ret.Add(new Pribero.Devices.DI2008.Device(new Pribero.Protocols.DI2008.Protocol(new SerialPortConnection(new SerialPort(subKey.GetValue("PortName") as string, 115200)))));
                                    }
                                }
                            }
                            //DI-4108
                            else if ((key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string).StartsWith(@"FTDIBUS\VID_0683+PID_4109", StringComparison.Ordinal))
                            {
                                using (var subKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Enum\" + (key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string) + @"\Device Parameters"))
                                {
                                    if (subKey != null)
                                    {
                                        ret.Add(new Pribero.Devices.DI4108.Device(new Pribero.Protocols.DI4108.Protocol(new SerialPortConnection(new SerialPort(subKey.GetValue("PortName") as string, 115200)))));
                                    }
                                }
                            }
                            //DI-4208
                            else if ((key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string).StartsWith(@"FTDIBUS\VID_0683+PID_4209", StringComparison.Ordinal))
                            {
                                using (var subKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Enum\" + (key.GetValue(i.ToString(CultureInfo.InvariantCulture)) as string) + @"\Device Parameters"))
                                {
                                    if (subKey != null)
                                    {
                                        ret.Add(new Pribero.Devices.DI4208.Device(new Pribero.Protocols.DI4208.Protocol(new SerialPortConnection(new SerialPort(subKey.GetValue("PortName") as string, 115200)))));
                                    }
                                }
                            }

                            // Checked once per registry value, whether it matched a prefix or not.
                            cancellationToken.ThrowIfCancellationRequested();
                        }
                    }
                }
                // The list may be empty; USB entries always come before serial ones.
                return ret;
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// Asynchronously lists devices by supported model.
        /// </summary>
        /// <param name="model">The model.</param>
        /// <returns>A <see cref="Task"/> representing the asynchronous operation.</returns>
        public static async Task<IReadOnlyList<IDevice>> ByModelAsync(Type model)
        {
            // Behaves like the token overload, with no cancellation.
            return await ByModelAsync(model, CancellationToken.None).ConfigureAwait(false);
        }

        /// <summary>
        /// Asynchronously lists devices by supported model.
        /// </summary>
        /// <param name="model">The model.</param>
        /// <param name="cancellationToken">The token for cooperative cancellation.</param>
        /// <returns>A <see cref="Task"/> representing the asynchronous operation.</returns>
        public static async Task<IReadOnlyList<IDevice>> ByModelAsync(Type model, CancellationToken cancellationToken)
        {
            //Check for cancellation
            cancellationToken.ThrowIfCancellationRequested();

            // Both argument checks run before the scan, so a bad argument costs no enumeration.
            if (model == null)
            {
                throw new ArgumentNullException(nameof(model));
            }
            // model must be IDevice itself or a type assignable to it, such as a derived interface
            // or one family's Device class.
            if (!typeof(IDevice).IsAssignableFrom(model))
            {
                throw new ArgumentException("unsupported model type", nameof(model));
            }

            var ret = new List<IDevice>();

            // A full scan runs even when only one family is wanted; filtering by runtime type
            // comes afterwards.
            IEnumerable<IDevice> devices = await AllDevicesAsync(cancellationToken).ConfigureAwait(false);
            foreach (var device in devices)
            {
                // Matching uses assignability, so typeof(IDevice) keeps every device, while a
                // concrete Device class keeps only that family.
                if (model.IsAssignableFrom(device.GetType()))
                {
                    ret.Add(device);
                }
            }
            // Except uses default equality, so each instance not added to ret is disposed here,
            // while the returned devices stay open for the caller.
            foreach (var device in devices.Except(ret))
            {
                cancellationToken.ThrowIfCancellationRequested();
                (device as IDisposable).Dispose();
            }

            // When nothing matched, the list is empty and the scanned devices have been disposed
            // by the loop above.
            return ret;
        }

        /// <summary>
        /// Asynchronously gets 1st device that matches the given serialized number.
        /// </summary>
        /// <param name="serial">The serial.</param>
        /// <returns>A <see cref="Task"/> representing the asynchronous operation.</returns>
        public static async Task<IDevice> BySerialAsync(string serial)
        {
            // Behaves like the token overload, with no cancellation.
            return await BySerialAsync(serial, CancellationToken.None).ConfigureAwait(false);
        }

        /// <summary>
        /// Asynchronously gets 1st device that matches the given serialized number.
        /// </summary>
        /// <param name="serial">The serial.</param>
        /// <param name="cancellationToken">The token for cooperative cancellation.</param>
        /// <returns>A <see cref="Task"/> representing the asynchronous operation.</returns>
        public static async Task<IDevice> BySerialAsync(string serial, CancellationToken cancellationToken)
        {
            //Check for cancellation
            cancellationToken.ThrowIfCancellationRequested();

            // Null is rejected, but an empty serial is accepted and compared like any other
            // string.
            if (serial == null)
            {
                throw new ArgumentNullException(nameof(serial));
            }

            // Stays null until the first device whose Serial equals the argument; after that,
            // later devices are disposed without being queried.
            IDevice ret = null;

            // Because USB devices come first in this list, a USB device wins over a serial one
            // when both report the same serial.
            IReadOnlyList<IDevice> devices = await AllDevicesAsync(cancellationToken).ConfigureAwait(false);
            foreach (var device in devices)
            {
                cancellationToken.ThrowIfCancellationRequested();

                // Once a match is found, the loop keeps running only to dispose the remaining
                // devices.
                if (ret == null)
                {
                    // An empty Serial triggers a connect-and-query step, and Serial is read again
                    // after it for the comparison below.
                    if (device.Serial == "")
                    {
                        try
                        {
                            // Only devices that also implement IConnection are connected here, and
                            // only if they are not already connected; other devices go straight to
                            // the query.
                            if (device is IConnection conn)
                            {
                                if (!conn.IsConnected)
                                {
                                    await conn.ConnectAsync(cancellationToken).ConfigureAwait(false);
                                }
                            }
                            // The query runs with the caller's token, so a cancel during it goes
                            // through the catch below like any other failure.
                            await device.QueryDeviceAsync(cancellationToken).ConfigureAwait(false);
                        }
                        catch
                        {
                            // A device that can't be connected or queried ends the search: it and
                            // every device not yet reached are disposed before the error goes on.
                            foreach (var rest in devices.SkipWhile(d => d != device))
                            {
                                (rest as IDisposable).Dispose();
                            }
                            throw;
                        }
                    }
                    // The comparison is ordinal, so case matters: "ab12" does not match "AB12". A
                    // Serial still empty after the query matches only an empty argument.
                    if (device.Serial.Equals(serial, StringComparison.Ordinal))
                    {
                        // The matching device is kept open and returned, and the caller must
                        // dispose it.
                        ret = device;
                    }
                    else
                    {
                        (device as IDisposable).Dispose();
                    }
                }
                else
                {
                    (device as IDisposable).Dispose();
                }
            }

            // Null when no device matched; in that case each scanned device has already been
            // disposed in the loop.
            return ret;
        }


        /// <summary>
        /// Prevents a default instance of the <see cref="Discovery"/> class from being created.
        /// </summary>
        private Discovery() { }
    }
}
