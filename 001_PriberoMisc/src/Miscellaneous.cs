using LibUsbDotNet;
using System.Threading;

namespace Pribero.Misc
{
    /// <summary>
    /// Miscellaneous functionalities.
    /// </summary>
    public sealed class Miscellaneous
    {
        /// <summary>
        /// Prepares for the app exit state.
        /// </summary>
        public static void AppExitCleanup()
        {
            // Releases the libusb library for the whole process; call it once, after every USB
            // connection has been closed.
            UsbDevice.Exit();
        }


        /// <summary>
        /// Counts live users of libusb; read and change it only while holding the lock below.
        /// </summary>
        internal static ulong _LibusbRefCount = 0uL;
        /// <summary>
        /// Allows one holder at a time, so count changes are never lost between threads.
        /// </summary>
        internal static SemaphoreSlim _LibusbRefCountLock = new SemaphoreSlim(1, 1);

        /// <summary>
        /// Gets or sets a value indicating whether to auto exit libusb in <see cref="LibusbConnection"/>.
        /// </summary>
        public static bool LibusbAutoExitEnabled { get; set; } = true;


        /// <summary>
        /// Prevents a default instance of the <see cref="Pribero.Misc.Miscellaneous"/> class from being created.
        /// </summary>
        private Miscellaneous() { }
    }
}
