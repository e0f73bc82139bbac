using System.Runtime.InteropServices;

namespace usbHidCommunicationNameSpace
{

    // The packet header; in a report it follows the report id byte, and the data follows it.
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct ims_comm_s
    {
        public byte start;      // 1 in a request, 2 in a reply
        public byte command;
        public ushort length;   // bytes of data
        public ushort crc;      // crc16 from 0 over the 4 bytes above, then the data
    }
}
