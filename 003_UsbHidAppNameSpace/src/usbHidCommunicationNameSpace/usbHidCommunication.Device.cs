/*
 * Finds a HID board by vendor and product through SetupAPI, opens separate write and read handles
 * to it, and starts a background thread that moves 65-byte reports. SendPacket frames a header, a
 * CRC and the data into outputBuffer and hands them to the worker. ReceivePacket waits for the
 * worker to go idle, checks inputBuffer and copies its data out. The worker and the callers share
 * outputBuffer, inputBuffer and workerThreadState. findDevice has to attach the board first;
 * without it both packet methods return errors.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace usbHidCommunicationNameSpace
{

    public unsafe partial class usbHidCommunication
    {

        // SendPacket's status
        private const byte packetSent = 0;
        private const byte packetNotSent = 1;

        // ReceivePacket's errors (a received length is never negative)
        private const short receiveNotAttached = -1;
        /// <summary>
        /// This value lies outside -0x10 to -0x12, the negated verifyRespondPacket statuses the
        /// tests show, so a caller can tell a length mismatch from a bad reply.
        /// </summary>
        private const short receiveWrongLength = -0x13;

        public void requestDeviceNotificationsToForm(IntPtr handle)
        {
            DEV_BROADCAST_DEVICEINTERFACE filter;
            filter.dbcc_size = (uint)sizeof(DEV_BROADCAST_DEVICEINTERFACE);
            filter.dbcc_devicetype = 5;             // DBT_DEVTYP_DEVICEINTERFACE
            filter.dbcc_reserved = 0;
            NativeMethods.HidD_GetHidGuid(&filter.dbcc_classguid);
            filter.dbcc_name = '\0';
            // Flag 0 directs the notifications to the window behind handle, which then receives
            // device-change messages for HID interfaces.
            NativeMethods.RegisterDeviceNotification((void*)handle, &filter, 0u);    // DEVICE_NOTIFY_WINDOW_HANDLE
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool findDevice(short vid, short pid)
        {
            Guid hidGuid;
            void* deviceInfoSet;
            SP_DEVICE_INTERFACE_DATA interfaceData;
            HIDD_ATTRIBUTES attributes;
            uint index;
            uint requiredSize;
            byte* detailData;
            string devicePath;
            void* queryHandle;
            bool found;
            NativeMethods.HidD_GetHidGuid(&hidGuid);
            deviceInfoSet = NativeMethods.SetupDiGetClassDevs(&hidGuid, null, null, 0x12u);   // DIGCF_PRESENT | DIGCF_DEVICEINTERFACE
            index = 0;
            found = false;
            interfaceData.cbSize = (uint)sizeof(SP_DEVICE_INTERFACE_DATA);
            // Walks the HID interfaces by index until one matches or the enumeration call fails at
            // the end of the list.
            while (!found && 0 != NativeMethods.SetupDiEnumDeviceInterfaces(deviceInfoSet, null, &hidGuid, index, &interfaceData))
            {
                index++;
                requiredSize = 0;
                // This call passes no buffer and only serves to learn requiredSize; its result is
                // ignored.
                NativeMethods.SetupDiGetDeviceInterfaceDetail(deviceInfoSet, &interfaceData, null, 0u, &requiredSize, null);
                detailData = (byte*)Marshal.AllocHGlobal((int)requiredSize);
                try
                {
                    *((uint*)detailData) = (8 == IntPtr.Size) ? 8u : 6u;   // sizeof(SP_DEVICE_INTERFACE_DETAIL_DATA_W)
                    // The second call fills the buffer. On failure, the finally block still frees
                    // the buffer before the next index is tried.
                    if (0 == NativeMethods.SetupDiGetDeviceInterfaceDetail(deviceInfoSet, &interfaceData, detailData, requiredSize, null, null))
                    {
                        continue;
                    }
                    // The NUL-terminated UTF-16 path starts after the 4-byte cbSize field. It is
                    // copied into a managed string before the buffer is freed.
                    devicePath = new string((char*)(detailData + 4));
                }
                finally
                {
                    Marshal.FreeHGlobal((IntPtr)detailData);
                }
                queryHandle = NativeMethods.CreateFile(devicePath, 0u, 3u, null, 3u, 0u, null);    // no access, FILE_SHARE_READ | FILE_SHARE_WRITE, OPEN_EXISTING
                // -1 is INVALID_HANDLE_VALUE: this interface could not be opened, so the next one
                // is tried.
                if (-1 == (long)queryHandle)
                {
                    continue;
                }
                attributes.Size = (uint)sizeof(HIDD_ATTRIBUTES);
                // vid and pid are short, so they are cast to ushort before comparing with the
                // attributes; a product 0x8000 passed as (short)-32768 still matches.
                found = 0 != NativeMethods.HidD_GetAttributes(queryHandle, &attributes) && (ushort)vid == attributes.VendorID && (ushort)pid == attributes.ProductID;
                // When the board is already attached, nothing is reopened and no second worker
                // starts, but the call still reports the board as attached.
                if (found && !this.deviceAttached)
                {
                    // detachUsbDevice drops the buffers, so an attach makes them anew
                    this.outputBuffer = new byte[0x41];
                    this.inputBuffer = new byte[0x41];
                    this.WriteHandleToUSBDevice = NativeMethods.CreateFile(devicePath, 0x40000000u, 3u, null, 3u, 0u, null);   // GENERIC_WRITE
                    this.ReadHandleToUSBDevice = NativeMethods.CreateFile(devicePath, 0x80000000u, 3u, null, 3u, 0u, null);    // GENERIC_READ
                    this.deviceAttached = true;
                    this.deviceAttachedButBroken = false;
                    // The thread is a background thread, so this endless loop does not keep the
                    // process alive at exit.
                    this.the_usbWorkerThread = new Thread(new ThreadStart(this.usbWorkerThread));
                    this.the_usbWorkerThread.IsBackground = true;
                    this.the_usbWorkerThread.Start();
                }
                NativeMethods.CloseHandle(queryHandle);
            }
            NativeMethods.SetupDiDestroyDeviceInfoList(deviceInfoSet);
            if (!found)
            {
                // the board was removed (or never there)
                this.detachUsbDevice();
            }
            return this.deviceAttached;

        }

        /// <summary>
        /// Polls every millisecond while idle. Otherwise it writes the whole 65-byte output report,
        /// reads a 65-byte input report only in the writeRead state, and then sets the state back
        /// to idle.
        /// </summary>
        private void usbWorkerThread()
        {
            uint bytesWritten;
            uint bytesRead;
            while (true)
            {
                if (eWorkerThreadState.idle == this.workerThreadState)
                {
                    NativeMethods.Sleep(1);
                    continue;
                }
                fixed (byte* pOutput = this.outputBuffer)
                {
                    NativeMethods.WriteFile(this.WriteHandleToUSBDevice, pOutput, 0x41u, &bytesWritten, null);
                }
                if (eWorkerThreadState.writeRead == this.workerThreadState)
                {
                    fixed (byte* pInput = this.inputBuffer)
                    {
                        NativeMethods.ReadFile(this.ReadHandleToUSBDevice, pInput, 0x41u, &bytesRead, null);
                    }
                }
                this.workerThreadState = eWorkerThreadState.idle;
            }
        }

        // Frames the packet into the output report (byte 1 is the header's start byte, set by sendUsbCommandWriteRead)
        // and sends it; the worker thread reads the reply into the input report for ReceivePacket.
        public byte SendPacket(byte command, byte* buffer, short length)
        {
            ims_comm_s header;
            short index;
            if (!this.deviceAttached)
            {
                return packetNotSent;
            }
            header.start = 1;
            header.command = command;
            header.length = (ushort)length;
            header.crc = NativeMethods.crc16(0, (byte*)&header, 4u);
            if (0 < length)
            {
                header.crc = NativeMethods.crc16(header.crc, buffer, (uint)length);
            }
            // Header bytes 1 to 5 (command, then length and CRC, little-endian) go to report bytes
            // 2 to 6; header byte 0 is not copied here.
            index = 1;
            while (index < sizeof(ims_comm_s))
            {
                this.writeToTheOutputBuffer((short)(1 + index), *(((byte*)&header) + index));
                index++;
            }
            index = 0;
            // Data starts at report byte 7. writeToTheOutputBuffer refuses positions past 64, so
            // at most 58 data bytes fit, and a 59th makes the send fail.
            while (index < length)
            {
                if (!this.writeToTheOutputBuffer((short)(7 + index), buffer[index]))
                {
                    return packetNotSent;
                }
                index++;
            }
            if (!this.sendUsbCommandWriteRead(header.start))
            {
                return packetNotSent;
            }
            return packetSent;

        }

        // Returns the received data length, or an error: receiveNotAttached, receiveWrongLength,
        // or the negated status of verifyRespondPacket.
        public short ReceivePacket(byte command, byte* buffer, short length, [MarshalAs(UnmanagedType.U1)] bool chkRecLen)
        {
            byte result;
            ushort dataLength;
            short index;
            // A failed wait is reported the same way as a detached board.
            if (!this.deviceAttached || !this.waitForTheWorkerThreadToBeIdle())
            {
                return receiveNotAttached;
            }
            fixed (byte* pData = this.inputBuffer)
            {
                result = this.verifyRespondPacket(command, pData);
                if (0 != result)
                {
                    // A nonzero status s comes back as -s; for example, a wrong command's 0x11
                    // becomes -17.
                    return (short)(-result);
                }
                dataLength = ((ims_comm_s*)(pData + 1))->length;
                if (chkRecLen && dataLength != length)
                {
                    return receiveWrongLength;
                }
                index = 0;
                // Copies at most length bytes. With chkRecLen false, the returned dataLength can
                // be larger than what was copied into buffer.
                while (index < dataLength && index < length)
                {
                    buffer[index] = pData[7 + index];
                    index++;
                }
            }
            return (short)dataLength;

        }
    } //usbHidCommunication
}
