using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace DiskLib {
   /// <summary>
   /// A stream over a raw disk ("\\.\PhysicalDriveN" or "\\.\X:"). Positions and lengths must be
   /// multiples of the 512-byte sector, as raw disk I/O requires; others throw
   /// SectorAlignmentException.
   /// </summary>
   public class DiskStream : Stream {
      private FileStream stream;
      private SafeFileHandle handle;
      private FileAccess access;

      [MethodImpl(MethodImplOptions.NoInlining)]
      public DiskStream(string drive, FileAccess access) {
         uint rights = 0;
         if ((access & FileAccess.Read) != 0) rights |= DeviceIO.GENERIC_READ;
         if ((access & FileAccess.Write) != 0) rights |= DeviceIO.GENERIC_WRITE;
         handle = DeviceIO.CreateFile(drive, rights, DeviceIO.FILE_SHARE_READ | DeviceIO.FILE_SHARE_WRITE, IntPtr.Zero, DeviceIO.OPEN_EXISTING, 0, IntPtr.Zero);
         if (handle.IsInvalid)
            throw new IOException(drive + ": " + new Win32Exception(Marshal.GetLastWin32Error()).Message);
         this.access = access;
         stream = new FileStream(handle, access, DiskSector.DEFAULT_SECTOR_SIZE);
      }

      public override bool CanRead { get { return (access & FileAccess.Read) != 0; } }
      public override bool CanSeek { get { return true; } }
      public override bool CanWrite { get { return (access & FileAccess.Write) != 0; } }

      /// <summary>The disk's size in bytes, as IOCTL_DISK_GET_LENGTH_INFO reports it.</summary>
      public override long Length {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get {
            long length;
            uint returned;
            if (!DiskManagement.IoCtl.DeviceIoControl(handle, DiskManagement.IoCtl.IOCTL_DISK_GET_LENGTH_INFO, IntPtr.Zero, 0, out length, sizeof(long), out returned, IntPtr.Zero))
               throw new IOException(new Win32Exception(Marshal.GetLastWin32Error()).Message);
            return length;
         }
      }

      public override long Position {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return stream.Position; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { Seek(value, SeekOrigin.Begin); }
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public override long Seek(long offset, SeekOrigin origin) {
         if (offset % DiskSector.DEFAULT_SECTOR_SIZE != 0)
            throw new SectorAlignmentException(offset, DiskSector.DEFAULT_SECTOR_SIZE);
         return stream.Seek(offset, origin);
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public override int Read(byte[] buffer, int offset, int count) {
         if (count % DiskSector.DEFAULT_SECTOR_SIZE != 0)
            throw new SectorAlignmentException(count, DiskSector.DEFAULT_SECTOR_SIZE);
         return stream.Read(buffer, offset, count);
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public override void Write(byte[] buffer, int offset, int count) {
         if (count % DiskSector.DEFAULT_SECTOR_SIZE != 0)
            throw new SectorAlignmentException(count, DiskSector.DEFAULT_SECTOR_SIZE);
         stream.Write(buffer, offset, count);
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public override void Flush() {
         stream.Flush();
      }

      /// <summary>A disk's size is fixed.</summary>
      [MethodImpl(MethodImplOptions.NoInlining)]
      public override void SetLength(long value) {
         throw new NotSupportedException();
      }

      /// <summary>Moves to the sector's offset.</summary>
      [MethodImpl(MethodImplOptions.NoInlining)]
      public void SeekSector(DiskSector sector) {
         Seek(sector.Offset, SeekOrigin.Begin);
      }

      /// <summary>Reads SectorSize bytes at the current position into the sector's Data.</summary>
      [MethodImpl(MethodImplOptions.NoInlining)]
      public void ReadSector(DiskSector sector) {
         if (Read(sector.Data, 0, sector.SectorSize) != sector.SectorSize)
            throw new EndOfStreamException();
      }

      /// <summary>Writes the sector's Data at the current position and flushes it to the disk.</summary>
      [MethodImpl(MethodImplOptions.NoInlining)]
      public void WriteSector(DiskSector sector) {
         Write(sector.Data, 0, sector.SectorSize);
         Flush();
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      protected override void Dispose(bool disposing) {
         if (disposing && stream != null)
            stream.Dispose();
         base.Dispose(disposing);
      }
   }
}
