/*
 * Holds four unsigned 64-bit fields, start, offset, lenSec and lenByte, with no logic tying them
 * together.
 */
using System.Runtime.CompilerServices;
namespace FileSystem
{
    public class UDF_ALLOCATION
    {
        public ulong start;
        public ulong offset;
        public ulong lenSec;
        public ulong lenByte;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public UDF_ALLOCATION()
        {
        }
    }
}
