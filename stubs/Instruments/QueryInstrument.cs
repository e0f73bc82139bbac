// Stand-in (see Instrument.cs) for the newer models that 001_PriberoMisc discovers: DI-1100, DI-1110,
// DI-1120, DI-2008, DI-2108, DI-2108P, DI-245, DI-4108 and DI-4208, as far as the serial number
// query goes. DI-245 and DI-2008 answer NUL "N0" as the VB library's DI245 and DI2008 read it (the
// serial right after "N0", or after one more character); the others answer "info 6".
using System;
using System.Linq;

namespace Pribero.StandIn
{
    public sealed class QueryInstrument : LineInstrument
    {
        private static readonly string[] Models = { "DI1100", "DI1110", "DI1120", "DI2008", "DI2108", "DI2108P", "DI245", "DI4108", "DI4208" };

        public QueryInstrument(string model)
        {
            Model = model.ToUpperInvariant().Replace("-", "");
            if (!Models.Contains(Model)) throw new ArgumentException("unknown model " + model, nameof(model));
        }

        public string Model { get; }

        protected override void Command(string command)
        {
            if (Model == "DI245" && command == "N0") Send("N0" + Serial + "\r\n");
            else if (Model == "DI2008" && command == "N0") Send("N0 " + Serial + "\r\n");
            else if (Model != "DI245" && Model != "DI2008" && command == "info 6") Send("info 6 " + Serial + "\r\n");
        }

        // These models are only queried here, never started, so they have no sample to send.
        protected override byte[] EncodeSample(int channel, int value, bool first) => throw new NotSupportedException();
    }
}
