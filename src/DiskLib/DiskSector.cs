/*
 * Holds one disk sector's bytes along with its byte offset and size. It enforces three rules: the
 * size is even, the data length equals the size, and the offset is a whole multiple of the size.
 * Constructors and setters throw ArgumentException when a rule is broken. Two constructors fix the
 * size at 512.
 */
using System;
using System.Runtime.CompilerServices;

namespace DiskLib {
   public struct DiskSector {
      public const int DEFAULT_SECTOR_SIZE = 512;
      private long offset;
      private byte[] data;
      private int sectorSize;

      public int SectorSize {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return sectorSize; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set {
            // Only evenness is checked, so 510 passes and 511 throws.
            if (value % 2 != 0)
               throw new ArgumentException("Sector size must be a multiple of 2.");
            sectorSize = value;
         }
      }

      public long Offset {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return offset; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set {
            // This check uses the current SectorSize, so set the size before the offset; with size
            // 512, offset 1024 passes and 1000 throws. Changing SectorSize afterwards does not
            // recheck Offset or Data.
            if (value % SectorSize != 0L)
               throw new ArgumentException("Offset must be a multiple of the sector size.");
            offset = value;
         }
      }

      public byte[] Data {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return data; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set {
            // The caller's array reference is stored as is, so later writes to that array change
            // this sector's data.
            if (value.Length != SectorSize)
               throw new ArgumentException("The data length must equal the sector size.");
            data = value;
         }
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public DiskSector(byte[] sectorData, long sectorOffset, int sectorSize) {
         if (sectorSize % 2 != 0)
            throw new ArgumentException("sectorSize must be a multiple of 2.");
         this.sectorSize = sectorSize;
         // A null sectorData fails here with a NullReferenceException rather than an
         // ArgumentException.
         if (sectorData.Length != sectorSize)
            throw new ArgumentException("sectorData.Length must be equal to sectorSize.");
         data = sectorData;
         if (sectorOffset % sectorSize != 0L)
            throw new ArgumentException("Offset must be a multiple of sectorSize.");
         offset = sectorOffset;
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public DiskSector(byte[] sectorData, long sectorOffset) {
         sectorSize = DEFAULT_SECTOR_SIZE;
         if (sectorData.Length != DEFAULT_SECTOR_SIZE)
            throw new ArgumentException("sectorData.Length must be equal to 512.");
         data = sectorData;
         if (sectorOffset % DEFAULT_SECTOR_SIZE != 0L)
            throw new ArgumentException("Offset must be a multiple of 512.");
         offset = sectorOffset;
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public DiskSector(long sectorOffset) {
         sectorSize = DEFAULT_SECTOR_SIZE;
         // The sector starts as 512 zero bytes, so only the offset needs checking.
         data = new byte[DEFAULT_SECTOR_SIZE];
         if (sectorOffset % DEFAULT_SECTOR_SIZE != 0L)
            throw new ArgumentException("Offset must be a multiple of 512.");
         offset = sectorOffset;
      }
   }
}
