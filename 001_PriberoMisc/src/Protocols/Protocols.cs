using Pribero.Devices;
using System;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Pribero.Protocols
{
    /// <summary>
    /// The work every model's protocol shares: the connection it speaks over and the serial number
    /// query, a command whose reply holds the 8 characters of the serial number a fixed number of
    /// characters after a marker.
    /// </summary>
    public abstract class ProtocolBase : IDisposable
    {
        private readonly string _serialCommand;
        private readonly string _replyMarker;
        private readonly int _serialOffset;

        /// <summary>
        /// The query of the models that take ASCII lines, as the VB DI149 sends it: "info 6", whose
        /// reply repeats "info 6" and a space before the serial number.
        /// </summary>
        protected ProtocolBase(IStreamableConnection connection)
            : this(connection, "info 6\r", "info 6", 7)
        { }

        protected ProtocolBase(IStreamableConnection connection, string serialCommand, string replyMarker, int serialOffset)
        {
            Connection = connection ?? throw new ArgumentNullException("connection");
            _serialCommand = serialCommand;
            _replyMarker = replyMarker;
            _serialOffset = serialOffset;
        }

        public IStreamableConnection Connection { get; }

        /// <summary>
        /// Sends the serial number query and reads until the marker and the serial number after it
        /// have arrived.
        /// </summary>
        public async Task<string> QuerySerialAsync(CancellationToken cancellationToken)
        {
            var command = Encoding.ASCII.GetBytes(_serialCommand);
            await Connection.WriteAsync(command, 0, command.Length, cancellationToken).ConfigureAwait(false);

            var reply = new StringBuilder();
            var buffer = new byte[64];
            int marker;
            while (((marker = reply.ToString().IndexOf(_replyMarker, StringComparison.Ordinal)) < 0) || (reply.Length < marker + _serialOffset + 8))
            {
                var count = await Connection.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(false);
                reply.Append(Encoding.ASCII.GetString(buffer, 0, count));
            }
            return reply.ToString(marker + _serialOffset, 8);
        }

        public void Dispose()
        {
            Connection.Dispose();
        }
    }
}

namespace Pribero.Protocols.DI1100
{
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection) { }
    }
}

namespace Pribero.Protocols.DI1110
{
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection) { }
    }
}

namespace Pribero.Protocols.DI1120
{
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection) { }
    }
}

namespace Pribero.Protocols.DI2008
{
    /// <summary>
    /// Asks with NUL "N0", as the VB DI2008 does; the serial number follows "N0" and one more character.
    /// </summary>
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection, "\0N0", "N0", 3) { }
    }
}

namespace Pribero.Protocols.DI2108
{
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection) { }
    }
}

namespace Pribero.Protocols.DI2108P
{
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection) { }
    }
}

namespace Pribero.Protocols.DI245
{
    /// <summary>
    /// Asks with NUL "N0", as the VB DI245 does; the serial number follows "N0" directly.
    /// </summary>
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection, "\0N0", "N0", 2) { }
    }
}

namespace Pribero.Protocols.DI4108
{
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection) { }
    }
}

namespace Pribero.Protocols.DI4208
{
    public sealed class Protocol : ProtocolBase
    {
        public Protocol(IStreamableConnection connection) : base(connection) { }
    }
}
