using System.Threading;
using System.Threading.Tasks;

namespace Pribero.Devices
{
    /// <summary>
    /// An instrument found by discovery. Every device is also IDisposable, and disposing it releases
    /// its connection.
    /// </summary>
    public interface IDevice
    {
        /// <summary>
        /// Gets the serial number; empty until the device has been queried.
        /// </summary>
        string Serial { get; }

        /// <summary>
        /// Asks the instrument for what it reports about itself, its serial number.
        /// </summary>
        /// <param name="cancellationToken">The token for cooperative cancellation.</param>
        /// <returns>A <see cref="Task"/> representing the asynchronous operation.</returns>
        Task QueryDeviceAsync(CancellationToken cancellationToken);
    }
}
