// Stand-in (see Instrument.cs) for the DI-710, DI-718, DI-718Bx and DI-161, which share one
// protocol: each command is a NUL and a letter with a fixed count of ASCII characters after it,
// except the scan list ("L00", one 4-hex-digit word per channel, ended by a NUL); the instrument
// echoes each command, answers "N0" with its serial number and "Y" with its calibration bytes,
// and after "S1" streams 2-byte samples in scan-list order until "T0".
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace Pribero.StandIn
{
    public sealed class ScanListInstrument : Instrument
    {
        private static readonly string[] Models = { "DI-710", "DI-718", "DI-718BX", "DI-161" };
        private readonly StringBuilder command = new StringBuilder();
        private readonly List<int> listed = new List<int>();
        private bool inCommand;

        public ScanListInstrument(string model)
        {
            Model = model.ToUpperInvariant();
            if (!Models.Contains(Model)) throw new ArgumentException("unknown model " + model, nameof(model));
            // The DI-718 has eight analog inputs, each with its own calibration constant, and its
            // digital input is channel 8; the others have one constant a gain and channel 16.
            DigitalChannel = Model == "DI-718" ? 8 : 16;
            Calibration = Enumerable.Repeat(0x8000, Model == "DI-718" ? 8 : 4).ToArray();
        }

        public string Model { get; }

        /// <summary>The channel number of the digital input; its scan-list word is F010.</summary>
        public int DigitalChannel { get; }

        /// <summary>The calibration constants the "Y" command reads, 0x8000 meaning 1.0.</summary>
        public int[] Calibration { get; }

        /// <summary>Bytes that go out just ahead of the next reply, in the same write, then are cleared.</summary>
        public string Noise { get; set; } = "";

        protected override void Received(byte[] buffer, int count)
        {
            for (int i = 0; i < count; i++)
            {
                char c = (char)buffer[i];
                if (c == '\0')
                {
                    // A NUL starts a command; it also ends the scan list, the one without a fixed length.
                    if (command.Length > 0) Take();
                    inCommand = true;
                }
                else if (inCommand)
                {
                    command.Append(c);
                    if (command.Length == LengthOf(command[0])) Take();
                }
            }
        }

        private static int LengthOf(char letter) => "NST".IndexOf(letter) >= 0 ? 2 : "CX".IndexOf(letter) >= 0 ? 3 : "EYM".IndexOf(letter) >= 0 ? 5 : int.MaxValue;

        private void Take()
        {
            string text = command.ToString();
            command.Clear();
            inCommand = false;
            Record(text);
            switch (text[0])
            {
                case 'N':
                    Reply(text + Serial.PadRight(8).Substring(0, 8) + "00");
                    break;
                case 'Y':
                    var bytes = Calibration.SelectMany(k => new[] { k & 0xFF, (k >> 8) & 0xFF });
                    int n = Hex(text.Substring(1));
                    Reply(text + " " + string.Join(" ", bytes.Concat(Enumerable.Repeat(0, n)).Take(n).Select(b => b.ToString("X2"))));
                    break;
                case 'L':
                    listed.Clear();
                    for (int i = 3; i + 4 <= text.Length; i += 4)
                    {
                        int word = Hex(text.Substring(i, 4));
                        listed.Add((word & 0xFF) == 0x10 ? DigitalChannel : word & 0xFF);
                    }
                    Reply(text);
                    break;
                case 'C':
                    // The instrument scans the first Cnn entries of the list.
                    ScanList.Clear();
                    ScanList.AddRange(listed.Take(Hex(text.Substring(1))));
                    Reply(text);
                    break;
                case 'S':
                    Reply(text);
                    StartStream();
                    break;
                case 'T':
                    StopStream();
                    break;
                default:
                    Reply(text);
                    break;
            }
        }

        private void Reply(string text)
        {
            Send(Noise + text);
            Noise = "";
        }

        private static int Hex(string digits) => int.Parse(digits, NumberStyles.HexNumber);

        /// <summary>
        /// Bit 0 of the first byte is the sync bit, 0 on a scan's first sample; bit 0 of the second
        /// is always 1. An analog raw value's 14 bits sit in bits 7..1 of both bytes, low seven
        /// first; a digital value keeps bits 7..1 in the second byte and bit 0 in bit 7 of the first.
        /// </summary>
        protected override byte[] EncodeSample(int channel, int value, bool first)
        {
            int sync = first ? 0 : 1;
            if (channel == DigitalChannel)
                return new[] { (byte)(((value & 1) << 7) | sync), (byte)((value & 0xFE) | 1) };
            return new[] { (byte)(((value & 0x7F) << 1) | sync), (byte)((((value >> 7) & 0x7F) << 1) | 1) };
        }
    }
}
