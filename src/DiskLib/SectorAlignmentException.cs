using System.IO;
using System.Runtime.CompilerServices;

namespace DiskLib {
   public class SectorAlignmentException : IOException {
      private long num;
      private int sectSize;

      [MethodImpl(MethodImplOptions.NoInlining)]
      public SectorAlignmentException(long num, int sectSize) {
         this.num = num;
         this.sectSize = sectSize;
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public SectorAlignmentException(int num, int sectSize) {
         this.num = num;
         this.sectSize = sectSize;
      }

      /// <summary>
      /// Both constructors store the same long value; the int one only widens it. The text is built
      /// on each read, e.g. "The number 1000 is not a multiple of the sector size 512".
      /// </summary>
      public override string Message {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return string.Format("The number {0} is not a multiple of the sector size {1}, and therefore DiskSector cannot accept it.", num, sectSize); }
      }
   }
}
