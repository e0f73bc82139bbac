/*
 * ConnectAsync opens a USB device from its registry entry and keeps one bulk reader and one bulk
 * writer, both on endpoint 1. Every transfer runs through Task.Run, so the blocking libusb call
 * does not hold up the caller's thread. The state is _usbDevice, _reader and _writer, all set by
 * ConnectAsync and cleared together by Close. Reads, writes and flushes throw IOException until
 * ConnectAsync has succeeded.
 */
using LibUsbDotNet;
using LibUsbDotNet.Main;
using Pribero.Devices;
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

#pragma warning disable CS1591

namespace Pribero.Misc
{
    /// <summary>
    /// Wraps a USB device's bulk endpoints as an IStreamableConnection. Each connection counts as a
    /// user of libusb from construction to disposal (see <see cref="Miscellaneous"/>). Each call
    /// checks the token first, then the arguments, then whether the device is open, then disposal.
    /// </summary>
    public class LibusbConnection : IStreamableConnection
    {
        /// <summary>
        /// Kept for the connection's lifetime; each ConnectAsync opens the device from it again, so
        /// the connection can reconnect after DisconnectAsync.
        /// </summary>
        private readonly UsbRegistry _usbRegistry;
        /// <summary>
        /// Null whenever the connection is not open; IsConnected reads it.
        /// </summary>
        private UsbDevice _usbDevice;
        private UsbEndpointReader _reader;
        private UsbEndpointWriter _writer;

        public LibusbConnection(UsbRegistry usbRegistry)
        {
            _usbRegistry = usbRegistry ?? throw new ArgumentNullException("usbRegistry");

            // A synchronous Wait, because a constructor cannot await.
            Miscellaneous._LibusbRefCountLock.Wait();
            try
            {
                // The count goes up even if the connection never connects, so every constructed
                // connection has to be disposed (or finalized) before the count can reach zero.
                ++Miscellaneous._LibusbRefCount;
            }
            finally
            {
                Miscellaneous._LibusbRefCountLock.Release();
            }
        }

        // Both timeouts start at 4000 ms, as SerialPortConnection's do.
        public int ReadTimeout { get; set; } = 4000;

        public async Task<int> ReadAsync(byte[] buffer, int offset, int count) => await ReadAsync(buffer, offset, count, CancellationToken.None).ConfigureAwait(false);

        public async Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            // Arguments are checked before the open state, so bad arguments throw
            // ArgumentException even on a closed connection.
            CheckBuffer(buffer, offset, count);
            CheckOpen();

            // One bulk transfer; returns the number of bytes it carried, which may be fewer than count.
            return await Task.Run(() =>
            {
                // The token given to Task.Run only cancels a task that has not started yet; once
                // it is running, the transfer is bounded only by ReadTimeout.
                var errorCode = _reader.Read(buffer, offset, count, ReadTimeout, out var transferLength);
                if (errorCode != ErrorCode.None)
                {
                    // The message is the name of the libusb error code.
                    throw new IOException(errorCode.ToString());
                }
                return transferLength;
            }, cancellationToken).ConfigureAwait(false);
        }

        public async Task ReadFlushAsync() => await ReadFlushAsync(CancellationToken.None).ConfigureAwait(false);

        public async Task ReadFlushAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            CheckOpen();

