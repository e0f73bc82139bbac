/*
 * A two-way byte transport that protocols write commands to and read replies from, with a timeout
 * for each direction, flushes, and explicit connect and disconnect. Every async member comes as a
 * pair, one with a token and one without. Because it extends IDisposable, whoever owns the
 * connection can release it.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Pribero.Devices
{
    /// <summary>
    /// A connection to an instrument that carries bytes both ways, such as a serial port or a USB
    /// device's bulk endpoints.
    /// </summary>
    public interface IStreamableConnection : IDisposable
    {
        /// <summary>
        /// LibusbConnection passes this value to each bulk read as its timeout, 4000 ms by default.
        /// </summary>
        int ReadTimeout { get; set; }

        /// <summary>
        /// Returns the number of bytes carried, which may be fewer than count; ProtocolBase keeps
        /// reading until the whole reply has arrived.
        /// </summary>
        Task<int> ReadAsync(byte[] buffer, int offset, int count);

        Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken);

        Task ReadFlushAsync();

        Task ReadFlushAsync(CancellationToken cancellationToken);

        int WriteTimeout { get; set; }

        Task<int> WriteAsync(byte[] buffer, int offset, int count);

        Task<int> WriteAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken);

        Task WriteFlushAsync();

        Task WriteFlushAsync(CancellationToken cancellationToken);

        Task FlushAsync();

        Task FlushAsync(CancellationToken cancellationToken);

        bool IsConnected { get; }

        Task ConnectAsync();

        Task ConnectAsync(CancellationToken cancellationToken);

        Task DisconnectAsync();

        Task DisconnectAsync(CancellationToken cancellationToken);
    }
}
