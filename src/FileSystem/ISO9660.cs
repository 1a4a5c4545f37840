/*
 * Constants and packed structs that mirror ISO 9660 on-disc records byte for byte. Sequential
 * layout with Pack = 1 leaves no padding, so field offsets match the disc format, as the offset
 * comments in PrimaryVolumeDescriptor show. The both-endian types store each value twice,
 * little-endian first and then big-endian. The fixed byte buffers make several structs unsafe, so
 * they must be used from unsafe code.
 */
using System;
using System.Runtime.InteropServices;

namespace FileSystem
{
    public class ISO9660
    {
        // ISO-9660
        public const UInt64 ISO_SEC_SIZE = 2048;
        /// <summary>
        /// 2048 equals 1 &lt;&lt; 11, so shifting left by this value turns a sector number into a
        /// byte offset. For example, sector 16 maps to byte 32768.
        /// </summary>
        public const UInt64 ISO_SEC_SIZEBIT = 11;
        /// <summary>
        /// 32 sectors of 2048 bytes make a block of 65536 bytes.
        /// </summary>
        public const UInt64 ISO_SEC_IN_BLOCK = 32;
        /// <summary>
        /// These are the standard identifier bytes that every ISO 9660 volume descriptor carries in
        /// standardIdentifier.
        /// </summary>
        public const string ISO_STD_ID = "CD001";

