/*
 * Manages one USB HID device link through two native handles and two 65-byte buffers shared with a
 * worker thread. Callers fill bytes 2 to 64 of the output buffer. A send method then writes byte 0
 * and the command id into byte 1 and sets workerThreadState to write or writeRead. The send, write
 * and read methods first wait for that state to return to idle, and a wait that runs out detaches
 * the device as broken. Responses are checked for type, command echo, length and CRC.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Threading;

namespace usbHidCommunicationNameSpace
{

    public unsafe partial class usbHidCommunication : System.IDisposable
    {

        // Fields
        private bool deviceAttached;
        /// <summary>
        /// Set only when a wait for the worker times out; a normal detach clears it.
        /// </summary>
        private bool deviceAttachedButBroken;
        /// <summary>
        /// (void*)(-1), the Windows invalid handle value, marks that no handle is open.
        /// </summary>
        private void* WriteHandleToUSBDevice;
        private void* ReadHandleToUSBDevice;
        /// <summary>
        /// 65 bytes: index 0 is zeroed and index 1 holds the command id before each send, and
        /// indices 2 to 64 hold the payload.
        /// </summary>
        private byte[] outputBuffer;
        private byte[] inputBuffer;
        private Thread the_usbWorkerThread;
        /// <summary>
        /// Handshake with the worker thread: any state other than idle means a transfer is pending.
        /// </summary>
        private eWorkerThreadState workerThreadState;

        // Methods
        public usbHidCommunication()
        {
            short index;
            this.deviceAttached = false;
            this.deviceAttachedButBroken = false;
            this.WriteHandleToUSBDevice = (void*)(-1);
            this.ReadHandleToUSBDevice = (void*)(-1);
            this.outputBuffer = new byte[0x41];
            this.inputBuffer = new byte[0x41];
            index = 0;
            // Fills all 65 indices (0 to 0x40) of both buffers with 0xff.
            do
            {
                this.outputBuffer[index] = 0xff;
                this.inputBuffer[index] = 0xff;
                index++;
            }
            while (index < 0x41);
            this.workerThreadState = eWorkerThreadState.idle;
        }

        private void releaseDevice()
        {
            this.detachUsbDevice();
        }

        public void handleDeviceChangeMessages(ref System.Windows.Forms.Message m, short vid, short pid)
        {
            int eventType;
            // 537 is the Windows device-change message. Only arrival, configuration-change and
            // removal events re-run findDevice, so plugging and unplugging both refresh the state.
            if (537 == m.Msg)
            {
                eventType = (int)m.WParam;
                if (eventType == 0x8000 || eventType == 0x18 || eventType == 0x8003 || eventType == 0x8004)
                {
                    this.findDevice(vid, pid);
                }
            }
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool isDeviceAttached()
        {
            return this.deviceAttached;

        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool isDeviceBroken()
        {
            return this.deviceAttachedButBroken;

        }

        /// <summary>
        /// Returns true at once when the state is idle. Otherwise it polls up to 600 times with
        /// Sleep(5) between checks.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        private bool waitForTheWorkerThreadToBeIdle()
        {
            int attempts;
            attempts = 0;
            if (eWorkerThreadState.idle != this.workerThreadState)
            {
                while (attempts < 600)
                {
                    NativeMethods.Sleep(5);
                    attempts++;
                    if (eWorkerThreadState.idle == this.workerThreadState)
                    {
                        break;
                    }
                }
            }
            // A state that turns idle on the 600th poll still counts as success. Only a state that
            // is still busy detaches the device as broken and returns false.
            if (this.workerThreadState != eWorkerThreadState.idle && attempts >= 600)
            {
                this.detachBrokenUsbDevice();
                return false;
            }
            return true;

        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool sendUsbCommandWriteOnly(short usbCommandId)
        {
            if (!this.deviceAttached)
            {
                return false;
            }
            // Bytes 0 and 1 are written before the state changes, so the worker never sees a
            // non-idle state with an incomplete header.
            if (this.waitForTheWorkerThreadToBeIdle())
            {
                this.outputBuffer[0] = 0;
                this.outputBuffer[1] = (byte)usbCommandId;
                this.workerThreadState = eWorkerThreadState.write;
                return true;
            }
            return false;

        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool sendUsbCommandWriteRead(short usbCommandId)
        {
            if (!this.deviceAttached)
            {
                return false;
            }
            if (this.waitForTheWorkerThreadToBeIdle())
            {
                this.outputBuffer[0] = 0;
                // Unlike the write-only command, byte 0 of the input buffer is also zeroed before
                // the worker starts.
                this.inputBuffer[0] = 0;
                this.outputBuffer[1] = (byte)usbCommandId;
                this.workerThreadState = eWorkerThreadState.writeRead;
                return true;
            }
            return false;

        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool writeToTheOutputBuffer(short byteNumber, byte value)
        {
            // Indices 0 and 1 belong to the send methods, so the accepted range is 2 to 64. Index
            // 64 is the last byte of the 65-byte array; 65 is rejected.
            if (byteNumber < 2)
            {
                return false;
            }
            if (byteNumber > 0x40)
            {
                return false;
            }
            // Waits so the payload is not changed while a transfer state is set.
            this.waitForTheWorkerThreadToBeIdle();
            this.outputBuffer[byteNumber] = value;
            return true;

        }

        public byte readFromTheInputBuffer(short byteNumber)
        {
            // Out-of-range indices return 0xff, the same value the constructor fills in.
            if (byteNumber < 2)
            {
                return 0xff;
            }
            if (byteNumber > 0x40)
            {
                return 0xff;
            }
            // Waiting lets a pending writeRead finish before the byte is read.
            this.waitForTheWorkerThreadToBeIdle();
            return this.inputBuffer[byteNumber];

        }

        /// <summary>
        /// Same teardown as detachUsbDevice, but it flags the device as broken and leaves the
        /// buffers in place.
        /// </summary>
        private void detachBrokenUsbDevice()
        {
            if (this.deviceAttached == true)
            {
                if (eWorkerThreadState.idle != this.workerThreadState)
                {
                    // Pending I/O on both handles is cancelled before the state is forced to idle
                    // and the thread is aborted.
                    NativeMethods.CancelIo(this.WriteHandleToUSBDevice);
                    NativeMethods.CancelIo(this.ReadHandleToUSBDevice);
                    this.workerThreadState = eWorkerThreadState.idle;
                }
                this.deviceAttached = false;
                this.deviceAttachedButBroken = true;
                this.the_usbWorkerThread.Abort();
                if (this.WriteHandleToUSBDevice != null)
                {
                    NativeMethods.CloseHandle(this.WriteHandleToUSBDevice);
                }
                if (this.ReadHandleToUSBDevice != null)
                {
                    NativeMethods.CloseHandle(this.ReadHandleToUSBDevice);
                }
            }
        }

        public void detachUsbDevice()
        {
            // Nothing happens when no device is attached, so a second call or a Dispose after
            // detaching does no further work.
            if (this.deviceAttached == true)
            {
                if (eWorkerThreadState.idle != this.workerThreadState)
                {
                    NativeMethods.CancelIo(this.WriteHandleToUSBDevice);
                    NativeMethods.CancelIo(this.ReadHandleToUSBDevice);
                    this.workerThreadState = eWorkerThreadState.idle;
                }
                this.deviceAttached = false;
                this.deviceAttachedButBroken = false;
                this.the_usbWorkerThread.Abort();
                if (-1 != (long)this.WriteHandleToUSBDevice)
                {
                    NativeMethods.CloseHandle(this.WriteHandleToUSBDevice);
                    this.WriteHandleToUSBDevice = (void*)(-1);
                }
                if (-1 != (long)this.ReadHandleToUSBDevice)
                {
                    NativeMethods.CloseHandle(this.ReadHandleToUSBDevice);
                    this.ReadHandleToUSBDevice = (void*)(-1);
                }
                this.outputBuffer = null;
                this.inputBuffer = null;
            }
        }

        /// <summary>
        /// Returns 0 for a valid response, 0x10 when the header's first byte is not 2, 0x11 when it
        /// echoes another command, and 0x12 for a length over 58 or a CRC mismatch.
        /// </summary>
        public byte verifyRespondPacket(byte command, byte* pData)
        {
            ims_comm_s* header;
            byte result;
            ushort dataLength;
            ushort receivedCrc;
            ushort calculatedCrc;
            // The header starts at pData + 1, after byte 0. It holds type, command, a 2-byte
            // length at offset 2 and a 2-byte CRC at offset 4, both read in native byte order.
            // Data starts at pData + 7.
            header = (ims_comm_s*)(pData + 1);
            result = 0;
            if (2 != *(((byte*)header) + 0))
            {
                result = 0x10;
            }
            else if (command != *(((byte*)header) + 1))
            {
                result = 0x11;
            }
            else
            {
                dataLength = *((ushort*)(((byte*)header) + 2));
                receivedCrc = *((ushort*)(((byte*)header) + 4));
                // The CRC starts from 0 over the four type, command and length bytes, leaving out
                // the CRC field. It then continues over the data, seeded with that value. Example:
                // dataLength 10 covers pData[7] to pData[16], and the largest allowed length, 58,
                // ends exactly at pData[64].
                calculatedCrc = NativeMethods.crc16(0, (byte*)header, 4u);
                if (0x41 - 7 < dataLength)
                {
                    // The data would run past the 65-byte report: no such packet is whole.
                    result = 0x12;
                }
                else if (0 < dataLength)
                {
                    calculatedCrc = NativeMethods.crc16(calculatedCrc, pData + 7, dataLength);
                }
                // The CRC is still compared after a length error; the result stays 0x12 either
                // way.
                if (receivedCrc != calculatedCrc)
                {
                    result = 0x12;
                }
            }
            return result;

        }

        /// <summary>
        /// Only the disposing path detaches the device; with false, nothing is released.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.detachUsbDevice();
            }
        }

        /// <summary>
        /// Runs the full detach, then tells the garbage collector that no finalization is needed.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        // Nested Types
        private enum eWorkerThreadState
        {
            /// <summary>
            /// Only the send methods set write (1) or writeRead (2), and only idle (0) lets the
            /// waiting methods go on.
            /// </summary>
            writeRead = 2,
            write = 1,
            idle = 0
        }
    } //usbHidCommunication
}