            // Discards nothing, because this class keeps no read buffer of its own; the call only
            // checks the state and yields.
            await Task.Yield();
        }

        public int WriteTimeout { get; set; } = 4000;

        public async Task<int> WriteAsync(byte[] buffer, int offset, int count) => await WriteAsync(buffer, offset, count, CancellationToken.None).ConfigureAwait(false);

        public async Task<int> WriteAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            CheckBuffer(buffer, offset, count);
            CheckOpen();

            return await Task.Run(() =>
            {
                // transferLength may be less than count, and the caller receives it unchanged.
                var errorCode = _writer.Write(buffer, offset, count, WriteTimeout, out var transferLength);
                if (errorCode != ErrorCode.None)
                {
                    throw new IOException(errorCode.ToString());
                }
                return transferLength;
            }, cancellationToken).ConfigureAwait(false);
        }

        public async Task WriteFlushAsync() => await WriteFlushAsync(CancellationToken.None).ConfigureAwait(false);

        public async Task WriteFlushAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            CheckOpen();

            await Task.Yield();
        }

        public async Task FlushAsync() => await FlushAsync(CancellationToken.None).ConfigureAwait(false);

        public async Task FlushAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            CheckOpen();

            // A bulk write has left when Write returns, so nothing is held back to flush.
            await Task.Yield();
        }

        /// <summary>
        /// After Dispose(true), Close has set _usbDevice to null, so this also reads false once the
        /// connection is disposed.
        /// </summary>
        public bool IsConnected => _usbDevice != null;

        public async Task ConnectAsync() => await ConnectAsync(CancellationToken.None).ConfigureAwait(false);

        public async Task ConnectAsync(CancellationToken cancellationToken)
        {
            cancellationToken.ThrowIfCancellationRequested();

            // Disposal is checked first, so a disposed connection is never reopened.
            if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }
            else if (IsConnected)
            {
                return;
            }

            await Task.Run(() =>
            {
                // When Open returns false, this throws an IOException with no message, and the
                // fields stay unchanged.
                if (!_usbRegistry.Open(out var usbDevice))
                {
                    throw new IOException();
                }
                _reader = usbDevice.OpenEndpointReader(ReadEndpointID.Ep01);
                _writer = usbDevice.OpenEndpointWriter(WriteEndpointID.Ep01);
                // Assigned after both endpoints are open, so IsConnected turns true only once
                // reads and writes can run.
                _usbDevice = usbDevice;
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

            // Close does nothing on a connection that is already closed, so disconnecting twice
            // does not throw.
            await Task.Run(() => Close(), cancellationToken).ConfigureAwait(false);
        }

        private void Close()
        {
            if (_usbDevice != null)
            {
                _usbDevice.Close();
                _usbDevice = null;
                _reader = null;
                _writer = null;
            }
        }

        private static void CheckBuffer(byte[] buffer, int offset, int count)
        {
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
        }

        private void CheckOpen()
        {
            // The open check comes first; because Dispose clears _usbDevice, a call on a disposed
            // connection throws IOException here, not ObjectDisposedException.
            if (!IsConnected)
            {
                throw new IOException();
            }
            else if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }
        }

        /// <summary>
        /// Set only at the end of Dispose(bool), after the count has been lowered.
        /// </summary>
        private bool _disposed;

        public void Dispose()
        {
            Dispose(true);
            // Finalization is suppressed so the finalizer cannot lower the count a second time.
            GC.SuppressFinalize(this);
        }

        ~LibusbConnection()
        {
            // On the finalizer thread the USB objects are not touched, but the count is still
            // lowered, so a connection that was never disposed still gives up its share.
            Dispose(false);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (_disposed)
            {
                // Repeat calls return here, so each connection lowers the count exactly once.
                return;
            }

            if (disposing)
            {
                Close();
            }

            // The last user to go releases libusb, unless the application leaves that to
            // Miscellaneous.AppExitCleanup.
            Miscellaneous._LibusbRefCountLock.Wait();
            try
            {
                // With two connections the count is 2: the first disposal takes it to 1 and leaves
                // libusb alone, and the second takes it to 0 and calls Exit only when auto-exit is
                // enabled.
                if ((--Miscellaneous._LibusbRefCount == 0) && Miscellaneous.LibusbAutoExitEnabled)
                {
                    UsbDevice.Exit();
                }
            }
            finally
            {
                // Released in finally, so an exception from UsbDevice.Exit does not leave the
                // semaphore held and block later constructors.
                Miscellaneous._LibusbRefCountLock.Release();
            }

            _disposed = true;
        }
    }
}
