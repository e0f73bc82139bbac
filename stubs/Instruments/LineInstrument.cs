// Stand-in (see Instrument.cs): the command framing of the models that take ASCII lines ended by
// a carriage return ("info 6", "slist 0 3", "start") and two-letter commands after a NUL ("N0", "S0").
using System.Text;

namespace Pribero.StandIn
{
    public abstract class LineInstrument : Instrument
    {
        private readonly StringBuilder line = new StringBuilder();
        private int nulCommandLeft;

        protected override void Received(byte[] buffer, int count)
        {
            for (int i = 0; i < count; i++)
            {
                char c = (char)buffer[i];
                if (nulCommandLeft > 0)
                {
                    line.Append(c);
                    if (--nulCommandLeft == 0) Take();
                }
                else if (c == '\0')
                {
                    line.Clear();
                    nulCommandLeft = 2;
                }
                else if (c == '\r') Take();
                else line.Append(c);
            }
        }

        private void Take()
        {
            string command = line.ToString();
            line.Clear();
            Record(command);
            Command(command);
        }

        /// <summary>Answers one command.</summary>
        protected abstract void Command(string command);
    }
}
