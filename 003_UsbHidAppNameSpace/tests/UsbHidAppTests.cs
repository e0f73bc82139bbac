/*
 * xUnit tests that run UsbHidApp against a board at vendor 0x04D8, product 0x2116, which echoes a
 * sent packet's data back in its reply. They cover attaching and detaching, a packet round trip,
 * each error that verifyRespondPacket reports, the bounds of writeToTheOutputBuffer, and attaching
 * again through a device-change message delivered to WndProc.
 */
using System;
using System.Windows.Forms;
using UsbHidAppNameSpace;
using Xunit;

// The board is the stand-in in stubs/UsbHid: vendor 0x04D8, product 0x2116.
public unsafe class UsbHidAppTests
{
    private class ArrivalApp : UsbHidApp
    {
        /// <summary>
        /// Exposes the protected WndProc so a test can hand it a message directly.
        /// </summary>
        public void Deliver(Message m) => this.WndProc(ref m);
    }

    [Fact]
    public void FindDeviceAttachesTheBoardButNoOtherProduct()
    {
        using (var app = new UsbHidApp())
        using (var other = new UsbHidApp())
        {
            Assert.True(app.findDevice(0x4d8, 0x2116));
            Assert.True(app.isDeviceAttached());
            // The vendor is the same and the product is one number off, so findDevice enumerates
            // the board but the pid check rejects it.
            Assert.False(other.findDevice(0x4d8, 0x2117));
            Assert.False(other.isDeviceAttached());
        }
    }

    [Fact]
    public void SentPacketComesBackAsTheReply()
    {
        byte* data = stackalloc byte[] { 1, 2, 3, 0xfe };
        byte* reply = stackalloc byte[4];
        using (var app = new UsbHidApp())
        {
            app.findDevice(0x4d8, 0x2116);
            Assert.Equal(0, app.SendPacket(0x21, data, 4));
            Assert.Equal(4, app.ReceivePacket(0x21, reply, 4, true));
            Assert.Equal(new byte[] { 1, 2, 3, 0xfe }, new[] { reply[0], reply[1], reply[2], reply[3] });
        }
    }

    [Fact]
    public void VerifyRespondPacketFindsBadStartCommandCrcAndLength()
    {
        // report id, start 2, command 0x21, length 3, CRC-16/ARC 0xD071, data 1 2 3
        byte[] good = { 0, 2, 0x21, 3, 0, 0x71, 0xd0, 1, 2, 3 };
        using (var app = new UsbHidApp())
        {
            // Spoiling index 1 turns start 2 into 3 (0x10); command 0x22 does not match (0x11);
            // flipping data byte 2 at index 8 breaks the CRC (0x12).
            Assert.Equal(0, Verify(app, 0x21, good, -1));
            Assert.Equal(0x10, Verify(app, 0x21, good, 1));
            Assert.Equal(0x11, Verify(app, 0x22, good, -1));
            Assert.Equal(0x12, Verify(app, 0x21, good, 8));
            // A length of 59, one more than the report holds after its 7 header bytes, is refused
            // even where the bytes beyond the report would match its CRC.
            byte[] tooLong = new byte[7 + 59];
            tooLong[1] = 2;
            tooLong[2] = 0x21;
            tooLong[3] = 59;
            // The CRC covers the 4 header bytes and then all 59 data bytes, so only the length
            // check can reject this packet.
            ushort crc = Crc16(tooLong, 1, 4);
            crc = Crc16(tooLong, 7, 59, crc);
            tooLong[5] = (byte)crc;
            tooLong[6] = (byte)(crc >> 8);
            Assert.Equal(0x12, Verify(app, 0x21, tooLong, -1));
        }
    }

    // CRC-16/ARC, as the board computes it.
    private static ushort Crc16(byte[] data, int from, int count, ushort crc = 0)
    {
        // The same bitwise loop as NativeMethods.crc16, but it runs over a managed array from an
        // offset and chains through the crc argument.
        for (int i = from; i < from + count; i++)
        {
            crc ^= data[i];
            for (int bit = 0; bit < 8; bit++)
            {
                crc = (ushort)((crc & 1) != 0 ? (crc >> 1) ^ 0xa001 : crc >> 1);
            }
        }
        return crc;
    }

    private static byte Verify(UsbHidApp app, byte command, byte[] packet, int spoil)
    {
        // Works on a copy, so flipping bit 0 of one byte leaves the shared good packet intact for
        // later calls; spoil -1 changes nothing.
        byte[] copy = (byte[])packet.Clone();
        if (spoil >= 0)
        {
            copy[spoil] ^= 1;
        }
        fixed (byte* p = copy)
        {
            return app.verifyRespondPacket(command, p);
        }
    }

    [Fact]
    public void WriteToTheOutputBufferKeepsToBytesTwoTo64()
    {
        using (var app = new UsbHidApp())
        {
            // Byte 0 of the 65-byte report is the report id and byte 1 is the start byte, so only
            // bytes 2 to 0x40 are writable.
            Assert.False(app.writeToTheOutputBuffer(1, 7));
            Assert.True(app.writeToTheOutputBuffer(2, 7));
            Assert.True(app.writeToTheOutputBuffer(0x40, 7));
            Assert.False(app.writeToTheOutputBuffer(0x41, 7));
        }
    }

    [Fact]
    public void DetachedBoardTakesNoPacket()
    {
        byte* data = stackalloc byte[] { 1 };
        using (var app = new UsbHidApp())
        {
            app.findDevice(0x4d8, 0x2116);
            app.detachUsbDevice();
            Assert.False(app.isDeviceAttached());
            Assert.False(app.isDeviceBroken());
            // Once the board is detached, SendPacket returns its not-sent status, 1.
            Assert.NotEqual(0, app.SendPacket(0x21, data, 1));
        }
    }

    [Fact]
    public void DeviceArrivalMessageFindsTheBoardAgain()
    {
        byte* data = stackalloc byte[] { 9 };
        byte* reply = stackalloc byte[1];
        using (var app = new ArrivalApp())
        {
            app.findDevice(0x4d8, 0x2116);
            app.detachUsbDevice();
            // 0x219 with 0x8000 is WM_DEVICECHANGE with DBT_DEVICEARRIVAL; as the assertions show,
            // WndProc answers it by attaching the board again.
            app.Deliver(Message.Create(app.Handle, 0x219, (IntPtr)0x8000, IntPtr.Zero));
            Assert.True(app.isDeviceAttached());
            Assert.Equal(0, app.SendPacket(0x21, data, 1));
            Assert.Equal(1, app.ReceivePacket(0x21, reply, 1, true));
            Assert.Equal(9, reply[0]);
        }
    }
}
