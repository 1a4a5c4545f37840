using System;

namespace FileSystem
{
    /// <summary>
    /// A rewritten copy of an IFO file: position is the file name (e.g. VIDEO_TS.IFO), data its new
    /// bytes, written and verified in place of the source bytes.
    /// </summary>
    public class IFO_V
    {
        public String position;
        public Byte[] data;
    }

    /// <summary>
    /// One navigation pack of a target VOB: lsn is its target sector, sec the value written into the
    /// PCI (0x2d) and DSI (0x40b) sector fields; the flags tell which patches apply.
    /// </summary>
    public class VOBU_V
    {
        public UInt64 lsn;
        public UInt32 sec;
        public Boolean pci_sec_updated;
        public Boolean dsi_sec_updated;
        public Boolean pci_puop_0x40_updated;
        public Boolean pci_puop_0x80_updated;
        public Boolean pci_btn_vm_cmd_updated;
        public Byte[] pci_btn;
    }

    /// <summary>
    /// A title set renumbered by the protection: fromNo is its number on the source, toNo on the target.
    /// </summary>
    public class SWAP_PAIR
    {
        public int fromNo;
        public int toNo;
    }

    /// <summary>
    /// One unreadable area of the target: sec sectors starting at target sector lsn.
    /// </summary>
    public class BAD_AREA
    {
        public UInt32 sec;
        public UInt32 lsn;
    }

    /// <summary>
    /// CRC-16 of ITU-T V.41 (polynomial 0x1021, initial value 0, no reflection), the CRC that
    /// ECMA-167 uses for descriptorCRC.
    /// </summary>
    public static class Crc16_ITU_T_V41
    {
        public static UInt16 ComputeChecksum(Byte[] bytes, int offset, int length)
        {
            UInt16 crc = 0;
            for (int i = offset; i < offset + length; i++)
            {
                crc ^= (UInt16)(bytes[i] << 8);
                for (int b = 0; b < 8; b++)
                {
                    crc = (crc & 0x8000) != 0 ? (UInt16)((crc << 1) ^ 0x1021) : (UInt16)(crc << 1);
                }
            }
            return crc;
        }
    }
}
