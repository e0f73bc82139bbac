#if NET48
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using Pribero.StandIn;

namespace Pribero.Misc.Tests
{
    /// <summary>
    /// The instruments a discovery test attaches: USB models played on TCP ports and named to the
    /// libusb stand-in, USB-serial models played on pseudo-terminals and named in the FTDI driver's
    /// registry keys, in a registry folder of the run's own. Each instrument has its own serial.
    /// </summary>
    internal sealed class Attached : IDisposable
    {
        private static readonly Dictionary<string, string> UsbPid = new Dictionary<string, string>
        {
            ["DI1100"] = "1100", ["DI1110"] = "1110", ["DI1120"] = "1120", ["DI2008"] = "2008",
            ["DI2108"] = "2108", ["DI2108P"] = "2109", ["DI4108"] = "4108", ["DI4208"] = "4208",
        };
        private static readonly Dictionary<string, string> FtdiPid = new Dictionary<string, string>
        {
            ["DI245"] = "2450", ["DI1100"] = "1101", ["DI1110"] = "1111", ["DI1120"] = "1121",
            ["DI2008"] = "2009", ["DI4108"] = "4109", ["DI4208"] = "4209",
        };
        private static int serials;

        static Attached()
        {
            // Before anything reads the registry, so Mono keeps it there.
            var folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry");
            if (Directory.Exists(folder)) Directory.Delete(folder, true);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", folder);
        }

        public Attached(string[] usb, params string[] serial)
        {
            Usb = usb.Select(Play).ToList();
            Serial = serial.Select(Play).ToList();

            // A new libusb session, which lists the devices attached here.
            Miscellaneous.AppExitCleanup();
            Environment.SetEnvironmentVariable("PRIBERO_LIBUSB_DEVICES",
                string.Join(" ", Usb.Select(i => "0683:" + UsbPid[i.Model] + ":" + i.OnTcp())));

            Registry.LocalMachine.DeleteSubKeyTree(@"SYSTEM\CurrentControlSet", false);
            using (var key = Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\Services\FTSER2K\Enum"))
            {
                for (int i = 0; i < Serial.Count; i++)
                {
                    var instance = @"FTDIBUS\VID_0683+PID_" + FtdiPid[Serial[i].Model] + "+" + Serial[i].Serial + @"A\0000";
                    key.SetValue(i.ToString(), instance);
                    using (var parameters = Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\Enum\" + instance + @"\Device Parameters"))
                        parameters.SetValue("PortName", Serial[i].OnPseudoTerminal());
                }
                // The driver's two other values, which discovery skips.
                key.SetValue("Count", Serial.Count);
                key.SetValue("NextInstance", Serial.Count);
            }
        }

        public IList<QueryInstrument> Usb { get; }

        public IList<QueryInstrument> Serial { get; }

        private static QueryInstrument Play(string model) => new QueryInstrument(model) { Serial = "SN" + (++serials).ToString("D6") };

        public void Dispose()
        {
            foreach (var instrument in Usb.Concat(Serial)) instrument.Dispose();
            Miscellaneous.LibusbAutoExitEnabled = true;
        }
    }
}
#endif
