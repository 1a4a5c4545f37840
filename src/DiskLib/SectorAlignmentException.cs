/*
 * An IO error for a number that is not a whole multiple of a sector size, with a message built
 * from the stored values.
 */
using System.IO;
using System.Runtime.CompilerServices;

namespace DiskLib {
   public class SectorAlignmentException : IOException {
      private long number;
      private int sectorSize;

      [MethodImpl(MethodImplOptions.NoInlining)]
      public SectorAlignmentException(long number, int sectorSize) {
         this.number = number;
         this.sectorSize = sectorSize;
      }

      /// <summary>
      /// The int is widened to long, so both overloads store the same state.
      /// </summary>
      [MethodImpl(MethodImplOptions.NoInlining)]
      public SectorAlignmentException(int number, int sectorSize) {
         this.number = number;
         this.sectorSize = sectorSize;
      }

      /// <summary>
      /// The message is built on each read; for example, number 1000 and size 512 give "The number
      /// 1000 is not a multiple of the sector size 512…".
      /// </summary>
      public override string Message {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return string.Format("The number {0} is not a multiple of the sector size {1}, and therefore DiskSector cannot accept it.", number, sectorSize); }
      }
   }
}
