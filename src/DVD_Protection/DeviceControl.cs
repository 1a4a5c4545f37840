using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace DVD_Protection {
   /// <summary>
   /// DeviceIoControl and the CD-ROM speed request (ntddcdrm.h) sent to the drive before reading.
   /// </summary>
   static class DeviceControl {
      /// <summary>CTL_CODE(IOCTL_CDROM_BASE 2, 0x18, METHOD_BUFFERED, FILE_READ_ACCESS).</summary>
      public const uint IOCTL_CDROM_SET_SPEED = 0x00024060;

      public enum _CDROM_SPEED_REQUEST {
         CdromSetSpeed = 0
      }

      /// <summary>
      /// Speeds are in kilobytes per second; 0xFFFF asks for the drive's fastest.
      /// </summary>
      [StructLayout(LayoutKind.Sequential)]
      public struct _CDROM_SET_SPEED {
         public _CDROM_SPEED_REQUEST RequestType;
         public ushort ReadSpeed;
         public ushort WriteSpeed;
         public int RotationControl;
      }

      [DllImport("kernel32", SetLastError = true)]
      public static extern unsafe bool DeviceIoControl(SafeFileHandle hDevice, uint dwIoControlCode, void* lpInBuffer, uint nInBufferSize,
         void* lpOutBuffer, uint nOutBufferSize, uint* lpBytesReturned, void* lpOverlapped);
   }
}
