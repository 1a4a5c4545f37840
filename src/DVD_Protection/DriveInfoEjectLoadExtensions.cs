/*
 * Sends SCSI commands to a CD-ROM or removable drive through the Windows SCSI pass-through control
 * code, then hands raw status, sense and data bytes back to callers. Each command method opens its
 * own handle with Open and fills a SCSI_PASS_THROUGH_DIRECT. It marshals that structure into an
 * unmanaged buffer with 24 extra bytes for sense data and passes the same buffer to
 * DeviceIoControl as both input and output. The methods that report a result then read the SCSI
 * status at offset 2 and the sense bytes that follow the structure. A separate static handle,
 * volume, is held open between open_drive and close_drive, while check_disc_profile and
 * getBDFreeSize decode bytes that earlier commands returned.
 */
using System;
using System.IO;
using Microsoft.Win32.SafeHandles;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Globalization;

namespace DVD_Protection
{
    /// <summary>
    /// Static extension class, so the public methods are called as drive.Method(...) on a
    /// DriveInfo; every command method blocks until the drive answers or the 30-second pass-through
    /// timeout expires.
    /// </summary>
    static class DriveInfoEjectLoadExtensions
    {
        private const uint GENERIC_READ = 0x80000000;
        private const uint GENERIC_WRITE = 0x40000000;
        private const uint FILE_SHARE_READ = 0x00000001;
        private const uint FILE_SHARE_WRITE = 0x00000002;
        /// <summary>
        /// CreateFile fails instead of creating anything when the device path does not exist.
        /// </summary>
        private const uint OPEN_EXISTING = 3;
        private const int EXIT_SUCCESS = 0;
        /// <summary>
        /// The raw value CreateFile returns on failure; Open compares against it before wrapping
        /// the pointer, because a SafeFileHandle would otherwise own an invalid handle.
        /// </summary>
        private static readonly IntPtr INVALID_HANDLE_VALUE = new IntPtr(-1);

        /// <summary>
        /// SetLastError = true is what makes Marshal.GetLastWin32Error in Open return this call's
        /// error code rather than a stale one.
        /// </summary>
        [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Auto)]
        private static extern IntPtr CreateFile(
              string lpFIleName,
              uint dwDesiredAccess,
              uint dwShareMode,
              IntPtr lpSecurityAttributes,
              uint dwCreationDisposition,
              uint dwFlagsAndAttributes,
              IntPtr hTemplateFile);
        
        /// <summary>
        /// One process-wide handle shared by open_drive and close_drive, separate from the
        /// short-lived handles the SCSI methods open; it stays null until open_drive runs.
        /// </summary>
        public static Microsoft.Win32.SafeHandles.SafeFileHandle volume;

