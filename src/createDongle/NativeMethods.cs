/*
 * Exposes kernel32's LoadLibrary, GetProcAddress and FreeLibrary, so managed code can load a
 * native DLL at run time, look up an export by name and unload the DLL again.
 */
namespace createDongle
{
    using System;
    using System.Runtime.InteropServices;

    public static class NativeMethods
    {
        [DllImport("kernel32.dll")]
        public static extern IntPtr LoadLibrary(string dllToLoad);
        /// <summary>
        /// hModule is the handle that LoadLibrary returned.
        /// </summary>
        [DllImport("kernel32.dll")]
        public static extern IntPtr GetProcAddress(IntPtr hModule, string procedureName);
        [DllImport("kernel32.dll")]
        public static extern bool FreeLibrary(IntPtr hModule);
    }
}
