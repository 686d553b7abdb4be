/*
 * Holds the Win32 pieces for device-change notification: message and event codes, the HID
 * interface GUID, structures and the RegisterDeviceNotification import. A window registers with a
 * DEVICE_BROADCAST_DEVICEINTERFACE filter and then receives WM_DEVICECHANGE messages whose wParam
 * is an arrival or removal code. The common header shows the device type before the larger
 * structure carrying the device path is read.
 */
using System;
using System.Runtime.InteropServices;

namespace Accessory.Programming.Software
{
    /// <summary>Device-change notification: the window messages, structures and registration call.</summary>
    public static class Win32
    {
        /// <summary>
        /// DBT_DEVICEARRIVAL and DBT_DEVICEREMOVECOMPLETE are wParam values that come with this
        /// message.
        /// </summary>
        public const int WM_DEVICECHANGE = 0x0219;
        public const int DBT_DEVICEARRIVAL = 0x8000;
        public const int DBT_DEVICEREMOVECOMPLETE = 0x8004;
        public const int DBT_DEVTYP_DEVICEINTERFACE = 5;
        /// <summary>
        /// Flag value telling RegisterDeviceNotification that hRecipient is a window handle.
        /// </summary>
        public const int DEVICE_NOTIFY_WINDOW_HANDLE = 0;

        public enum DBT_DEVICETYPE : int
        {
            DBT_DEVTYP_DEVICEINTERFACE = 5,
        }

        /// <summary>Interface class of HID devices.</summary>
        public static readonly Guid GUID_DEVINTERFACE_HID = new Guid("4D1E55B2-F16F-11CF-88CB-001111000030");

        /// <summary>
        /// The header starts every broadcast, so reading it first gives dbch_devicetype before a
        /// wider structure is chosen.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct DEVICE_BROADCAST_HEADER
        {
            public int dbch_size;
            public int dbch_devicetype;
            public int dbch_reserved;
        }

        /// <summary>Notification filter: a device interface class.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct DEVICE_BROADCAST_DEVICEINTERFACE
        {
            public int dbcc_size;
            public DBT_DEVICETYPE dbcc_devicetype;
            public int dbcc_reserved;
            public Guid dbcc_classguid;
            /// <summary>
            /// As a short, the name keeps the filter's size fixed; a filter carries no name.
            /// </summary>
            public short dbcc_name;
        }

        /// <summary>A received device-interface notification, with its device path.</summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct DEVICE_BROADCAST_DEVICEINTERFACE2
        {
            public int dbcc_size;
            public DBT_DEVICETYPE dbcc_devicetype;
            public int dbcc_reserved;
            public Guid dbcc_classguid;
            /// <summary>
            /// Inline 255-character UTF-16 buffer (CharSet.Unicode); the path ends at its first
            /// null character.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 255)]
            public char[] dbcc_name;
        }

        [DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern IntPtr RegisterDeviceNotification(IntPtr hRecipient, IntPtr notificationFilter, int flags);

        /// <summary>The error code the last failed call left.</summary>
        public static int GetLastError()
        {
            // Marshal.GetLastWin32Error returns the code saved by SetLastError = true, which the
            // runtime could otherwise overwrite between calls.
            return Marshal.GetLastWin32Error();
        }
    }
}
