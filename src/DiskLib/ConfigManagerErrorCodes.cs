/*
 * Wraps a map from unsigned 32-bit codes to text behind the read-only Codes property, which
 * returns the field's own dictionary instance.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace DiskLib
{
    class ConfigManagerErrorCodes
    {
        Dictionary<UInt32, string> codes;
        public Dictionary<UInt32, string> Codes
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.codes;
            }
        }
    }
}
