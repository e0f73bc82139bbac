// Stand-in (see Instrument.cs) for the DI-145, DI-149 and DI-155 on their USB serial port: it
// answers "info 6", "slist", "srate", "bin", "start", NUL "N0"/"S0", "R1" and "D<hex>" as the
// library's DI145, DI149 and DI155 classes send them, and streams 2-byte samples as their
// ProcessBinaryData decodes them.
namespace Pribero.StandIn
{
    public sealed class DI14x : LineInstrument
    {
        private readonly string model;

        /// <summary>model: "DI-145", "DI-149" or "DI-155".</summary>
        public DI14x(string model) => this.model = model;

        protected override void Command(string command)
        {
            var words = command.Split(' ');
            if (command == "info 6")
                // The library waits for 12 bytes, then needs 18 characters, in one read.
                Send("info 6 " + Serial + "\r\n\r\n");
            else if (words[0] == "slist" && words.Length == 3)
            {
                // "slist <slot> <code>": the low byte of the code is the channel number, the high
                // byte a range (gain) index. Slot 0 begins a new list.
                int slot = int.Parse(words[1]), channel = int.Parse(words[2]) & 0xFF;
                if (slot == 0) ScanList.Clear();
                while (ScanList.Count <= slot) ScanList.Add(channel);
                ScanList[slot] = channel;
            }
            else if (command == "start")
            {
                Send("start\r");
                StartStream();
            }
            else if (command == "S0") StopStream();
            else if (command == "R1") Values[10] = 0; // the counter, channel 10, starts again at 0
        }

        // Bit 0 of the first byte is the sync bit: 0 on a scan's first sample, 1 on the others.
        protected override byte[] EncodeSample(int channel, int value, bool first)
        {
            int sync = first ? 0 : 1, low, high;
            if (channel < 8 && model != "DI-155")
            {
                // 12-bit offset binary: bits 0-4 in bits 3-7 of the first byte, bits 5-11 in bits 1-7 of the second.
                int code = (value + 2048) & 0xFFF;
                low = (code & 31) << 3;
                high = (code >> 5) << 1;
            }
            else if (channel == 8)
            {
                // Digital inputs: bit 0 in bit 7 of the first byte, the other bits in place in the second.
                low = (value & 1) << 7;
                high = value & 0xFE;
            }
            else
            {
                // 14 bits (DI-155 analog in offset binary, counter, frequency): bits 0-6 in bits 1-7
                // of the first byte, bits 7-13 in bits 1-7 of the second.
                int code = (channel < 8 ? value + 8192 : value) & 0x3FFF;
                low = (code & 127) << 1;
                high = (code >> 7) << 1;
            }
            return new[] { (byte)(low | sync), (byte)high };
        }
    }
}
