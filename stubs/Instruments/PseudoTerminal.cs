// Stand-in for an instrument's USB serial port: a pseudo-terminal whose slave path
// (/dev/pts/N) the library is given as its port, while the instrument plays on the master side.
using System;
using System.Runtime.InteropServices;

namespace Pribero.StandIn
{
    internal sealed class PseudoTerminal : IDisposable
    {
        private const int O_RDWR = 2, O_NOCTTY = 0x100, TCSANOW = 0;
        private readonly int master, slave;

        [DllImport("libc.so.6", SetLastError = true)] private static extern int posix_openpt(int flags);
        [DllImport("libc.so.6", SetLastError = true)] private static extern int grantpt(int fd);
        [DllImport("libc.so.6", SetLastError = true)] private static extern int unlockpt(int fd);
        [DllImport("libc.so.6")] private static extern int ptsname_r(int fd, byte[] name, IntPtr length);
        [DllImport("libc.so.6", SetLastError = true)] private static extern int open(string path, int flags);
        [DllImport("libc.so.6")] private static extern int close(int fd);
        [DllImport("libc.so.6", SetLastError = true)] private static extern IntPtr read(int fd, byte[] buffer, IntPtr count);
        [DllImport("libc.so.6", SetLastError = true)] private static extern IntPtr write(int fd, byte[] buffer, IntPtr count);
        [DllImport("libc.so.6")] private static extern int tcgetattr(int fd, byte[] termios);
        [DllImport("libc.so.6")] private static extern void cfmakeraw(byte[] termios);
        [DllImport("libc.so.6")] private static extern int tcsetattr(int fd, int action, byte[] termios);

        public PseudoTerminal()
        {
            master = posix_openpt(O_RDWR | O_NOCTTY);
            if (master < 0 || grantpt(master) != 0 || unlockpt(master) != 0)
                throw new InvalidOperationException("no pseudo-terminal: errno " + Marshal.GetLastWin32Error());
            // ptsname_r, not ptsname, whose one static buffer two terminals opened at once would share.
            var name = new byte[256];
            ptsname_r(master, name, (IntPtr)name.Length);
            Path = System.Text.Encoding.ASCII.GetString(name, 0, Array.IndexOf(name, (byte)0));
            // The instrument keeps the slave open itself, so that the master never reads EOF while
            // the library's port is closed, and sets it raw until the library's port sets its own mode.
            slave = open(Path, O_RDWR | O_NOCTTY);
            var termios = new byte[256];
            tcgetattr(slave, termios);
            cfmakeraw(termios);
            tcsetattr(slave, TCSANOW, termios);
        }

        /// <summary>The slave's path, the port name the library opens.</summary>
        public string Path { get; }

        /// <summary>Blocks until the library has written something; returns 0 once disposed.</summary>
        public int Read(byte[] buffer)
        {
            long n = (long)read(master, buffer, (IntPtr)buffer.Length);
            return n < 0 ? 0 : (int)n;
        }

        public void Write(byte[] data)
        {
            for (int done = 0; done < data.Length;)
            {
                var rest = new byte[data.Length - done];
                Array.Copy(data, done, rest, 0, rest.Length);
                long n = (long)write(master, rest, (IntPtr)rest.Length);
                if (n <= 0) return;
                done += (int)n;
            }
        }

        public void Dispose()
        {
            close(slave);
            close(master);
        }
    }
}
