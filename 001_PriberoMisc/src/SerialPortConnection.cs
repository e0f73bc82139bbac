/*
 * Adapts a System.IO.Ports.SerialPort to IStreamableConnection, sending reads, writes and flushes
 * through the port's BaseStream asynchronously. Each operation that takes a token first throws if
 * cancellation was already requested. It then checks its arguments, and finally requires an open
 * port and an undisposed instance before it touches the stream. Connecting and disconnecting run
 * the blocking Open and Close calls on the thread pool. This instance owns the port: disposing
 * closes the port if it is open and then disposes it, so callers must connect before reading or
 * writing or an IOException follows.
 */
using Pribero.Devices;
using System;
using System.IO;
using System.IO.Ports;
using System.Threading;
using System.Threading.Tasks;

#pragma warning disable CS1591

namespace Pribero.Misc
{
    public class SerialPortConnection : IStreamableConnection
    {
        /// <summary>
        /// Leaves SerialPort null; Dispose checks for that, while every other member uses the port
        /// directly.
        /// </summary>
        private SerialPortConnection()
        { }

        public SerialPortConnection(SerialPort serialPort)
        {
            SerialPort = serialPort ?? throw new ArgumentNullException("serialPort");

            // Both timeouts become 4000 ms, overwriting whatever the passed port carried; the
            // ReadTimeout and WriteTimeout properties can change them afterwards.
            SerialPort.ReadTimeout = SerialPort.WriteTimeout = 4000;
        }

        public int ReadTimeout
        {
            get => SerialPort.ReadTimeout;
            set => SerialPort.ReadTimeout = value;
        }

        public async Task<int> ReadAsync(byte[] buffer, int offset, int count) => await ReadAsync(buffer, offset, count, CancellationToken.None).ConfigureAwait(false);

        public async Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            if (buffer == null)
            {
                throw new ArgumentNullException("buffer");
            }
            else if (offset < 0)
            {
                throw new ArgumentOutOfRangeException("offset");
            }
            else if (count < 0)
            {
                throw new ArgumentOutOfRangeException("count");
            }
            else if (buffer.Length < checked(offset + count))
            {
                throw new ArgumentException("Buffer overflow.");
            }

            // A closed port is reported as IOException; ObjectDisposedException is thrown only
            // when the port is still open at this point.
            if (!IsConnected)
            {
                throw new IOException();
            }
            else if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }

            // Returns what the stream reports, which may be fewer bytes than count, so a caller
            // needing an exact length has to loop.
            return await SerialPort.BaseStream.ReadAsync(buffer, offset, count, cancellationToken).ConfigureAwait(false);
        }

        public async Task ReadFlushAsync() => await ReadFlushAsync(CancellationToken.None).ConfigureAwait(false);

        /// <summary>
        /// Checks cancellation and state like the other operations but never touches the port;
        /// Task.Yield only makes the remainder complete asynchronously.
        /// </summary>
        public async Task ReadFlushAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            if (!IsConnected)
            {
                throw new IOException();
            }
            else if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }

            await Task.Yield();
        }

        public int WriteTimeout
        {
            get => SerialPort.WriteTimeout;
            set => SerialPort.WriteTimeout = value;
        }

        public async Task<int> WriteAsync(byte[] buffer, int offset, int count) => await WriteAsync(buffer, offset, count, CancellationToken.None).ConfigureAwait(false);

        public async Task<int> WriteAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            if (buffer == null)
            {
                throw new ArgumentNullException("buffer");
            }
            else if (offset < 0)
            {
                throw new ArgumentOutOfRangeException("offset");
            }
            else if (count < 0)
            {
                throw new ArgumentOutOfRangeException("count");
            }
            else if (buffer.Length < checked(offset + count))
            {
                throw new ArgumentException("Buffer overflow.");
            }

            if (!IsConnected)
            {
                throw new IOException();
            }
            else if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }

            // The stream write either finishes all bytes or throws, so count is returned once it
            // completes.
            await SerialPort.BaseStream.WriteAsync(buffer, offset, count, cancellationToken).ConfigureAwait(false);

            return count;
        }

        public async Task WriteFlushAsync() => await WriteFlushAsync(CancellationToken.None).ConfigureAwait(false);

        /// <summary>
        /// Like ReadFlushAsync, this only checks and yields; pushing buffered output to the port is
        /// left to FlushAsync.
        /// </summary>
        public async Task WriteFlushAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            if (!IsConnected)
            {
                throw new IOException();
            }
            else if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }

            await Task.Yield();
        }

        public async Task FlushAsync() => await FlushAsync(CancellationToken.None).ConfigureAwait(false);

        public async Task FlushAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            if (!IsConnected)
            {
                throw new IOException();
            }
            else if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }

            // Unlike the two flush methods above, this one reaches the port's stream.
            await SerialPort.BaseStream.FlushAsync(cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Mirrors SerialPort.IsOpen, so a port closed directly through the SerialPort property is
        /// seen here too.
        /// </summary>
        public bool IsConnected => SerialPort.IsOpen;

        public async Task ConnectAsync() => await ConnectAsync(CancellationToken.None).ConfigureAwait(false);

        public async Task ConnectAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }
            else if (IsConnected)
            {
                // Already open: returns without calling Open a second time.
                return;
            }

            // The token can only keep the task from starting; once Open is running it is not
            // interrupted.
            await Task.Run(() =>
            {
                SerialPort.Open();
            }, cancellationToken).ConfigureAwait(false);
        }

        public async Task DisconnectAsync() => await DisconnectAsync(CancellationToken.None).ConfigureAwait(false);

        public async Task DisconnectAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }

            // There is no IsConnected check here, so Close is called even when the port is already
            // closed.
            await Task.Run(() =>
            {
                SerialPort.Close();
            }, cancellationToken).ConfigureAwait(false);
        }

        private bool _disposed;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        ~SerialPortConnection()
        {
            Dispose(false);
        }

        /// <summary>
        /// The protected setter lets a subclass swap the port; Dispose acts on whichever port is
        /// set at that time.
        /// </summary>
        public SerialPort SerialPort { get; protected set; }

        /// <summary>
        /// disposing is false when called from the finalizer, where the port is not closed
        /// explicitly but is still disposed, with any exception from its Dispose ignored. _disposed
        /// is set last, so every later call returns at once.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed)
            {
                return;
            }

            if (SerialPort != null)
            {
                if ((disposing) && (IsConnected))
                {
                    SerialPort.Close();
                }

                try { SerialPort.Dispose(); } catch { }
            }

            _disposed = true;
        }
    }
}
