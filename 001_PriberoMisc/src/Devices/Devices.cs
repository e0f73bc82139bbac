/*
 * Each model's Device accepts only its own model's Protocol class in its constructor, so a device
 * cannot be built on another model's protocol, and code such as Program tells the models apart
 * only by namespace. A device holds no connection of its own: IsConnected, ConnectAsync and
 * QueryDeviceAsync all go through the protocol's Connection. The expected order is ConnectAsync,
 * then QueryDeviceAsync, then Dispose.
 */
using Pribero.Protocols;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Pribero.Devices
{
    /// <summary>
    /// The work every model's device shares: connecting goes to its protocol's connection, a query
    /// asks the instrument for its serial number, and disposing releases the protocol and its
    /// connection.
    /// </summary>
    public abstract class DeviceBase : IDevice, IConnection, IDisposable
    {
        /// <summary>
        /// The one protocol this device owns, and with it the connection; Dispose releases both.
        /// </summary>
        private readonly ProtocolBase _protocol;

        protected DeviceBase(ProtocolBase protocol)
        {
            // A null protocol is rejected here, so no other member needs to check it.
            _protocol = protocol ?? throw new ArgumentNullException("protocol");
        }

        /// <summary>
        /// Stays empty until a query succeeds; if QuerySerialAsync throws, the assignment never
        /// runs and the old value is kept.
        /// </summary>
        public string Serial { get; private set; } = "";

        public async Task QueryDeviceAsync(CancellationToken cancellationToken)
        {
            // No connection check is made here; over a LibusbConnection that is not yet connected,
            // the write inside the query throws IOException.
            Serial = await _protocol.QuerySerialAsync(cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Read from the connection on every call, so it also reflects a DisconnectAsync made
        /// directly on the connection.
        /// </summary>
        public bool IsConnected => _protocol.Connection.IsConnected;

        public async Task ConnectAsync(CancellationToken cancellationToken)
        {
            // A second call is handled by the connection; LibusbConnection returns at once when it
            // is already open.
            await _protocol.Connection.ConnectAsync(cancellationToken).ConfigureAwait(false);
        }

        public void Dispose()
        {
            // Each call is passed on to the protocol, which disposes the connection;
            // LibusbConnection returns at once after its first disposal.
            _protocol.Dispose();
        }
    }
}

namespace Pribero.Devices.DI1100
{
    /// <summary>
    /// The model subclasses differ only in the namespace and the protocol type their constructor
    /// takes.
    /// </summary>
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI1100.Protocol protocol) : base(protocol) { }
    }
}

namespace Pribero.Devices.DI1110
{
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI1110.Protocol protocol) : base(protocol) { }
    }
}

namespace Pribero.Devices.DI1120
{
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI1120.Protocol protocol) : base(protocol) { }
    }
}

namespace Pribero.Devices.DI2008
{
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI2008.Protocol protocol) : base(protocol) { }
    }
}

namespace Pribero.Devices.DI2108
{
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI2108.Protocol protocol) : base(protocol) { }
    }
}

namespace Pribero.Devices.DI2108P
{
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI2108P.Protocol protocol) : base(protocol) { }
    }
}

namespace Pribero.Devices.DI245
{
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI245.Protocol protocol) : base(protocol) { }
    }
}

namespace Pribero.Devices.DI4108
{
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI4108.Protocol protocol) : base(protocol) { }
    }
}

namespace Pribero.Devices.DI4208
{
    public sealed class Device : DeviceBase
    {
        public Device(Pribero.Protocols.DI4208.Protocol protocol) : base(protocol) { }
    }
}
