/*
 * Looks for the board by vendor and product through the shared Globals instance, sends one
 * three-byte packet with command 0x21, and prints each reply byte in hex. It then detaches and
 * disposes the instance, and returns 1 when findDevice finds nothing.
 */
using System;
using UsbHidAppNameSpace;

// Finds the board (vendor 0x04D8, product 0x2116), sends it a packet and prints the reply.
internal static class Program
{
    private static unsafe int Main()
    {
        byte* data = stackalloc byte[] { 0x12, 0x34, 0x56 };
        byte* reply = stackalloc byte[3];
        Globals.g_GlobalUsbHidApp = new UsbHidApp();
        if (!Globals.g_GlobalUsbHidApp.findDevice(0x4d8, 0x2116))
        {
            Console.WriteLine("board not found");
            return 1;
        }
        Console.WriteLine("board found");
        Console.WriteLine("SendPacket(0x21, 12 34 56): status " + Globals.g_GlobalUsbHidApp.SendPacket(0x21, data, 3));
        // With chkRecLen true, a reply whose length is not 3 gives a negative code, so the loop
        // below prints no bytes.
        short received = Globals.g_GlobalUsbHidApp.ReceivePacket(0x21, reply, 3, true);
        Console.Write("ReceivePacket(0x21): " + received + " bytes:");
        for (int i = 0; i < received; i++)
        {
            Console.Write(" " + reply[i].ToString("X2"));
        }
        Console.WriteLine();
        Globals.g_GlobalUsbHidApp.detachUsbDevice();
        Console.WriteLine("detached: attached " + Globals.g_GlobalUsbHidApp.isDeviceAttached());
        Globals.g_GlobalUsbHidApp.Dispose();
        return 0;
    }
}
