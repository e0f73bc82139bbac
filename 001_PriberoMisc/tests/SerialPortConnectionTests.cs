#if NETCOREAPP
// .NET's SerialPort opens the instrument stand-in's pseudo-terminal; Mono's can't, so these run on net10.0.
using System;
using System.IO;
using System.IO.Ports;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Pribero.StandIn;
using Xunit;

namespace Pribero.Misc.Tests
{
    public sealed class SerialPortConnectionTests : IDisposable
    {
        private readonly QueryInstrument instrument = new QueryInstrument("DI2108") { Serial = "5A6B7C8D" };
        private readonly SerialPortConnection connection;

        public SerialPortConnectionTests()
        {
            connection = new SerialPortConnection(new SerialPort(instrument.OnPseudoTerminal(), 115200));
        }

        public void Dispose()
        {
            connection.Dispose();
            instrument.Dispose();
        }

        [Fact]
        public async Task WritesReadsBackFlushesAndDisconnects()
        {
            await connection.ConnectAsync();
            Assert.True(connection.IsConnected);
            var command = Encoding.ASCII.GetBytes("info 6\r");
            Assert.Equal(command.Length, await connection.WriteAsync(command, 0, command.Length));
            await connection.FlushAsync();
            Assert.Equal("info 6 5A6B7C8D\r\n", await Reply.ReadLineAsync(connection));
            await connection.DisconnectAsync();
            Assert.False(connection.IsConnected);
        }

        [Theory]
        [InlineData(-1, 0, 1, typeof(ArgumentNullException))]
        [InlineData(4, -1, 1, typeof(ArgumentOutOfRangeException))]
        [InlineData(4, 0, -1, typeof(ArgumentOutOfRangeException))]
        [InlineData(4, 2, 3, typeof(ArgumentException))]
        public async Task RejectsBadArguments(int length, int offset, int count, Type expected)
        {
            await connection.ConnectAsync();
            var buffer = length < 0 ? null : new byte[length];
            Assert.IsType(expected, await Record.ExceptionAsync(() => connection.ReadAsync(buffer, offset, count)));
            Assert.IsType(expected, await Record.ExceptionAsync(() => connection.WriteAsync(buffer, offset, count)));
        }

        [Fact]
        public async Task NotConnectedThrowsIOException()
        {
            var buffer = new byte[4];
            await Assert.ThrowsAsync<IOException>(() => connection.ReadAsync(buffer, 0, 4));
            await Assert.ThrowsAsync<IOException>(() => connection.WriteAsync(buffer, 0, 4));
            await Assert.ThrowsAsync<IOException>(() => connection.FlushAsync());
            await Assert.ThrowsAsync<IOException>(() => connection.ReadFlushAsync());
            await Assert.ThrowsAsync<IOException>(() => connection.WriteFlushAsync());
        }

        [Fact]
        public async Task DisposedThrowsObjectDisposedException()
        {
            connection.Dispose();
            await Assert.ThrowsAsync<ObjectDisposedException>(() => connection.ConnectAsync());
            await Assert.ThrowsAsync<ObjectDisposedException>(() => connection.DisconnectAsync());
        }

        [Fact]
        public async Task CancelledTokenThrows()
        {
            await connection.ConnectAsync();
            var cancelled = new CancellationToken(true);
            var buffer = new byte[4];
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => connection.ReadAsync(buffer, 0, 4, cancelled));
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => connection.WriteAsync(buffer, 0, 4, cancelled));
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => connection.FlushAsync(cancelled));
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => connection.DisconnectAsync(cancelled));
            Assert.True(connection.IsConnected);
        }
    }
}
#endif
