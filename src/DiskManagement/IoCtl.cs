using System.Runtime.CompilerServices;
using System;
using Microsoft.Win32.SafeHandles;
using System.IO;
using System.Runtime.InteropServices;

namespace DiskManagement
{
    /// <summary>
    /// Win32 declarations for opening a disk device and asking its length.
    /// </summary>
    public static class IoCtl
    {
        public static uint METHOD_BUFFERED = 0;
        public static uint METHOD_IN_DIRECT = 1;
        public static uint METHOD_OUT_DIRECT = 2;
        public static uint METHOD_NEITHER = 3;

        public static uint FILE_ANY_ACCESS = 0;

        private static uint IOCTL_DISK_BASE = 0x00000007;
        /// <summary>
        /// CTL_CODE(7, 0x17, 0, 1) = 0x70000 | 0x4000 | 0x5C = 0x0007405C. Access 1 is read access,
        /// matching the GenericRead handle opened in getDeviceLength.
        /// </summary>
        public static uint IOCTL_DISK_GET_LENGTH_INFO = CTL_CODE(IOCTL_DISK_BASE, 0x0017, METHOD_BUFFERED, 1);

        [Flags]
        public enum EFileAccess : uint
        {
            GenericRead = 0x80000000,
            GenericWrite = 0x40000000,
            GenericExecute = 0x20000000,
            GenericAll = 0x10000000,
        }

        [Flags]
        public enum EFileAttributes : uint
        {
            Readonly = 0x00000001,
            Hidden = 0x00000002,
            System = 0x00000004,
            Directory = 0x00000010,
            Archive = 0x00000020,
            Device = 0x00000040,
            Normal = 0x00000080,
            Temporary = 0x00000100,
            SparseFile = 0x00000200,
            ReparsePoint = 0x00000400,
            Compressed = 0x00000800,
            Offline = 0x00001000,
            NotContentIndexed = 0x00002000,
            Encrypted = 0x00004000,
            Write_Through = 0x80000000,
            Overlapped = 0x40000000,
            NoBuffering = 0x20000000,
            RandomAccess = 0x10000000,
            SequentialScan = 0x08000000,
            DeleteOnClose = 0x04000000,
            BackupSemantics = 0x02000000,
            PosixSemantics = 0x01000000,
            OpenReparsePoint = 0x00200000,
            OpenNoRecall = 0x00100000,
            FirstPipeInstance = 0x00080000
        }

        [Flags]
        public enum EFileShare : uint
        {
            None = 0x00000000,
            /// <summary>
            /// Enables subsequent open operations on an object to request read access. 
            /// Otherwise, other processes cannot open the object if they request read access. 
            /// If this flag is not specified, but the object has been opened for read access, the function fails.
            /// </summary>
            Read = 0x00000001,
            /// <summary>
            /// Enables subsequent open operations on an object to request write access. 
            /// Otherwise, other processes cannot open the object if they request write access. 
            /// If this flag is not specified, but the object has been opened for write access, the function fails.
            /// </summary>
            Write = 0x00000002,
            Delete = 0x00000004
        }

        public enum ECreationDisposition : uint
        {
            /// <summary>
            /// Creates a new file. The function fails if a specified file exists.
            /// </summary>
            New = 1,
            /// <summary>
            /// Creates a new file, always. 
            /// If a file exists, the function overwrites the file, clears the existing attributes, combines the specified file attributes, 
            /// and flags with FILE_ATTRIBUTE_ARCHIVE, but does not set the security descriptor that the SECURITY_ATTRIBUTES structure specifies.
            /// </summary>
            CreateAlways = 2,
            /// <summary>
            /// Opens a file. The function fails if the file does not exist. 
            /// </summary>
            OpenExisting = 3,
            /// <summary>
            /// Opens a file, always. 
            /// If a file does not exist, the function creates a file as if dwCreationDisposition is CREATE_NEW.
            /// </summary>
            OpenAlways = 4,
            /// <summary>
            /// Opens a file and truncates it so that its size is 0 (zero) bytes. The function fails if the file does not exist.
            /// The calling process must open the file with the GENERIC_WRITE access right. 
            /// </summary>
            TruncateExisting = 5
        }

        [MethodImpl(MethodImplOptions.NoInlining)] 
        static uint CTL_CODE( uint deviceType, uint function, uint method, uint access)
        {
            // Device type goes in bits 16-31, access in 14-15, function in 2-13 and transfer
            // method in 0-1. An input wider than its field spills into the neighbouring bits.
            return ((deviceType << 16) | (access << 14) | (function << 2) | method);
        }

        /// <summary>
        /// creationDisposition takes FileMode, whose numeric values match the Win32 dispositions,
        /// so FileMode.Open passes 3, open existing.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern SafeFileHandle CreateFile(
            string fileName,

            [MarshalAs(UnmanagedType.U4)]
            EFileAccess fileAccess,

            [MarshalAs(UnmanagedType.U4)]
            EFileShare fileShare,

            IntPtr securityAttributes,

            [MarshalAs(UnmanagedType.U4)]
            FileMode creationDisposition,

            [MarshalAs(UnmanagedType.U4)]
            EFileAttributes flags,

            IntPtr template);

        /// <summary>
        /// The length query returns one 8-byte integer, so the output is declared as out long and
        /// its size must stay sizeof(Int64).
        /// </summary>
        [DllImport("Kernel32.dll", ExactSpelling = true, CharSet = CharSet.Auto, SetLastError = true)]
        public static extern bool DeviceIoControl(
            SafeFileHandle hDevice,
            uint dwIoControlCode,
            IntPtr lpInBuffer,
            uint nInBufferSize,
            out long lpOutBuffer,
            uint nOutBufferSize,
            out uint lpBytesReturned,
            IntPtr lpOverlapped
            );

        /// <summary>
        /// Returns the device size in bytes, or 0 when the device can't be opened or the query
        /// fails; callers can't tell these apart from an empty device.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static Int64 getDeviceLength(string device)
        {
            // Opens for reading and shares only reading, so the open fails if another process
            // already has the device open for writing.
            SafeFileHandle hDevice = IoCtl.CreateFile(
                device,
                IoCtl.EFileAccess.GenericRead,
                IoCtl.EFileShare.Read,
                IntPtr.Zero,
                FileMode.Open,
                IoCtl.EFileAttributes.Device,
                IntPtr.Zero
                );
            if (!hDevice.IsInvalid)
            {
                Int64 cbVolumeSize = 0;
                uint bytesReturned = 0;
                // This query takes no input buffer.
                bool returnResult = IoCtl.DeviceIoControl(hDevice, IoCtl.IOCTL_DISK_GET_LENGTH_INFO,
                    IntPtr.Zero, 0,
                    out cbVolumeSize, sizeof(Int64),
                    out bytesReturned, IntPtr.Zero);

                if (returnResult)
                {
                    // The handle is closed on every path before returning.
                    hDevice.Close();
                    return cbVolumeSize;
                }
                else
                {
                    hDevice.Close();
                    return 0;
                }
            }
            else
            {
                hDevice.Close();
                return 0;
            }
        }
    }
}
