#if NETCOREAPP
// Each model's device asks its instrument for the serial number over a serial port (a
// pseudo-terminal, which .NET's SerialPort opens and Mono's can't).
using System;
using System.IO.Ports;
using System.Threading;
using System.Threading.Tasks;
using Pribero.Devices;
using Pribero.StandIn;
using Xunit;

namespace Pribero.Misc.Tests
{
    public sealed class DeviceTests
    {
        [Theory]
        [InlineData("DI1100")]
        [InlineData("DI1110")]
        [InlineData("DI1120")]
        [InlineData("DI2008")]
        [InlineData("DI2108")]
        [InlineData("DI2108P")]
        [InlineData("DI245")]
        [InlineData("DI4108")]
        [InlineData("DI4208")]
        public async Task QueriesSerialAndReleasesConnection(string model)
        {
            using (var instrument = new QueryInstrument(model) { Serial = "5A6B7C8D" })
            {
                // The device as discovery builds it for a USB-serial instrument.
                var connection = new SerialPortConnection(new SerialPort(instrument.OnPseudoTerminal(), 115200));
                var assembly = typeof(DeviceBase).Assembly;
                var protocol = Activator.CreateInstance(assembly.GetType("Pribero.Protocols." + model + ".Protocol"), connection);
                var device = (DeviceBase)Activator.CreateInstance(assembly.GetType("Pribero.Devices." + model + ".Device"), protocol);

                await device.ConnectAsync(CancellationToken.None);
                Assert.True(connection.IsConnected);
                await device.QueryDeviceAsync(CancellationToken.None);
                Assert.Equal("5A6B7C8D", device.Serial);
                device.Dispose();
                Assert.False(connection.IsConnected);
            }
        }
    }
}
#endif
