/*
 * Static helpers that swap byte order, compare or copy ASCII text against raw byte pointers, fill
 * memory, and print or compare byte arrays.
 */
using System;
using System.Runtime.Remoting;
using System.Runtime.CompilerServices;

namespace FileSystem {

	public static class UTILITY {

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static UInt16 changeEndian(UInt16 num) {
			// Swaps the two bytes; for example, 0x1234 becomes 0x3412.
			return (UInt16)(((num & 0xff) << 8) | (UInt16)((num & 0xff00) >> 8));
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static UInt32 changeEndian(UInt32 num) {
			// Reverses all four bytes; for example, 0x11223344 becomes 0x44332211.
			return ((num & 0xff) << 24) | ((num & 0xff00) << 8) | ((num & 0xff0000) >> 8) | ((num & 0xff000000) >> 24);
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static unsafe bool compareBytePtr2String(byte len, byte* ptr, String str) {
			byte[] bytes = System.Text.Encoding.ASCII.GetBytes(str);
			for (int i = 0; i < len; i++) {
				if (ptr[i] != bytes[i])
					return false;
			}
			return true;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static unsafe void convertStr2BytePtr(byte* ptr, String str) {
			byte[] bytes = System.Text.Encoding.ASCII.GetBytes(str);
			for (int i = 0; i < str.Length; i++)
				ptr[i] = bytes[i];
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static unsafe void memset(byte* ptr, byte value, int length) {
			for (int i = 0; i < length; i++)
				ptr[i] = value;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void dumpBuffer(byte[] buffer, int offset, int size) {
			for (int i = 0; i < size; i++) {
				Console.Write("{0:X2} ", buffer[offset + i]);
				if ((i + 1) % 16 == 0)
					Console.Write("\r\n");
			}
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool compareBuffer(byte[] buffer1, byte[] buffer2, int offset, int len) {
			for (int i = offset; i < offset + len; i++)
				if (buffer1[i] != buffer2[i])
					return false;
			return true;
		}
	}
}