        public const byte FILE_FLAG_NOT_EXISTENCE = 0x1;
        public const byte FILE_FLAG_DIRECTORY = 0x2;
        public const byte FILE_FLAG_ASSOCIATED = 0x4;
        public const byte FILE_FLAG_RECORD = 0x8;
        public const byte FILE_FLAG_PROTECTION = 0x10;
        /// <summary>
        /// The flags are bits that get ORed together; this one is bit 7 (0x80), and a record with
        /// flags 0x82 is a multi-extent directory. Bits 5 and 6 have no constant here.
        /// </summary>
        public const byte FILE_FLAG_MULTIEXTENT = (1 << 7);

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct BB16 // 16bits, both Endian
        {
            /// <summary>
            /// This is the little-endian copy, readable directly on a little-endian host. MB16
            /// holds the same value byte-swapped.
            /// </summary>
            public UInt16 LB16;
            public UInt16 MB16;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct BB32 // 32bits, both Endian
        {
            public UInt32 LB32;
            public UInt32 MB32;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct Timestamp // 17 bytes
        {
            /// <summary>
            /// Each field holds ASCII digit characters, not binary numbers: 4 + 6×2 + 1 bytes gives
            /// the stated 17.
            /// </summary>
            public fixed byte Year[4];
            public fixed byte Month[2]; // 1~12
            public fixed byte Day[2]; // 1~31
            public fixed byte Hour[2]; // 0~23
            public fixed byte Minute[2]; // 0~59
            public fixed byte Second[2]; // 0~59
            public fixed byte Centiseconds[2]; // 0~99
            public byte timeOffset; // each unit represents 15 minutes
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct Timestamp2 // 7 bytes, year based on 1900
        {
            /// <summary>
            /// The year is stored as an offset from 1900, so 2005 is stored as 105.
            /// </summary>
            public byte Year;
            public byte Month; // 1~12
            public byte Day; // 1~31
            
		    public byte Hour; // 0~23
            public byte Minute; // 0~59
            public byte Second; // 0~59
            /// <summary>
            /// A zone eight hours ahead of UTC is stored as 32 (8 × 4).
            /// </summary>
            public byte timeOffset; // each unit represents 15 minutes
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct DirectoryRecord
        {
            /// <summary>
            /// This is the size of the whole record including the identifier. Records differ in
            /// length, so a directory is walked by this value, not by sizeof.
            /// </summary>
            public byte length;
            public byte extendedAttributeLength;
            public BB32 extent;
            public BB32 dataLength;
            public Timestamp2 recordingDateTime;
            public byte fileFlags;
            public byte fileUnitSize;
		    public byte interleaveGapSize;
            public BB16 volumeSequenceNumber;
            public byte fileIdentifierLength;
            /// <summary>
            /// Only one byte is declared here. The name actually runs fileIdentifierLength bytes
            /// from this point, so it is read through a pointer past the struct's end. The fixed
            /// part totals 34 bytes.
            /// </summary>
            public fixed byte fileIdentifier[1];
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct PathTableRecord
        {
            public byte directoryIdentifierLength;
            public byte extendedAttributeLength;
            /// <summary>
            /// A single-endian value suffices here because the L and M path tables are stored
            /// separately, one in each byte order.
            /// </summary>
            public UInt32 extent;
            public UInt16 parentDirectoryNo;
            /// <summary>
            /// The identifier runs directoryIdentifierLength bytes. Per ISO 9660, an odd length is
            /// followed by one padding byte before the next record.
            /// </summary>
            public fixed byte directoryIdentifier[1];
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ExtendedAttributeRecord
        {
            public BB16 ownerID;
            public BB16 groupID;
            public UInt16 permission;
            public Timestamp creationDateTime;
            public Timestamp modificationDateTime;
            public Timestamp expirationDateTime;
            public Timestamp effectiveDateTime;
            public byte recordFormat; // /include/sys/stat.h
            public byte recordAttribute;
            public BB16 recordLength;
            public fixed byte systemIdentifier[32];
            public fixed byte systemUse[64];
            public byte extendedAttributeRecordVersion;
            public byte escapeSequenceLength;
            public fixed byte reserved[64];
            public fixed byte applicationUseLength[4];
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct VolumeDescriptor
        {
            /// <summary>
            /// 1 + 5 + 1 + 2041 bytes fill exactly one 2048-byte sector, so any descriptor can be
            /// read through this header first and then reinterpreted by type.
            /// </summary>
            public byte type;
            public fixed byte standardIdentifier[5];
            public byte version;
            public fixed byte reserved[2041];
        }

        public enum VOLUME_DESCRIPTOR_TYPE
        {
            VOLUME_DESCRIPTOR_TYPE_BOOT_RECORD = 0,
            VOLUME_DESCRIPTOR_TYPE_PRIMARY_VOL_DESC = 1,
            VOLUME_DESCRIPTOR_TYPE_SUPP_VOL_DESC = 2,
            VOLUME_DESCRIPTOR_TYPE_PARTITION_DESC = 3,
            /// <summary>
            /// Per ISO 9660, descriptors follow one another from sector 16 until a descriptor of
            /// this type ends the set.
            /// </summary>
            VOLUME_DESCRIPTOR_TYPE_TERMINATOR = 255
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct PrimaryVolumeDescriptor
        {
            public byte type; // 1
            public fixed byte standardIdentifier[5]; // 5
            public byte version; // 6
            public byte reserved1; // 7
		    public fixed byte systemIdentifier[32]; // 8
		    public fixed byte volumeIdentifier[32]; // 40
		    public fixed byte reserved2[8]; // 72
            /// <summary>
            /// This is a count of logical blocks. Multiplying it by logicalBlockSize gives bytes,
            /// so 2048 blocks of 2048 bytes is 4 MiB.
            /// </summary>
            public BB32 volumeSpaceSize; // 80
		    public fixed byte reserved3[32]; // 88
            public BB16 volumeSetSize; // 120
            public BB16 volumeSequenceNumber; // 124
            public BB16 logicalBlockSize; // 128, _NOT_ to be HardCoded to DiscUnit.DATA_SEC_SIZE !!!
            public BB32 pathTableSize; // 132
            /// <summary>
            /// These are block numbers. The L tables and L fields are little-endian, while the two
            /// M values are big-endian and need a byte swap on a little-endian host.
            /// </summary>
            public UInt32 typeLPathTable; // 140
            public UInt32 typeLOptionalPathTable; // 144
            public UInt32 typeMPathTable; // 148
            public UInt32 typeMOptionalPathTable; // 152
            /// <summary>
            /// This embedded root record has the fixed 34-byte size of DirectoryRecord with a
            /// one-byte identifier.
            /// </summary>
            public DirectoryRecord rootDirecoryRecord; // 156, 34bytes
		    public fixed byte volumeSetIdentifier[128]; // 190
		    public fixed byte publisherIdentifier[128]; // 318
		    public fixed byte dataPreparerIdentifier[128]; // 446
		    public fixed byte applicationIdentifier[128]; // 574
		    public fixed byte copyrightFileIdentifier[37]; // 702
		    public fixed byte abstractFileIdentifier[37]; // 739
		    public fixed byte bibliographicFileIdentifier[37]; // 776
            public Timestamp creationDateTime; // 813
            public Timestamp modificationDateTime; // 830
            public Timestamp expirationDateTime; // 847
            public Timestamp effectiveDateTime; // 864
            public byte fileStructureVersion; // 881
            public byte reserved4; // 882
		    public fixed byte applicationUse[512]; // 883
		    /// <summary>
		    /// 1395 + 653 = 2048, so the struct fills one sector, just as VolumeDescriptor does.
		    /// </summary>
		    public fixed byte reserved5[653]; // 1395
        }
    }
}
