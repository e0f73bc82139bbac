using System.Threading;
using System.Threading.Tasks;

namespace Pribero.Devices
{
    /// <summary>
    /// A device that connects to its instrument before it is queried.
    /// </summary>
    public interface IConnection
    {
        bool IsConnected { get; }

        Task ConnectAsync(CancellationToken cancellationToken);
    }
}
