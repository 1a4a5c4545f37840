using System.Runtime.CompilerServices;
namespace DVD_Protection
{
    /// <summary>
    /// Plain data holder; a new instance has format and size at zero.
    /// </summary>
    class ISOType
    {
        public int format;
        public long size;

        /// <summary>
        /// The source formats detectSIsoFormat tells apart, one set of values also named
        /// E_ISO_FORMAT. UDF to CDROM go the DVD way; 5 is the BD way (BD_ComboCD, F_PDVD).
        /// </summary>
        public enum Format
        {
            UDF = 1,
            DVD = 2,
            CDROM = 3,
            BD_v12 = 4,
            BD_ComboCD = 5,
            F_PDVD = 5,
            BD_v25 = 6,
            F_CAPCOM = 7,
            F_PS3 = 8
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ISOType()
        {
        }
    }
}
