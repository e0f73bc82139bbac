/*
 * Declares the Win32 entry points the HID code calls, together with the sequential structs they
 * fill: kernel32 for handles and file I/O, hid.dll for the HID class GUID and attributes, setupapi
 * for enumerating device interfaces, and user32 for device-change registration. It also computes
 * the packet checksum in managed code, which SendPacket chains first over the header and then over
 * the data.
 */
using System;
using System.Runtime.InteropServices;

namespace usbHidCommunicationNameSpace
{

    internal static unsafe class NativeMethods
    {

        // kernel32.dll
        [DllImport("kernel32.dll")]
        public static extern void Sleep(uint dwMilliseconds);

        [DllImport("kernel32.dll")]
        public static extern int CancelIo(void* hFile);

        [DllImport("kernel32.dll")]
        public static extern int CloseHandle(void* hObject);

        [DllImport("kernel32.dll", EntryPoint = "CreateFileW", CharSet = CharSet.Unicode)]
        public static extern void* CreateFile(string lpFileName, uint dwDesiredAccess, uint dwShareMode, void* lpSecurityAttributes, uint dwCreationDisposition, uint dwFlagsAndAttributes, void* hTemplateFile);

        [DllImport("kernel32.dll")]
        public static extern int WriteFile(void* hFile, byte* lpBuffer, uint nNumberOfBytesToWrite, uint* lpNumberOfBytesWritten, void* lpOverlapped);

        [DllImport("kernel32.dll")]
        public static extern int ReadFile(void* hFile, byte* lpBuffer, uint nNumberOfBytesToRead, uint* lpNumberOfBytesRead, void* lpOverlapped);

        // hid.dll
        [DllImport("hid.dll")]
        public static extern void HidD_GetHidGuid(Guid* HidGuid);

        [DllImport("hid.dll")]
        public static extern byte HidD_GetAttributes(void* HidDeviceObject, HIDD_ATTRIBUTES* Attributes);

        // setupapi.dll
        [DllImport("setupapi.dll", EntryPoint = "SetupDiGetClassDevsW", CharSet = CharSet.Unicode)]
        public static extern void* SetupDiGetClassDevs(Guid* ClassGuid, char* Enumerator, void* hwndParent, uint Flags);

        [DllImport("setupapi.dll")]
        public static extern int SetupDiEnumDeviceInterfaces(void* DeviceInfoSet, void* DeviceInfoData, Guid* InterfaceClassGuid, uint MemberIndex, SP_DEVICE_INTERFACE_DATA* DeviceInterfaceData);

        [DllImport("setupapi.dll", EntryPoint = "SetupDiGetDeviceInterfaceDetailW", CharSet = CharSet.Unicode)]
        public static extern int SetupDiGetDeviceInterfaceDetail(void* DeviceInfoSet, SP_DEVICE_INTERFACE_DATA* DeviceInterfaceData, byte* DeviceInterfaceDetailData, uint DeviceInterfaceDetailDataSize, uint* RequiredSize, void* DeviceInfoData);

        [DllImport("setupapi.dll")]
        public static extern int SetupDiDestroyDeviceInfoList(void* DeviceInfoSet);

        // user32.dll
        [DllImport("user32.dll", EntryPoint = "RegisterDeviceNotificationW", CharSet = CharSet.Unicode)]
        public static extern void* RegisterDeviceNotification(void* hRecipient, DEV_BROADCAST_DEVICEINTERFACE* NotificationFilter, uint Flags);

        // CRC-16/ARC (the plain "CRC-16": polynomial 0x8005 reflected, i.e. 0xA001; initial value 0, no final xor).
        // Pass the previous result as crc to go on over a further block.
        public static ushort crc16(ushort crc, byte* data, uint length)
        {
            // Each byte is xored into the low byte and shifted out over eight rounds, with 0xA001
            // xored in whenever a 1 bit leaves. From crc 0 the single byte 0x01 goes 0x0001,
            // 0xA001, 0xF001, 0xD801, 0xCC01, 0xC601, 0xC301, 0xC181 and ends at 0xC0C1. A length
            // of 0 returns crc unchanged.
            uint index;
            int bit;
            index = 0;
            while (index < length)
            {
                crc ^= data[index];
                bit = 0;
                while (bit < 8)
                {
                    if ((crc & 1) != 0)
                    {
                        crc = (ushort)((crc >> 1) ^ 0xa001);
                    }
                    else
                    {
                        crc = (ushort)(crc >> 1);
                    }
                    bit++;
                }
                index++;
            }
            return crc;
        }
    } //NativeMethods

    [StructLayout(LayoutKind.Sequential)]
    internal struct HIDD_ATTRIBUTES
    {
        /// <summary>
        /// Callers set Size to sizeof(HIDD_ATTRIBUTES) before calling HidD_GetAttributes, as
        /// findDevice does.
        /// </summary>
        public uint Size;
        public ushort VendorID;
        public ushort ProductID;
        public ushort VersionNumber;
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct SP_DEVICE_INTERFACE_DATA
    {
        /// <summary>
        /// Must hold the struct's own size before SetupDiEnumDeviceInterfaces is called.
        /// </summary>
        public uint cbSize;
        public Guid InterfaceClassGuid;
        public uint Flags;
        /// <summary>
        /// This field is pointer-sized, so the struct, and the cbSize that findDevice stores, is
        /// larger in a 64-bit process than in a 32-bit one.
        /// </summary>
        public UIntPtr Reserved;
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct DEV_BROADCAST_DEVICEINTERFACE
    {
        public uint dbcc_size;
        public uint dbcc_devicetype;
        public uint dbcc_reserved;
        public Guid dbcc_classguid;
        /// <summary>
        /// A single character marks where the variable-length name begins.
        /// requestDeviceNotificationsToForm sets it to NUL and passes sizeof of the whole struct as
        /// dbcc_size.
        /// </summary>
        public char dbcc_name;
    }
}
