#if NET48
// Under Mono, whose registry Discovery reads: every job through the libusb and instrument stand-ins.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pribero.Devices;
using Xunit;

namespace Pribero.Misc.Tests
{
    public sealed class DiscoveryTests : IDisposable
    {
        private Attached attached;

        public void Dispose() => attached?.Dispose();

        // USB devices discovery created and not yet disposed.
        private static ulong UsbInUse => Miscellaneous._LibusbRefCount;

        private static string Model(IDevice device) => device.GetType().Namespace.Substring("Pribero.Devices.".Length);

        private static void DisposeAll(IEnumerable<IDevice> devices)
        {
            foreach (var device in devices) ((IDisposable)device).Dispose();
            Assert.Equal(0uL, UsbInUse);
        }

        [Fact]
        public async Task AllDevicesListsUsbThenUsbSerialDevices()
        {
            var usb = new[] { "DI2108P", "DI1100", "DI1110", "DI1120", "DI2008", "DI2108", "DI4108", "DI4208" };
            var serial = new[] { "DI245", "DI1100", "DI1110", "DI1120", "DI2008", "DI4108", "DI4208" };
            attached = new Attached(usb, serial);
            var devices = await Discovery.AllDevicesAsync();
            Assert.Equal(usb.Concat(serial), devices.Select(Model));
            Assert.All(devices, d => Assert.Equal("", d.Serial));
            Assert.Equal(8uL, UsbInUse);
            DisposeAll(devices);
        }

        [Fact]
        public async Task ByModelReturnsOnlyThatModel()
        {
            attached = new Attached(new[] { "DI4108", "DI2108", "DI4108" }, "DI245", "DI4108");
            var devices = await Discovery.ByModelAsync(typeof(Devices.DI4108.Device));
            Assert.Equal(new[] { "DI4108", "DI4108", "DI4108" }, devices.Select(Model));
            Assert.Equal(2uL, UsbInUse);
            DisposeAll(devices);
        }

        [Fact]
        public async Task BySerialQueriesUntilTheMatchingDevice()
        {
            attached = new Attached(new[] { "DI1100", "DI2008", "DI4108" });
            var device = await Discovery.BySerialAsync(attached.Usb[1].Serial);
            Assert.Equal("DI2008", Model(device));
            Assert.Equal(attached.Usb[1].Serial, device.Serial);
            Assert.Equal(new[] { "info 6" }, attached.Usb[0].Commands);
            Assert.Empty(attached.Usb[2].Commands);
            Assert.Equal(1uL, UsbInUse);
            DisposeAll(new[] { device });

            Assert.Null(await Discovery.BySerialAsync("SN999999"));
            Assert.Equal(0uL, UsbInUse);
        }

        [Fact]
        public async Task BySerialReleasesEveryDeviceWhenOneCannotBeConnected()
        {
            attached = new Attached(new[] { "DI1100", "DI2008", "DI4108" });
            // Unplugged after it was listed: opening it fails.
            attached.Usb[1].Dispose();
            await Assert.ThrowsAsync<System.IO.IOException>(() => Discovery.BySerialAsync(attached.Usb[2].Serial));
            Assert.Equal(0uL, UsbInUse);
        }

        [Fact]
        public async Task AllSynchronizableGroupsFamiliesInOrderOfDiscovery()
        {
            attached = new Attached(new[] { "DI2108P", "DI1120", "DI2008", "DI2108P", "DI4108", "DI1100" }, "DI4208");
            var groups = await SynchronizableDiscovery.AllSynchronizableAsync();
            Assert.Equal(new[] { typeof(DI2108PSynchronized), typeof(DI1120DI4108DI4208Synchronized) }, groups.Select(g => g.GetType()));
            Assert.Equal(new[] { "DI2108P", "DI2108P" }, groups[0].Devices.Select(Model));
            Assert.Equal(new[] { "DI1120", "DI4108", "DI4208" }, groups[1].Devices.Select(Model));
            // The lone DI-2008 and the DI-1100 were disposed.
            Assert.Equal(4uL, UsbInUse);
            DisposeAll(groups.SelectMany(g => g.Devices));
        }

        [Fact]
        public async Task ByCompatibilityReturnsTheGroupsForAModel()
        {
            attached = new Attached(new[] { "DI2108P", "DI4108", "DI2108P", "DI1120" });
            var groups = await SynchronizableDiscovery.ByCompatibilityAsync(typeof(Devices.DI4108.Device));
            Assert.IsType<DI1120DI4108DI4208Synchronized>(Assert.Single(groups));
            Assert.Equal(new[] { "DI4108", "DI1120" }, groups[0].Devices.Select(Model));
            Assert.Equal(2uL, UsbInUse);
            DisposeAll(groups[0].Devices);
        }

        [Fact]
        public async Task RejectsNullArguments()
        {
            await Assert.ThrowsAsync<ArgumentNullException>(() => Discovery.ByModelAsync(null));
            await Assert.ThrowsAsync<ArgumentNullException>(() => Discovery.BySerialAsync(null));
            await Assert.ThrowsAsync<ArgumentNullException>(() => SynchronizableDiscovery.ByCompatibilityAsync(null));
        }

        [Fact]
        public async Task RejectsTypesThatAreNotDevices()
        {
            await Assert.ThrowsAsync<ArgumentException>(() => Discovery.ByModelAsync(typeof(string)));
            await Assert.ThrowsAsync<ArgumentException>(() => SynchronizableDiscovery.ByCompatibilityAsync(typeof(string)));
        }

        [Fact]
        public async Task CancelledTokenThrows()
        {
            var cancelled = new CancellationToken(true);
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => Discovery.AllDevicesAsync(cancelled));
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => Discovery.ByModelAsync(typeof(IDevice), cancelled));
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => Discovery.BySerialAsync("SN000001", cancelled));
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => SynchronizableDiscovery.AllSynchronizableAsync(cancelled));
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => SynchronizableDiscovery.ByCompatibilityAsync(typeof(IDevice), cancelled));
        }
    }
}
#endif
