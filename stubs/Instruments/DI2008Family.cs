// Stand-in (see Instrument.cs) for the DI-2008, the DI-808 and the DI-245, which the VB library's
// DI2008, DI808 and DI245 classes drive with one ASCII protocol: NUL "N0" (serial number), NUL "A9"
// (description), "ewrite" (flash), "xrate", "chn" and "dchn" (scan list); the DI-2008 and DI-808
// start with "start" and stop with "stop" and take "dout -1 <n>" and "R1", the DI-245 starts with
// NUL "S1" and stops with NUL "S0". Each slot streams Values[channel], encoded as those classes'
// ProcessBinaryData decode it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Pribero.StandIn
{
    public sealed class DI2008Family : LineInstrument
    {
        private const int DescriptionAddress = 1024;
        private readonly bool di245;
        private readonly byte[] flash = Enumerable.Repeat((byte)' ', 2048).ToArray();
        private byte[] page;
        private int sector = -1;
        // Programmed since the last start: "chn" slot → code, "dchn" index → mode (0 digital, 1 counter).
        private readonly SortedDictionary<int, int> analogSlots = new SortedDictionary<int, int>();
        private readonly SortedDictionary<int, int> digitalSlots = new SortedDictionary<int, int>();
        // Channel numbers of the running scan list's digital inputs and counters.
        private readonly HashSet<int> digitalChannels = new HashSet<int>(), counterChannels = new HashSet<int>();

        /// <summary>model: "DI-2008", "DI-808" or "DI-245".</summary>
        public DI2008Family(string model)
        {
            Model = model.ToUpperInvariant().Replace("-", "");
            if (Model != "DI2008" && Model != "DI808" && Model != "DI245")
                throw new ArgumentException("unknown model " + model, nameof(model));
            di245 = Model == "DI245";
        }

        public string Model { get; }

        /// <summary>The 16-character description in flash, which NUL "A9" reads.</summary>
        public string Description
        {
            get => Encoding.ASCII.GetString(flash, DescriptionAddress, 16);
            set => Encoding.ASCII.GetBytes(value.PadRight(16).Substring(0, 16)).CopyTo(flash, DescriptionAddress);
        }

        /// <summary>The last value set by "dout -1 &lt;n&gt;".</summary>
        public int DigitalOutputs { get; private set; }

        protected override void Command(string command)
        {
            var words = command.Split(' ');
            int Word(int i) => int.TryParse(words[i], out var number) ? number : int.MinValue; // not a number: ignored
            if (command == "N0")
                // The DI-245 reads the 8 characters right after "N0", the DI-2008 and DI-808 skip one first.
                Send((di245 ? "N0" : "N0 ") + Serial + "\r\n");
            else if (command == "A9")
                Send("A9" + Description + "\r");
            else if (words[0] == "ewrite" && words.Length == 3)
            {
                // "ewrite -1 <sector>" opens a 512-byte sector, "ewrite <address> <byte>" writes into
                // it, "ewrite -1 -1" stores it.
                if (Word(1) == -1 && Word(2) >= 0 && Word(2) + 512 <= flash.Length)
                {
                    sector = Word(2);
                    page = flash.Skip(sector).Take(512).ToArray();
                }
                else if (Word(1) == -1 && Word(2) == -1 && page != null)
                    page.CopyTo(flash, sector);
                else if (Word(1) >= 0 && Word(1) < 512 && page != null)
                    page[Word(1)] = (byte)Word(2);
            }
            else if (words[0] == "chn" && words.Length == 3 && Word(1) >= 0)
                analogSlots[Word(1)] = Word(2);
            else if (words[0] == "dchn" && di245 && words.Length == 2)
                digitalSlots[0] = Word(1) == 1 ? 0 : -1;
            else if (words[0] == "dchn" && !di245 && words.Length == 3 && Word(1) >= 0)
                digitalSlots[Word(1)] = Word(2);
            else if (di245 ? command == "S1" : command == "start")
            {
                if (di245) Send("S1");
                ScanList.Clear();
                digitalChannels.Clear();
                counterChannels.Clear();
                // "chn" codes carry the channel number in the low byte. The DI-245's digital input
                // is channel 4; on the others, digital slot k ("dchn k ...") streams Values[8 + k].
                ScanList.AddRange(analogSlots.Values.Select(code => code & 0xFF));
                foreach (var slot in digitalSlots.Where(d => d.Value >= 0))
                {
                    int channel = di245 ? 4 : 8 + slot.Key;
                    ScanList.Add(channel);
                    (slot.Value == 1 ? counterChannels : digitalChannels).Add(channel);
                }
                analogSlots.Clear();
                digitalSlots.Clear();
                StartStream();
            }
            else if (di245 ? command == "S0" : command == "stop")
                StopStream();
            else if (words[0] == "dout" && words.Length == 3 && !di245)
                DigitalOutputs = Word(2);
            else if (command == "R1" && !di245)
                foreach (int channel in counterChannels) Values[channel] = 0;
        }

        protected override byte[] EncodeSample(int channel, int value, bool first)
        {
            if (digitalChannels.Contains(channel))
                // 2 bits: bit 0 in bit 7 of the first byte, bit 1 in place in the second; the
                // DI-245's sync bit as below.
                return new[] { (byte)(((value & 1) << 7) | (di245 && !first ? 1 : 0)), (byte)(value & 2) };
            if (di245)
            {
                // 14-bit offset binary: bits 0-6 in bits 1-7 of the first byte, bits 7-13 in bits 1-7
                // of the second; bit 0 of the first byte is the sync bit, 0 only in a scan's first slot.
                int code = (value + 8192) & 0x3FFF;
                return new[] { (byte)(((code & 0x7F) << 1) | (first ? 0 : 1)), (byte)((code >> 7) << 1) };
            }
            // 16-bit signed, low byte first (voltage, thermocouple and counter slots alike).
            return new[] { (byte)(value & 0xFF), (byte)((value >> 8) & 0xFF) };
        }
    }
}