        /// <summary>
        /// Opens a reference to the specified Optical (CDRom) Drive.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void open_drive(this System.IO.DriveInfo drive)
        {
            // Each call replaces the stored handle with a freshly opened read/write handle.
            volume = Open(drive, true);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void close_drive(this System.IO.DriveInfo drive)
        {
            // Relies on open_drive having set volume first; after this, volume is left as an
            // invalid handle until open_drive is called again.
            DiskLib.DeviceIO.CloseHandle(volume);
            // The handle is closed now; the SafeFileHandle must not close it again when collected.
            volume.SetHandleAsInvalid();
        }

        /// <summary>
        /// Returns an owning handle that the caller must dispose; the SCSI methods do so through
        /// their using blocks.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static SafeFileHandle Open(DriveInfo drive, bool accessWrite)
        {
           // Access starts empty and is widened by drive type; any drive that is neither CDRom nor
           // Removable throws before CreateFile is reached.
           uint accessRights = 0;

           if (drive.DriveType == DriveType.CDRom)
           {
               accessRights = GENERIC_READ;
           }
           else if (drive.DriveType == DriveType.Removable)
           {
               accessRights = GENERIC_READ | GENERIC_WRITE;
           }
           else
           {
               throw new NotSupportedException("Drive type not supported.");
           }

           // Every call in this class passes true, so write access is always requested, even for
           // CD-ROM drives.
           if (accessWrite)
           {
               accessRights |= GENERIC_WRITE;
           }

           // Builds the raw volume path from the first character of the drive name, for example
           // Name "E:\" becomes \\.\E:, and shares read and write so other openers of the drive
           // are not blocked.
           IntPtr fileHandle = DriveInfoEjectLoadExtensions.CreateFile(
                  string.Format(@"\\.\{0}:", drive.Name[0]),
                  accessRights,
                  FILE_SHARE_READ | FILE_SHARE_WRITE,
                  IntPtr.Zero,
                  OPEN_EXISTING,
                  0,
                  IntPtr.Zero);

           // Turns the last Win32 error into a Win32Exception so a missing drive or an access
           // denial surfaces as an exception rather than a bad handle.
           if (fileHandle == INVALID_HANDLE_VALUE)
           {
               throw new Win32Exception(Marshal.GetLastWin32Error());
           }

           // ownsHandle is true, so disposing the SafeFileHandle closes the native handle.
           return new SafeFileHandle(fileHandle, true);
        }

        /// <summary>
        /// Managed mirror of the native pass-through structure; the field order and Pack = 8 set
        /// the marshaled offsets that the command methods index into by hand. On a 32-bit process
        /// Marshal.SizeOf gives 44 bytes, and on 64-bit, DataBuffer is aligned to 8 and the total
        /// rounds up to 56.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 8)]
        public struct SCSI_PASS_THROUGH_DIRECT
        {
            /// <summary>
            /// Must be set to Marshal.SizeOf of this structure before sending, as each command
            /// method does.
            /// </summary>
            public Int16 Length;
            /// <summary>
            /// Sits at offset 2 after the two-byte Length, which is why the command methods read
            /// the returned SCSI status from buffer + 2.
            /// </summary>
            public byte ScsiStatus;
            public byte PathId;
            public byte TargetId;
            public byte Lun;
            public byte CdbLength;
            public byte SenseInfoLength;
            public byte DataIn;
            public Int32 DataTransferLength;
            public Int32 TimeOutValue;
            public IntPtr DataBuffer;
            /// <summary>
            /// Byte offset from the start of the buffer to where the driver writes sense data; the
            /// command methods set it to the structure size so the sense area is the 24 bytes right
            /// after it.
            /// </summary>
            public UInt32 SenseInfoOffset;
            /// <summary>
            /// Always marshaled as exactly 16 bytes, so callers must assign a 16-byte array before
            /// StructureToPtr; CdbLength says how many of them are sent.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public byte[] Cdb;
        }

        /// <summary>
        /// Windows IO controller helper tool.
        /// </summary>
        private static class IOControl
        {
            /// <summary>
            /// Raw kernel32 import taking an IntPtr handle; callers pass
            /// SafeFileHandle.DangerousGetHandle(), so the SafeFileHandle must stay alive until the
            /// call returns.
            /// </summary>
            [DllImport("kernel32",
            SetLastError = true)]
            public static extern bool DeviceIoControl
                (
                    IntPtr hDevice,
                    uint dwIoControlCode,
                    IntPtr lpInBuffer,
                    uint nInBufferSize,
                    IntPtr lpOutBuffer,
                    uint nOutBufferSize,
                    out uint lpBytesReturned,
                    IntPtr lpOverlapped
                );


            /// <summary>
            /// Matches the 24 extra bytes every command method allocates after the structure for
            /// sense data.
            /// </summary>
            public const uint SenseInfoLength = 24;

            /// <summary>
            /// Access bits that CTL_CODE shifts into bits 14–15 of a control code.
            /// </summary>
            public const uint
            FILE_ANY_ACCESS = 0,
            FILE_SPECIAL_ACCESS = FILE_ANY_ACCESS,
            FILE_READ_ACCESS = 0x0001,
            FILE_WRITE_ACCESS = 0x0002;

            /// <summary>
            /// Values for the DataIn field: 1 means the device sends data to the host, and 2 is
            /// used by commands that move no data.
            /// </summary>
            public const byte
                SCSI_IOCTL_DATA_OUT = 0,
                SCSI_IOCTL_DATA_IN = 1,
                SCSI_IOCTL_DATA_UNSPECIFIED = 2;

            /// <summary>
            /// Transfer-method values that occupy the low two bits of a control code.
            /// </summary>
            public const uint
                METHOD_BUFFERED = 0,
                METHOD_IN_DIRECT = 1,
                METHOD_OUT_DIRECT = 2,
                METHOD_NEITHER = 3;

            /// <summary>
            /// Device types that go into the upper 16 bits of a control code.
            /// </summary>
            public const uint
                FILE_DEVICE_CONTROLLER = 0x00000004,
                FILE_DEVICE_FILE_SYSTEM = 0x00000009,
                FILE_DEVICE_MASS_STORAGE = 0x0000002d;

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            private static uint CTL_CODE(uint t, uint f, uint m, uint a)
            {
                // Packs a Windows control code. Example: device type 4, function 0x405, method 0,
                // access 3 gives 0x40000 | 0xC000 | 0x1014 = 0x4D014.
                return (t << 16) | (a << 14) | (f << 2) | m;
            }

            /// <summary>
            /// Static readonly fields are initialized in textual order, so the base value must be
            /// declared before the code computed from it, or CTL_CODE would see zero.
            /// </summary>
            public static readonly uint
                IOCTL_SCSI_BASE = FILE_DEVICE_CONTROLLER,
                IOCTL_SCSI_PASS_THROUGH_DIRECT = CTL_CODE(IOCTL_SCSI_BASE, 0x0405, METHOD_BUFFERED, FILE_READ_ACCESS | FILE_WRITE_ACCESS);

            /// <summary>
            /// For example, FSCTL_LOCK_VOLUME is 0x90000 | 0x18 = 0x90018.
            /// </summary>
            public static readonly uint
                FSCTL_BASE = FILE_DEVICE_FILE_SYSTEM,
                FSCTL_LOCK_VOLUME = CTL_CODE(FSCTL_BASE, 6, METHOD_BUFFERED, FILE_ANY_ACCESS),
                FSCTL_DISMOUNT_VOLUME = CTL_CODE(FSCTL_BASE, 8, METHOD_BUFFERED, FILE_ANY_ACCESS);

            /// <summary>
            /// For example, IOCTL_STORAGE_EJECT_MEDIA is 0x2D0000 | 0x4000 | 0x808 = 0x2D4808.
            /// </summary>
            public static readonly uint
                IOCTL_STORAGE_BASE = FILE_DEVICE_MASS_STORAGE,
                IOCTL_STORAGE_CHECK_VERIFY = CTL_CODE(IOCTL_STORAGE_BASE, 0x0200, METHOD_BUFFERED, FILE_READ_ACCESS),
                IOCTL_STORAGE_MEDIA_REMOVAL = CTL_CODE(IOCTL_STORAGE_BASE, 0x0201, METHOD_BUFFERED, FILE_READ_ACCESS),
                IOCTL_STORAGE_EJECT_MEDIA = CTL_CODE(IOCTL_STORAGE_BASE, 0x0202, METHOD_BUFFERED, FILE_READ_ACCESS),
                IOCTL_STORAGE_LOAD_MEDIA = CTL_CODE(IOCTL_STORAGE_BASE, 0x0203, METHOD_BUFFERED, FILE_READ_ACCESS);

            /// <summary>
            /// Sends a control code that needs no input or output buffer and returns
            /// DeviceIoControl's success flag; the byte count is discarded and the error code is
            /// left for the caller to read.
            /// </summary>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public static bool IOCtl(IntPtr hDevice, uint dwIoControlCode)
            {
                uint lpBytesReturned;
                return DeviceIoControl(hDevice, dwIoControlCode, IntPtr.Zero, 0, IntPtr.Zero, 0, out lpBytesReturned, IntPtr.Zero);
            }
        }

        /// <summary>
        /// Prints only the first CdbLength bytes of Cdb, so Cdb must be non-null and at least that
        /// long; it writes no trailing newline.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static void PrintYourCommand(SCSI_PASS_THROUGH_DIRECT sptd)
        {
            Console.WriteLine("Command CDB is:");

            for (int i = 0; i < sptd.CdbLength; i++)
            {
                Console.Write("0x{0:X2} ", sptd.Cdb[i]);
            }
        }

        /// <summary>
        /// Hex dump of size bytes from an unmanaged pointer, with no bounds checking.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void PrintSPTDStruct(Byte* SPTDStruct, Int32 size)
        {
            Console.WriteLine("The SCSI_PASS_THROUGH_DIRECT struct is:");

            for (int i = 0; i < size; i++)
            {
                Console.Write("0x{0:X2} ", SPTDStruct[i]);

                // Breaks the line after every 16 bytes and adds a wider gap after the 8th byte of
                // each line.
                if ((i + 1) % 16 == 0)
                {
                    Console.Write("\n");
                }

                else if ((i + 1) % 8 == 0)
                {
                    Console.Write("  ");
                }
            }
        }

        /// <summary>
        /// Copies DataTransferLength bytes from DataBuffer into a new array while printing them, so
        /// DataBuffer must still point to live memory. The command methods here point it at stack
        /// buffers that are valid only inside those methods. A zero length returns an empty array.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe byte[] PrintDataBuffer(SCSI_PASS_THROUGH_DIRECT sptd)
        {
            byte[] buffer = null;

            Console.WriteLine("The DataBuffer is:");

            buffer = new byte[(int)sptd.DataTransferLength];

            for (int b = 0; b < sptd.DataTransferLength; b++)
            {
                // Reinterprets the native pointer held in the structure; no copy is made until the
                // byte is read.
                Byte* DataBuffer = (Byte*)(IntPtr)sptd.DataBuffer;
                Console.Write("{0:X2} ", DataBuffer[b]);
                buffer[b] = DataBuffer[b];

                if ((b + 1) % 16 == 0)
                {
                    Console.Write("\n");
                }

                else if ((b + 1) % 8 == 0)
                {
                    Console.Write("  ");
                }
            }

            return buffer;
        }

        /// <summary>
        /// Zeroes the bytes from offset size up to inputSize, which is the sense area that follows
        /// the marshaled structure; nothing happens when inputSize is not greater than size.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void ClearSenseInfo(Byte* SPTDStruct, Int32 size, Int32 inputSize)
        {
            for (int i = size; i < inputSize; i++)
            {
                SPTDStruct[i] = 0x00;
            }
        }

        /// <summary>
        /// Prints the sense area that follows the structure, from offset size to inputSize.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void PrintSenseInfo(Byte* SPTDStruct, Int32 size, Int32 inputSize)
        {
            Console.WriteLine("Sense data are:");

            for (int i = size; i < inputSize; i++)
            {
                Console.Write("{0:X2} ", SPTDStruct[i]);

                // Grouping uses the absolute offset shifted by 5, so it lines up only for some
                // sizes. With size 44, bytes 44–47 are followed by a gap and bytes 48–51 by a
                // newline, giving rows of 8 split into fours.
                if ((i + 5) % 8 == 0)
                {
                    Console.Write("\n");
                }

                else if ((i + 5) % 4 == 0)
                {
                    Console.Write("  ");
                }
            }
        }

        /// <summary>
        /// Turns Read_Format_Capacity output into a block count divided by 512, or -1 when the case
        /// is not handled. rfc_data must hold at least 9 bytes.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static Int64 getBDFreeSize(this System.IO.DriveInfo drive, byte[] rfc_data, int isRW)
        {
            Int64 numberOfBlocks;

            // Bytes 4 to 7 form a big-endian 32-bit count. Example: 00 B4 74 00 gives 0xB47400 =
            // 11826176.
            numberOfBlocks = (Int64)rfc_data[4] << 24;
            numberOfBlocks += (Int64)rfc_data[5] << 16;
            numberOfBlocks += (Int64)rfc_data[6] << 8;
            numberOfBlocks += rfc_data[7];

            // Only the low two bits of byte 8 are tested; value 01 returns the count at once,
            // whatever isRW is.
            if ((rfc_data[8] & 0x03) == 0x01)		// Unformatted Disc
            {
                return numberOfBlocks / 512;
            }

            else if (isRW == 1)
            {                                   // BD-Re
                // Either of the two listed counts is normalized to the larger one. For example,
                // 11826176 becomes 12219392, and integer division returns 23866.
                if (numberOfBlocks == 11826176 || numberOfBlocks == 12219392)
                {
                    numberOfBlocks = 12219392;
                    return numberOfBlocks / 512;
                }

                else if (numberOfBlocks == 23652352 || numberOfBlocks == 24438784)
                {	// BD-Re DL					
                    numberOfBlocks = 24438784;
                    return numberOfBlocks / 512;
                }

                else if (numberOfBlocks > 24438784 && numberOfBlocks <= 97755136)
                {
                    return numberOfBlocks / 512;
                }
            }

            // Reached for any count outside the listed cases, and for every non-unformatted reply
            // when isRW is not 1.
            return -1;
        }

        /// <summary>
        /// Maps a single profile byte to flags through ref parameters and returns true only when a
        /// BD or DVD flag was set. Example: 0x2B sets isDVD, isPLUS and isDL to 1 and returns true.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static bool check_disc_profile(this System.IO.DriveInfo drive, byte profile, ref int isBD, ref int isDVD, ref int isRW, ref int isDL, ref int isPLUS)
        {
            // All flags are reset first, so values the caller passes in never survive into the
            // result.
            isRW = 0;
            isBD = 0;
            isDVD = 0;
            isPLUS = 0;
            isDL = 0;

            switch (profile)
            {
                case 0x10: // DVD-ROM
                case 0x11: // DVD-R Sequential
                    isDVD = 1;
                    break;

                case 0x13:	// DVD-RW Restricted Overwrite
                case 0x14:  // DVD-RW Sequential 
                    isRW = 1;			// Rewritable
                    isDVD = 1;
                    break;

                case 0x15:  // DVD-R DL Sequential
                case 0x16:	// DVD-R DL Layer Jump
                    isDVD = 1;
                    isDL = 1;
                    break;

                // These profiles, like any value not listed, leave every flag at 0, so the method
                // returns false.
                case 0x17:	// DVD-RW DL
                case 0x18:	// DVD-Download disc recording
                    break;

                case 0x20:  // DDCD-ROM
                case 0x21:  // DDCD-R
                case 0x22:  // DDCD-RW
                    break;      // Not supported yet

                case 0x1A:	// DVD+RW
                    isRW = 1;
                    isDVD = 1;
                    isPLUS = 1;
                    break;

                case 0x1B:	// DVD+R
                    isDVD = 1;
                    isPLUS = 1;
                    break;

                case 0x2B:	// DVD+R Double Layer
                    isDVD = 1;
                    isPLUS = 1;
                    isDL = 1;
                    break;

                // The BD profiles set isBD; only 0x43 also sets isRW.
                case 0x40:
                case 0x41:
                case 0x42:
                    isBD = 1;
                    break;

                case 0x43:
                    isBD = 1;
                    isRW = 1;
                    break;
            }

            // isRW, isDL and isPLUS alone never make the result true.
            if (isBD == 1 || isDVD == 1)
                return true;

            return false;
        }

        /// <summary>
        /// Sends START STOP UNIT to load or eject the disc. It returns no status or sense data, and
        /// a failed call is only printed to the console.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void START_STOP_UNIT(this System.IO.DriveInfo drive, bool load, bool immed)
        {

            // Each call opens and closes its own handle, independent of the static volume handle.
            using (SafeFileHandle handle = Open(drive, true))
            {
                uint bytesReturned;
                SCSI_PASS_THROUGH_DIRECT sptd = new SCSI_PASS_THROUGH_DIRECT();
                sptd.Cdb = new System.Byte[16];

                // Marshaled size of the structure, 44 or 56 bytes depending on process bitness;
                // the later offsets and the Length field all depend on it.
                Int32 sptdwb_size = Marshal.SizeOf(typeof(SCSI_PASS_THROUGH_DIRECT));

                // Room for the structure plus 24 trailing bytes, even though this command leaves
                // SenseInfoLength at zero and asks for no sense data.
                Int32 inputSize = sptdwb_size + 24;
                sptd.Length = (Int16)sptdwb_size;
                sptd.PathId = 0;
                sptd.TargetId = 0;
                sptd.Lun = 0;
                sptd.CdbLength = 6;
                sptd.DataIn = IOControl.SCSI_IOCTL_DATA_UNSPECIFIED;
                // Timeout for the command, in seconds.
                sptd.TimeOutValue = 30;

                sptd.Cdb[0] = 0x1b;       // START STOP UNIT command
                if (immed)
                {
                    sptd.Cdb[1] = 0x01;		// Set IMMED bit
                }
                // Byte 4 bit 1 asks the drive to move the medium, and bit 0 chooses between
                // loading (start) and ejecting (stop).
                if (load)
                    sptd.Cdb[4] = 0x03;		// Set POWER CONDITION MODIFIER + LOEJ + START to load the disc
                else
                    sptd.Cdb[4] = 0x02;		// Set POWER CONDITION MODIFIER + LOEJ to eject the disc

                // Unmanaged memory that must be released with FreeHGlobal; it is freed only on the
                // normal path below.
                IntPtr buffer = Marshal.AllocHGlobal(inputSize);
                // false because the buffer is freshly allocated and holds no earlier structure
                // whose references would need releasing.
                Marshal.StructureToPtr(sptd, buffer, false);

                // The same buffer serves as input and output so the driver can write ScsiStatus
                // and any sense data back into it.
                bool status = IOControl.DeviceIoControl(handle.DangerousGetHandle(),
                    IOControl.IOCTL_SCSI_PASS_THROUGH_DIRECT,
                    buffer,
                    (uint)inputSize,
                    buffer,
                    (uint)inputSize,
                    out bytesReturned,
                    IntPtr.Zero);

                Byte* dataout = (byte*)(IntPtr)buffer;

                // A false return means the request did not reach completion; a SCSI-level error
                // with a successful call is not detected here.
                if (!status)
                {
                    int error = Marshal.GetLastWin32Error();
                    Console.Write("START_STOP_UNIT FAILED. ERROR = {0}\n", error);
                }

                Marshal.FreeHGlobal(buffer);
            }
        }

        /// <summary>
        /// Checks whether the drive is ready. status ends as 0xFF if the call fails, as 0 when the
        /// drive reports good status, or as the nonzero SCSI status, in which case three sense
        /// bytes are copied. sensekey must hold at least three bytes.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void TEST_UNIT_READY(this System.IO.DriveInfo drive, ref byte status, ref byte[] sensekey)
        {
            using (SafeFileHandle handle = Open(drive, true))
            {
                // Set before sending so that a failed call leaves 0xFF and zeroed sense bytes,
                // instead of whatever the caller passed in.
                status = 0xff;
                sensekey[0] =sensekey[1] =sensekey[2] = 0;

                uint bytesReturned;
                SCSI_PASS_THROUGH_DIRECT sptd = new SCSI_PASS_THROUGH_DIRECT();
                sptd.Cdb = new System.Byte[16];

                Int32 sptdwb_size = Marshal.SizeOf(typeof(SCSI_PASS_THROUGH_DIRECT));

                Int32 inputSize = sptdwb_size + 24;
                sptd.Length = (Int16)sptdwb_size;
                sptd.PathId = 0;
                sptd.TargetId = 0;
                sptd.Lun = 0;
                sptd.CdbLength = 6;
                sptd.DataIn = IOControl.SCSI_IOCTL_DATA_UNSPECIFIED;
                sptd.TimeOutValue = 30;
                // Equal to sptdwb_size, so the sense area starts right after the marshaled
                // structure.
                sptd.SenseInfoOffset = (UInt32)inputSize - 24;
                sptd.SenseInfoLength = (byte)IOControl.SenseInfoLength;

                sptd.Cdb[0] = 0x00;       // TEST UNIT READY command

                IntPtr buffer = Marshal.AllocHGlobal(inputSize);
                Marshal.StructureToPtr(sptd, buffer, false);
                // The memory from AllocHGlobal is not zeroed, so the sense area is cleared to keep
                // leftover bytes from being read as sense data.
                ClearSenseInfo((byte*)(IntPtr)buffer, sptdwb_size, inputSize);

                bool stat = IOControl.DeviceIoControl(handle.DangerousGetHandle(),
                    IOControl.IOCTL_SCSI_PASS_THROUGH_DIRECT,
                    buffer,
                    (uint)inputSize,
                    buffer,
                    (uint)inputSize,
                    out bytesReturned,
                    IntPtr.Zero);

                if (!stat)
                {
                    int error = Marshal.GetLastWin32Error();
                    Console.Write("TEST_UNIT_READY FAILED. ERROR = {0}\n", error);
                }

                else
                {                                /*Check sense key*/
                    Byte* dataout = (byte*)(IntPtr)buffer;
                    // Reads the ScsiStatus byte the driver wrote back at offset 2 of the buffer.
                    status = *((Byte*)((IntPtr)dataout + 2));

                    if (status > 0)
                    {
                        // Copies bytes 2, 12 and 13 of the sense area, which in fixed-format SCSI
                        // sense data hold the sense key (in the low four bits, copied here
                        // unmasked), the additional sense code and its qualifier.
                        sensekey[0] = dataout[(UInt32)sptdwb_size + 2];
                        sensekey[1] = dataout[(UInt32)sptdwb_size + 12];
                        sensekey[2] = dataout[(UInt32)sptdwb_size + 13];
                    }
                }

                Marshal.FreeHGlobal(buffer);
            }
        }

        /// <summary>
        /// Sends MODE SENSE(10) for the page code given as a hex string and, on good status, copies
        /// 96 bytes into outdata, which must hold at least 96. Unlike TEST_UNIT_READY, it does not
        /// clear sensekey beforehand.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void Mode_Sense_10(this System.IO.DriveInfo drive, string page, ref byte status, ref byte[] outdata, ref byte[] sensekey)
        {
            using (SafeFileHandle handle = Open(drive, true))
            {
                const int size = 96;
                // The data buffer is on the stack, valid only while this method runs; the
                // synchronous DeviceIoControl call fills it before the method returns.
                byte* mode_sense_01 = stackalloc byte[size];
                uint bytesReturned;
                SCSI_PASS_THROUGH_DIRECT sptd = new SCSI_PASS_THROUGH_DIRECT();
                sptd.Cdb = new System.Byte[16];

                Int32 sptdwb_size = Marshal.SizeOf(typeof(SCSI_PASS_THROUGH_DIRECT));

                Int32 inputSize = sptdwb_size + 24;
                sptd.Length = (Int16)sptdwb_size;
                sptd.PathId = 0;
                sptd.TargetId = 0;
                sptd.Lun = 0;
                sptd.CdbLength = 10;
                sptd.DataIn = IOControl.SCSI_IOCTL_DATA_IN;
                sptd.DataTransferLength = size;
                sptd.SenseInfoOffset = (UInt32)sptdwb_size;
                sptd.SenseInfoLength = 24;
                sptd.TimeOutValue = 30;
                sptd.DataBuffer = (IntPtr)mode_sense_01;

                sptd.Cdb[0] = 0x5a;       // MODE Sense 10 command
                sptd.Cdb[1] = 0x08;       // Disable Block Descriptor access
                // Parsed as hex, for example "2A" gives 0x2A; text that is not hex or exceeds FF
                // throws inside the using block, so the handle is still closed.
                sptd.Cdb[2] = byte.Parse(page, NumberStyles.HexNumber);       // Setting Page code
                // Allocation length low byte; byte 7, the high byte, stays 0, so 96 matches the
                // stack buffer size.
                sptd.Cdb[8] = size;       // Allocation length

                IntPtr buffer = Marshal.AllocHGlobal(inputSize);
                Marshal.StructureToPtr(sptd, buffer, false);

                bool stat = IOControl.DeviceIoControl(handle.DangerousGetHandle(),
                    IOControl.IOCTL_SCSI_PASS_THROUGH_DIRECT,
                    buffer,
                    (uint)inputSize,
                    buffer,
                    (uint)inputSize,
                    out bytesReturned,
                    IntPtr.Zero);

                Byte* dataout = (byte*)(IntPtr)buffer;

                // Status is set to 0xFF only after the call, so the failure path reports 0xFF
                // while sensekey keeps the caller's values.
                status = 0xff;

                if (!stat)
                {
                    /*MODE SENSE FAILED*/
                    int error = Marshal.GetLastWin32Error();
                    Console.Write("MODE_SENSE_10 FAILED. ERROR = {0}\n", error);
                }

                else
                {                                /*Check sense key*/
                    status = *((Byte*)((IntPtr)dataout + 2));

                    if (status > 0)
                    {
                        sensekey[0] = dataout[(UInt32)sptdwb_size + 2];
                        sensekey[1] = dataout[(UInt32)sptdwb_size + 12];
                        sensekey[2] = dataout[(UInt32)sptdwb_size + 13];
                    }

                    else
                    {
                        byte* dataBuffer = (byte*)(IntPtr)sptd.DataBuffer;

                        // The count comes from the managed sptd, which the driver does not update,
                        // so all 96 requested bytes are copied even when the drive returned fewer.
                        for (int i = 0; i < sptd.DataTransferLength; i++ )
                        {
                            outdata[i] = dataBuffer[i];
                        }
                    }
                }

                Marshal.FreeHGlobal(buffer);
            }
        }

        /// <summary>
        /// Sends GET CONFIGURATION with a 256-byte stack buffer and, on good status, copies all 256
        /// bytes into config_data, which must hold at least 256.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void Get_Configuration_Type(this System.IO.DriveInfo drive, ref byte status, ref byte[] sensekey, ref byte[] config_data)
        {
            using (SafeFileHandle handle = Open(drive, true))
            {
                const int size = 256;
                // Stack memory sized to match the 256-byte allocation length set in the CDB.
                byte* get_config_buf = stackalloc byte[size];
                uint bytesReturned;
                SCSI_PASS_THROUGH_DIRECT sptd = new SCSI_PASS_THROUGH_DIRECT();
                sptd.Cdb = new System.Byte[16];

                Int32 sptdwb_size = Marshal.SizeOf(typeof(SCSI_PASS_THROUGH_DIRECT));

                Int32 inputSize = sptdwb_size + 24;
                sptd.Length = (Int16)sptdwb_size;
                sptd.PathId = 0;
                sptd.TargetId = 0;
                sptd.Lun = 0;
                sptd.CdbLength = 10;
                sptd.DataIn = IOControl.SCSI_IOCTL_DATA_IN;
                sptd.DataTransferLength = size;
                sptd.SenseInfoOffset = (UInt32)sptdwb_size;
                sptd.SenseInfoLength = 24;
                sptd.TimeOutValue = 30;
                sptd.DataBuffer = (IntPtr)get_config_buf;

                sptd.Cdb[0] = 0x46;       // GET CONFIGURATION command
                sptd.Cdb[1] = 0x02;       // Feature header + All discs
                sptd.Cdb[2] = 0x00;       // Configuration information (Request all feature descriptors)
                sptd.Cdb[3] = 0x00;       // Configuration information (Request all feature descriptors)
                // Bytes 7 and 8 form a big-endian allocation length of 0x0100 = 256.
                sptd.Cdb[7] = 0x01;       // Length of Response
                sptd.Cdb[8] = 0x00;       // Length of Response

                IntPtr buffer = Marshal.AllocHGlobal(inputSize);
                Marshal.StructureToPtr(sptd, buffer, false);

                bool stat = IOControl.DeviceIoControl(handle.DangerousGetHandle(),
                    IOControl.IOCTL_SCSI_PASS_THROUGH_DIRECT,
                    buffer,
                    (uint)inputSize,
                    buffer,
                    (uint)inputSize,
                    out bytesReturned,
                    IntPtr.Zero);

                Byte* dataout = (byte*)(IntPtr)buffer;

                status = 0xff;

                if (!stat)
                {
                    /*GET CONFIGURATION FAILED*/
                    int error = Marshal.GetLastWin32Error();
                    Console.Write("START_INFO_READ FAILED. ERROR = {0}\n", error);
                }

                else
                {                                /*Check sense key*/
                    status = *((Byte*)((IntPtr)dataout + 2));

                    if (status > 0)
                    {
                        sensekey[0] = dataout[(UInt32)sptdwb_size + 2];
                        sensekey[1] = dataout[(UInt32)sptdwb_size + 12];
                        sensekey[2] = dataout[(UInt32)sptdwb_size + 13];
                    }

                    else
                    {
                        // Copies the whole buffer regardless of how many bytes the drive actually
                        // returned.
                        for (int i = 0; i < size; i++)
                            config_data[i] = get_config_buf[i];
                    }
                }

                Marshal.FreeHGlobal(buffer);
            }
        }

        /// <summary>
        /// Sends PREVENT ALLOW MEDIUM REMOVAL; true locks the tray and false unlocks it. Like
        /// START_STOP_UNIT, it reports only a failed call, and only on the console.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void Prevent_Allow_Medium_Removal(this System.IO.DriveInfo drive, bool _lock)
        {
            using (SafeFileHandle handle = Open(drive, true))
            {
                uint bytesReturned;
                SCSI_PASS_THROUGH_DIRECT sptd = new SCSI_PASS_THROUGH_DIRECT();
                sptd.Cdb = new System.Byte[16];

                Int32 sptdwb_size = Marshal.SizeOf(typeof(SCSI_PASS_THROUGH_DIRECT));

                Int32 inputSize = sptdwb_size + 24;
                sptd.Length = (Int16)sptdwb_size;
                sptd.PathId = 0;
                sptd.TargetId = 0;
                sptd.Lun = 0;
                sptd.CdbLength = 6;
                sptd.DataIn = IOControl.SCSI_IOCTL_DATA_UNSPECIFIED;
                sptd.SenseInfoOffset = (UInt32)sptdwb_size;
                sptd.SenseInfoLength = 24;
                sptd.TimeOutValue = 30;

                sptd.Cdb[0] = 0x1e;       // PREVENT ALLOW MEDIUM REMOVAL command
                // Bit 0 of byte 4 is the prevent flag; no other bits are set.
                if (_lock)
                    sptd.Cdb[4] = 0x01;       
                else
                    sptd.Cdb[4] = 0x00;
	
                IntPtr buffer = Marshal.AllocHGlobal(inputSize);
                Marshal.StructureToPtr(sptd, buffer, false);

                bool stat = IOControl.DeviceIoControl(handle.DangerousGetHandle(),
                    IOControl.IOCTL_SCSI_PASS_THROUGH_DIRECT,
                    buffer,
                    (uint)inputSize,
                    buffer,
                    (uint)inputSize,
                    out bytesReturned,
                    IntPtr.Zero);

                Byte* dataout = (byte*)(IntPtr)buffer;

                // The SCSI status written back into the buffer is never read, so a drive that
                // refuses the command goes unreported.
                if (!stat)
                {
                    /*PREVENT ALLOW MEDIUM REMOVAL FAILED*/
                    int error = Marshal.GetLastWin32Error();
                    Console.Write("PREVENT_ALLOW_MEDIUM FAILED. ERROR = {0}\n", error);
                }

                Marshal.FreeHGlobal(buffer);
            }
        }

        /// <summary>
        /// Sends READ FORMAT CAPACITIES and, on good status, copies 128 bytes into rfc_data (at
        /// least 128 long), whose bytes 4 to 8 getBDFreeSize decodes.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void Read_Format_Capacity(this System.IO.DriveInfo drive, ref byte status, ref byte[] sensekey, ref byte[] rfc_data)
        {
            using (SafeFileHandle handle = Open(drive, true))
            {
                const int size = 128;
                byte* rfc_buf = stackalloc byte[size];
                uint bytesReturned;
                SCSI_PASS_THROUGH_DIRECT sptd = new SCSI_PASS_THROUGH_DIRECT();
                sptd.Cdb = new System.Byte[16];

                Int32 sptdwb_size = Marshal.SizeOf(typeof(SCSI_PASS_THROUGH_DIRECT));

                Int32 inputSize = sptdwb_size + 24;
                sptd.Length = (Int16)sptdwb_size;
                sptd.PathId = 0;
                sptd.TargetId = 0;
                sptd.Lun = 0;
                sptd.CdbLength = 10;
                sptd.DataIn = IOControl.SCSI_IOCTL_DATA_IN;
                sptd.DataTransferLength = size;
                sptd.SenseInfoOffset = (UInt32)sptdwb_size;
                sptd.SenseInfoLength = 24;
                sptd.TimeOutValue = 30;
                sptd.DataBuffer = (IntPtr)rfc_buf;

                sptd.Cdb[0] = 0x23;       // Read Format Capacities command
                sptd.Cdb[7] = 0x00;       // Length of Parameter data list
                // Bytes 7 and 8 give an allocation length of 0x0080 = 128, matching the stack
                // buffer and DataTransferLength.
                sptd.Cdb[8] = 0x80;       // Length of Parameter data list

                IntPtr buffer = Marshal.AllocHGlobal(inputSize);
                Marshal.StructureToPtr(sptd, buffer, false);

                bool stat = IOControl.DeviceIoControl(handle.DangerousGetHandle(),
                    IOControl.IOCTL_SCSI_PASS_THROUGH_DIRECT,
                    buffer,
                    (uint)inputSize,
                    buffer,
                    (uint)inputSize,
                    out bytesReturned,
                    IntPtr.Zero);

                Byte* dataout = (byte*)(IntPtr)buffer;

                status = 0xff;

                if (!stat)
                {
                    /*READ Format Capacity FAILED*/
                    int error = Marshal.GetLastWin32Error();
                    Console.Write("READ_FORMAT_CAPACITY FAILED. ERROR = {0}\n", error);
                }

                else
                {                                /*Check sense key*/
                    status = *((Byte*)((IntPtr)dataout + 2));

                    if (status > 0)
                    {
                        sensekey[0] = dataout[(UInt32)sptdwb_size + 2];
                        sensekey[1] = dataout[(UInt32)sptdwb_size + 12];
                        sensekey[2] = dataout[(UInt32)sptdwb_size + 13];
                    }

                    else
                    {
                        // The copy happens only when status is 0; otherwise rfc_data keeps the
                        // caller's contents.
                        for (int i = 0; i < size; i++)
                            rfc_data[i] = rfc_buf[i];
                    }
                }

                Marshal.FreeHGlobal(buffer);
            }
        }

        /// <summary>
        /// Sends READ DISC INFORMATION and, on good status, copies 42 bytes into di_data, which
        /// must hold at least 42.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static unsafe void Read_Disc_Information(this System.IO.DriveInfo drive, ref byte status, ref byte[] sensekey, ref byte[] di_data)
        {
            using (SafeFileHandle handle = Open(drive, true))
            {
                const int size = 42;
                byte* di_buf = stackalloc byte[size];
                uint bytesReturned;
                SCSI_PASS_THROUGH_DIRECT sptd = new SCSI_PASS_THROUGH_DIRECT();
                sptd.Cdb = new System.Byte[16];

                Int32 sptdwb_size = Marshal.SizeOf(typeof(SCSI_PASS_THROUGH_DIRECT));

                Int32 inputSize = sptdwb_size + 24;
                sptd.Length = (Int16)sptdwb_size;
                sptd.PathId = 0;
                sptd.TargetId = 0;
                sptd.Lun = 0;
                sptd.CdbLength = 10;
                sptd.DataIn = IOControl.SCSI_IOCTL_DATA_IN;
                sptd.DataTransferLength = size;
                sptd.SenseInfoOffset = (UInt32)sptdwb_size;
                sptd.SenseInfoLength = 24;
                sptd.TimeOutValue = 30;
                sptd.DataBuffer = (IntPtr)di_buf;

                sptd.Cdb[0] = 0x51;       // Read Disc Information command
                // The allocation length asks for 0x21 = 33 bytes, while DataTransferLength and the
                // copy below use 42.
                sptd.Cdb[8] = 0x21;       // 21h

                IntPtr buffer = Marshal.AllocHGlobal(inputSize);
                Marshal.StructureToPtr(sptd, buffer, false);

                bool stat = IOControl.DeviceIoControl(handle.DangerousGetHandle(),
                    IOControl.IOCTL_SCSI_PASS_THROUGH_DIRECT,
                    buffer,
                    (uint)inputSize,
                    buffer,
                    (uint)inputSize,
                    out bytesReturned,
                    IntPtr.Zero);

                Byte* dataout = (byte*)(IntPtr)buffer;

                status = 0xff;

                if (!stat)
                {
                    /*READ DISC INFORMATION FAILED*/
                    int error = Marshal.GetLastWin32Error();
                    Console.Write("READ_DISC_INFORMATION FAILED. ERROR = {0}\n", error);
                }

                else
                {                                /*Check sense key*/
                    status = *((Byte*)((IntPtr)dataout + 2));

                    if (status > 0)
                    {
                        sensekey[0] = dataout[(UInt32)sptdwb_size + 2];
                        sensekey[1] = dataout[(UInt32)sptdwb_size + 12];
                        sensekey[2] = dataout[(UInt32)sptdwb_size + 13];
                    }

                    else
                    {
                        // All 42 buffer bytes are copied, including any past the 33 requested in
                        // the CDB.
                        for (int i = 0; i < size; i++)
                            di_data[i] = di_buf[i];
                    }
                }

                Marshal.FreeHGlobal(buffer);
            }
        }
    }
}
