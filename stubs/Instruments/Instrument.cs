// Stand-in for the company's measurement instruments, which can't be had here: it plays one
// instrument model on a pseudo-terminal (the serial models) or on a TCP port on 127.0.0.1 (the
// Ethernet models), answers the commands the libraries send, and streams, in the model's sample
// format, the channel values its caller gives it. It records every command it was sent.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Pribero.StandIn
{
    public abstract class Instrument : IDisposable
    {
        private readonly object sendLock = new object();
        private readonly List<string> commands = new List<string>();
        private PseudoTerminal terminal;
        private TcpListener listener;
        private volatile NetworkStream client;
        private volatile bool streaming, disposed;

        /// <summary>The serial number the instrument reports.</summary>
        public string Serial { get; set; } = "A1B2C3D4";

        /// <summary>The value each channel number streams, in the raw counts the library decodes.</summary>
        public ConcurrentDictionary<int, int> Values { get; } = new ConcurrentDictionary<int, int>();

        /// <summary>How much each channel's value grows after every scan streamed (a counter's counts, a ramp).</summary>
        public ConcurrentDictionary<int, int> Steps { get; } = new ConcurrentDictionary<int, int>();

        /// <summary>How many scans each tick of the stream sends, and how often it ticks.</summary>
        public int ScansPerTick { get; set; } = 1;
        public int TickMilliseconds { get; set; } = 5;

        /// <summary>When above 0, each stream sends this many scans in all, then goes quiet until stopped.</summary>
        public long ScanLimit { get; set; }

        /// <summary>How many scans the current stream has written to the port.</summary>
        public long ScansSent => Interlocked.Read(ref scansSent);
        private long scansSent;

        /// <summary>The channel numbers of the scan list, in the order the instrument samples them.</summary>
        protected List<int> ScanList { get; } = new List<int>();

        /// <summary>Every command received, as text, in order (a leading NUL is left out).</summary>
        public IList<string> Commands
        {
            get { lock (commands) return commands.ToList(); }
        }

        public bool IsStreaming => streaming;

        /// <summary>Plays the instrument on a new pseudo-terminal; returns the port name to open.</summary>
        public string OnPseudoTerminal()
        {
            terminal = new PseudoTerminal();
            var buffer = new byte[4096];
            StartThread(() =>
            {
                int n;
                while (!disposed && (n = terminal.Read(buffer)) > 0)
                    Received(buffer, n);
            });
            return terminal.Path;
        }

        /// <summary>Plays the instrument on a TCP port of 127.0.0.1 (0: any free one); returns the port.</summary>
        public int OnTcp(int port = 0)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            StartThread(() =>
            {
                var buffer = new byte[4096];
                while (!disposed)
                {
                    TcpClient accepted;
                    try { accepted = listener.AcceptTcpClient(); }
                    // Dispose stops the listener: whichever of these it throws then ends the thread.
                    catch (Exception e) when (e is SocketException || e is ObjectDisposedException || e is InvalidOperationException) { return; }
                    client = accepted.GetStream();
                    try
                    {
                        int n;
                        while ((n = client.Read(buffer, 0, buffer.Length)) > 0)
                            Received(buffer, n);
                    }
                    catch (Exception e) when (e is System.IO.IOException || e is ObjectDisposedException) { }
                    streaming = false;
                    accepted.Close();
                }
            });
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        /// <summary>Takes what the library wrote; each model splits it into its commands.</summary>
        protected abstract void Received(byte[] buffer, int count);

        /// <summary>The bytes of one scan list slot's sample; first is true for a scan's first slot.</summary>
        protected abstract byte[] EncodeSample(int channel, int value, bool first);

        protected void Record(string command)
        {
            lock (commands) commands.Add(command);
        }

        /// <summary>Sends bytes to the library, in one write (also a test's way to put a stray byte in the stream).</summary>
        public void Send(byte[] data)
        {
            lock (sendLock)
            {
                if (terminal != null) terminal.Write(data);
                else client?.Write(data, 0, data.Length);
            }
        }

        public void Send(string text) => Send(Encoding.ASCII.GetBytes(text));

        /// <summary>Starts the sample stream: ScansPerTick scans of the scan list each tick, until StopStream.</summary>
        protected void StartStream()
        {
            streaming = true;
            Interlocked.Exchange(ref scansSent, 0);
            StartThread(() =>
            {
                while (streaming && !disposed)
                {
                    var bytes = new List<byte>();
                    int scans = 0;
                    for (; scans < ScansPerTick && (ScanLimit <= 0 || ScansSent + scans < ScanLimit); scans++)
                    {
                        for (int slot = 0; slot < ScanList.Count; slot++)
                            bytes.AddRange(EncodeSample(ScanList[slot], Values.TryGetValue(ScanList[slot], out var v) ? v : 0, slot == 0));
                        foreach (var step in Steps)
                            Values.AddOrUpdate(step.Key, step.Value, (channel, value) => value + step.Value);
                    }
                    lock (sendLock)
                        if (streaming)
                        {
                            // Dispose, or the library closing its connection, closes the stream under the write.
                            try { Send(bytes.ToArray()); }
                            catch (Exception e) when (e is System.IO.IOException || e is ObjectDisposedException) { return; }
                            Interlocked.Add(ref scansSent, scans);
                        }
                    Thread.Sleep(TickMilliseconds);
                }
            });
        }

        protected void StopStream()
        {
            lock (sendLock) streaming = false;
        }

        /// <summary>Waits until a command starting with prefix has arrived (the library may not wait for a reply).</summary>
        public bool WaitForCommand(string prefix, int milliseconds = 5000)
        {
            var watch = Stopwatch.StartNew();
            while (!Commands.Any(c => c.StartsWith(prefix)))
            {
                if (watch.ElapsedMilliseconds > milliseconds) return false;
                Thread.Sleep(5);
            }
            return true;
        }

        private static void StartThread(ThreadStart work) => new Thread(work) { IsBackground = true }.Start();

        public void Dispose()
        {
            disposed = true;
            streaming = false;
            listener?.Stop();
            client?.Close();
            terminal?.Dispose();
        }
    }
}
