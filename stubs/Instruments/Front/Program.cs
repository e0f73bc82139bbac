// Console front of the instrument stand-in (see ../Instrument.cs): plays one model until Enter.
//   instrument-standin MODEL [tcp [PORT]] [CHANNEL=VALUE ...]
// prints the pseudo-terminal's path (or the TCP port) to hand to the library, then each command
// it receives. CHANNEL=VALUE sets what a channel streams, in the library's raw counts.
using System;
using System.Linq;
using Pribero.StandIn;

var arguments = args.ToList();
if (arguments.Count == 0)
{
    Console.Error.WriteLine("usage: instrument-standin MODEL [tcp [PORT]] [CHANNEL=VALUE ...]");
    return 2;
}
Instrument instrument = arguments[0].ToUpperInvariant() switch
{
    "DI-145" or "DI-149" or "DI-155" => new DI14x(arguments[0].ToUpperInvariant()),
    "DI1100" or "DI1110" or "DI1120" or "DI2008" or "DI2108" or "DI2108P" or "DI245" or "DI4108" or "DI4208" => new QueryInstrument(arguments[0]),
    "DI-710" or "DI-718" or "DI-718BX" or "DI-161" => new ScanListInstrument(arguments[0]),
    "DI-245" or "DI-2008" or "DI-808" => new DI2008Family(arguments[0]),
    _ => null,
};
if (instrument == null)
{
    Console.Error.WriteLine("unknown model " + arguments[0]);
    return 2;
}
foreach (var pair in arguments.Where(a => a.Contains('=')).Select(a => a.Split('=')))
    instrument.Values[int.Parse(pair[0])] = int.Parse(pair[1]);
int tcp = arguments.IndexOf("tcp");
if (tcp > 0)
    Console.WriteLine("port " + instrument.OnTcp(tcp + 1 < arguments.Count && int.TryParse(arguments[tcp + 1], out var p) ? p : 0));
else
    Console.WriteLine("port " + instrument.OnPseudoTerminal());
int shown = 0;
// Enter ends it; with no console input (EOF) it plays until it is killed.
var input = System.Threading.Tasks.Task.Run(() =>
{
    if (Console.ReadLine() == null) System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
});
while (!input.Wait(100))
    foreach (var command in instrument.Commands.Skip(shown).ToList())
    {
        Console.WriteLine("got " + command);
        shown++;
    }
instrument.Dispose();
return 0;
