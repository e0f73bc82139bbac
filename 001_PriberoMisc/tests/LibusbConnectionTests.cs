#if NET48
// Under Mono: LibusbConnection through the libusb stand-in to the instrument stand-in on a TCP port.
using System;
using System.Text;
using System.Threading.Tasks;
using LibUsbDotNet;
using LibUsbDotNet.Main;
using Pribero.StandIn;
using Xunit;

namespace Pribero.Misc.Tests
{
    public sealed class LibusbConnectionTests : IDisposable
    {
        private readonly QueryInstrument instrument = new QueryInstrument("DI2108") { Serial = "5A6B7C8D" };

        public LibusbConnectionTests()
        {
            // A new libusb session, which lists the device attached here.
            Miscellaneous.AppExitCleanup();
            Environment.SetEnvironmentVariable("PRIBERO_LIBUSB_DEVICES", "0683:2108:" + instrument.OnTcp());
        }

        public void Dispose()
        {
            Miscellaneous.LibusbAutoExitEnabled = true;
            instrument.Dispose();
        }

        private static UsbRegistry Attached() => UsbDevice.AllLibUsbDevices.FindAll(new UsbDeviceFinder(0x0683))[0];

        [Fact]
        public async Task WritesCommandAndReadsReply()
        {
            using (var connection = new LibusbConnection(Attached()))
            {
                await connection.ConnectAsync();
                var command = Encoding.ASCII.GetBytes("info 6\r");
                Assert.Equal(command.Length, await connection.WriteAsync(command, 0, command.Length));
                Assert.Equal("info 6 5A6B7C8D\r\n", await Reply.ReadLineAsync(connection));
                Assert.Equal(new[] { "info 6" }, instrument.Commands);
            }
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void LastConnectionReleasesLibusbOnlyWithAutoExit(bool autoExit)
        {
            Miscellaneous.LibusbAutoExitEnabled = autoExit;
            var first = new LibusbConnection(Attached());
            var second = new LibusbConnection(Attached());
            Assert.Equal(2uL, Miscellaneous._LibusbRefCount);
            first.Dispose();
            Assert.Equal(1uL, Miscellaneous._LibusbRefCount);

            // The device is unplugged: a released libusb lists the devices anew and finds none.
            Environment.SetEnvironmentVariable("PRIBERO_LIBUSB_DEVICES", null);
            second.Dispose();
            Assert.Equal(0uL, Miscellaneous._LibusbRefCount);
            Assert.Equal(autoExit ? 0 : 1, UsbDevice.AllLibUsbDevices.Count);

            Miscellaneous.AppExitCleanup();
            Assert.Equal(0, UsbDevice.AllLibUsbDevices.Count);
        }
    }
}
#endif
