using System;
using System.Collections.Generic;

namespace Pribero.Devices
{
    /// <summary>
    /// A group of devices of one family that can be synchronized.
    /// </summary>
    public interface ISynchronized
    {
        /// <summary>
        /// Gets the devices of the group; discovery adds them, and the caller owns them.
        /// </summary>
        IList<IDevice> Devices { get; }

        /// <summary>
        /// Gets the device types the group can hold.
        /// </summary>
        IReadOnlyList<Type> SupportedDeviceTypes { get; }
    }

    public abstract class Synchronized : ISynchronized
    {
        protected Synchronized(params Type[] supportedDeviceTypes)
        {
            SupportedDeviceTypes = supportedDeviceTypes;
        }

        public IList<IDevice> Devices { get; } = new List<IDevice>();

        public IReadOnlyList<Type> SupportedDeviceTypes { get; }
    }

    /// <summary>
    /// A group of DI-2108P devices.
    /// </summary>
    public sealed class DI2108PSynchronized : Synchronized
    {
        public DI2108PSynchronized() : base(typeof(DI2108P.Device)) { }
    }

    /// <summary>
    /// A group of DI-2008 devices.
    /// </summary>
    public sealed class DI2008Synchronized : Synchronized
    {
        public DI2008Synchronized() : base(typeof(DI2008.Device)) { }
    }

    /// <summary>
    /// A group of DI-1120, DI-4108 and DI-4208 devices.
    /// </summary>
    public sealed class DI1120DI4108DI4208Synchronized : Synchronized
    {
        public DI1120DI4108DI4208Synchronized() : base(typeof(DI1120.Device), typeof(DI4108.Device), typeof(DI4208.Device)) { }
    }
}
