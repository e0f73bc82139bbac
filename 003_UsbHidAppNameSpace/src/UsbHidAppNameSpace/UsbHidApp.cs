/*
 * Hosts USB HID communication inside a Windows Forms window. The form creates one
 * usbHidCommunication and hands it the window handle. It then routes every window message through
 * that object, so device-change events trigger a new device search. The public methods pass their
 * arguments, including raw buffer pointers, straight to that object and return its results.
 * Disposing the form disposes the communication object before the base form.
 */
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;
using usbHidCommunicationNameSpace;

namespace UsbHidAppNameSpace
{
    public class UsbHidApp : Form
    {
        private usbHidCommunicationNameSpace.usbHidCommunication a_usbHidCommunication;
        private System.ComponentModel.Container components;
        /// <summary>
        /// If any step throws, constructed stays false and the finally block disposes the base form
        /// before the exception leaves.
        /// </summary>
        public UsbHidApp()
        {
            bool constructed;
            constructed = false;
            try
            {
                this.InitializeComponent();
                this.a_usbHidCommunication = new usbHidCommunicationNameSpace.usbHidCommunication();
                // Reading Handle creates the window if needed. That happens only after the
                // communication object exists, because WndProc calls into it for every message.
                this.a_usbHidCommunication.requestDeviceNotificationsToForm(this.Handle);
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    base.Dispose(true);
                }
            }
        }

        /// <summary>
        /// Either field may still be null, so each is checked before disposal.
        /// </summary>
        private void disposeMembers()
        {
            if (this.components != null)
            {
                this.components.Dispose();
            }
            if (this.a_usbHidCommunication != null)
            {
                this.a_usbHidCommunication.Dispose();
            }
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.Size = new System.Drawing.Size(300, 300);
            this.Text = "UsbHidApp";
            this.Padding = new System.Windows.Forms.Padding(0);
            this.AutoScaleMode = AutoScaleMode.Font;
        }

        protected override void WndProc(ref Message m)
        {
            // Each message is offered here first. 0x4d8 and 0x2116 are the vid and pid searched
            // for on a device-change event. Normal processing then continues for every message.
            this.a_usbHidCommunication.handleDeviceChangeMessages(ref m, 0x4d8, 0x2116);
            base.WndProc(ref m);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool findDevice(short usbVid, short usbPid)
        {
            return this.a_usbHidCommunication.findDevice(usbVid, usbPid);

        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool isDeviceAttached()
        {
            return this.a_usbHidCommunication.isDeviceAttached();

        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool isDeviceBroken()
        {
            return this.a_usbHidCommunication.isDeviceBroken();

        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool writeToTheOutputBuffer(short byteNumber, byte value)
        {
            return this.a_usbHidCommunication.writeToTheOutputBuffer(byteNumber, value);

        }

        /// <summary>
        /// The pointer is passed on unchanged, so the caller must keep the memory behind fbuffer
        /// valid for the whole call.
        /// </summary>
        public unsafe byte SendPacket(byte command, byte* fbuffer, short pktLength)
        {
            return this.a_usbHidCommunication.SendPacket(command, fbuffer, pktLength);

        }

        public unsafe short ReceivePacket(byte command, byte* fbuffer, short pktLength, [MarshalAs(UnmanagedType.U1)] bool chkRecLen)
        {
            return this.a_usbHidCommunication.ReceivePacket(command, fbuffer, pktLength, chkRecLen);

        }

        public unsafe byte verifyRespondPacket(byte command, byte* fbuffer)
        {
            return this.a_usbHidCommunication.verifyRespondPacket(command, fbuffer);

        }

        public void detachUsbDevice()
        {
            this.a_usbHidCommunication.detachUsbDevice();
        }

        /// <summary>
        /// With disposing true, members are released first, and base disposal still runs in finally
        /// if that throws. With disposing false, only the base form is released.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                try
                {
                    this.disposeMembers();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                base.Dispose(false);
            }
        }


    } //UsbHidApp
} //UsbHidAppNameSpace
