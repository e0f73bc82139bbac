using System.Text;
using System.Threading.Tasks;
using Pribero.Devices;

namespace Pribero.Misc.Tests
{
    internal static class Reply
    {
        /// <summary>Reads what the instrument answers, up to the end of its line.</summary>
        public static async Task<string> ReadLineAsync(IStreamableConnection connection)
        {
            var text = new StringBuilder();
            var buffer = new byte[64];
            while (!text.ToString().EndsWith("\n"))
                text.Append(Encoding.ASCII.GetString(buffer, 0, await connection.ReadAsync(buffer, 0, buffer.Length)));
            return text.ToString();
        }
    }
}
