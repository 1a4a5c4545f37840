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

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ISOType()
        {
        }
    }
}
