/*
 * Gives the on-disc records of a UDF volume as packed C# structs, along with the constants and
 * enums needed to read their fields, so raw sector bytes can be laid directly over typed fields.
 * The types reference each other the way the disc does. The anchor pointers at fixed sectors hold
 * extent_ad values that locate the volume descriptors. The logical volume descriptor holds a
 * long_ad to the file set descriptor, whose root directory long_ad leads to file entries, and
 * their allocation descriptors lead to file identifier descriptors. Each tagged descriptor starts
 * with the same 16-byte DescriptorTag, and its tagIdentifier is compared with TAG_IDENTIFIER to
 * pick the struct to overlay. There are no methods or shared state, only value layouts.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.IO;

namespace FileSystem
{
    /// <summary>
    /// Container for the constants, enums and layouts. It has no instance members, so nothing needs
    /// constructing or any order of calls.
    /// </summary>
    public class UDF
    {
        public const UInt64 UDF_SEC_SIZE = 2048UL;                                         // /< UDF sector size 
        /// <summary>
        /// Shift form of the sector size: 1 &lt;&lt; 11 = 2048. A sector number converts to a byte
        /// offset as lba &lt;&lt; 11, so sector 256 starts at byte 524288.
        /// </summary>
        public const UInt64 UDF_SEC_SIZEBIT = 11UL;                                        // /< UDF sector size, shift bit
        /// <summary>
        /// 32 sectors of 2048 bytes make 65536 bytes.
        /// </summary>
        public const UInt64 UDF_SEC_IN_BLOCK = 32UL;
        /// <summary>
        /// Equals 2^30 - 2048. The upper two bits of a short_ad or long_ad extentLength carry the
        /// extent type, which leaves 30 bits for the length. The largest sector-aligned value below
        /// 2^30 is therefore 1073741824 - 2048.
        /// </summary>
        public const UInt64 UDF_MAX_EXTENT_BYTE_SIZE = 1073739776UL;                       // /< UDF 1GB - 2KB, 30 bit
        /// <summary>
        /// 1073739776 / 2048 = 524287 whole sectors, the value in the trailing comment.
        /// </summary>
        public const UInt64 UDF_MAX_EXTENT_SEC_SIZE = UDF_MAX_EXTENT_BYTE_SIZE / UDF_SEC_SIZE; /*524287UL*/ // /< UDF sector number of extent
        /// <summary>
        /// Five ASCII characters, the same length as VolumeStructureDescriptor.standardIdentifier,
        /// so a match is a byte-for-byte compare of those 5 bytes.
        /// </summary>
        public const string UDF_BEA_ID = "BEA01";                                /* fixed ""Beginning Extended Area Descriptor""  */
        public const string UDF_TEA_ID = "TEA01";                                 /* fixed ""Terminating Extended Area Descriptor"" */
        public const string UDF_NSR_ID_1 = "NSR02";                               /* UDF version 1.02, 1.50, 2.00    */
        public const string UDF_NSR_ID_2 = "NSR03";                               /* UDF version 2.50, 2.60          */
        /// <summary>
        /// As byte offsets these are 256 &lt;&lt; 11 = 524288 and, for the second anchor, 512
        /// &lt;&lt; 11 = 1048576, assuming 2048-byte sectors.
        /// </summary>
        public const UInt32 UDF_ANCHOR_POINTER_LBA_1 = 256;                                                /* fixed position of 1st Anchor Volume Pointer */
        public const UInt32 UDF_ANCHOR_POINTER_LBA_2 = 512;                                                /* fixed position of 2nd Anchor Volume Pointer */
        /// <summary>
        /// Values for PartitionMapGeneric.partitionMapType. Type one maps are laid out as
        /// PartitionMapType1, and type two maps as PartitionMapType2Generic or
        /// PartitionMapMetadata.
        /// </summary>
        public const Byte PARTITION_MAP_TYPE_ONE = 1;
        public const Byte PARTITION_MAP_TYPE_TWO = 2;
        //ADs
        public const UInt16 ICB_FLAGS_AD_TYPE_MASK = 0x0007;
        public const UInt16 ICB_FLAGS_SHORT_ALLOC_DESC = 0;
        public const UInt16 ICB_FLAGS_LONG_ALLOC_DESC = 1;
        public const UInt16 ICB_FLAGS_EXTENDED_ALLOC_DESC = 2;
        /// <summary>
        /// Value 3 means the file data is stored inside the entry's allocation descriptor area
        /// instead of being pointed to. ICB_ALLOC_DESC_TYPE has no member for it, so this case has
        /// to be tested against this constant.
        /// </summary>
        public const UInt16 ICB_FLAGS_EMBEDDED_ALLOC_DESC = 3;
        public const UInt16 ICB_FLAGS_NOT_RELOCATABLE = 0x0010; //Obsolete in revision 2.01
        public const UInt16 ICB_FLAGS_ARCHIVE = 0x0020;
        public const UInt16 ICB_FLAGS_CONTIGUOUS = 0x0200; //Obsolete in revision 2.01
        /// <summary>
        /// Compared with ExtendedAttributeGeneric.attributeType to find implementation-use
        /// attributes, which are then read as the ExtendedAttributeImplementationUse* layouts.
        /// </summary>
        public const UInt32 EXTENDED_ATTRIBUTE_TYPE_IMPLEMENTATION_USE = 2048;
        public const Byte EXTENDED_ATTRIBUTE_SUBTYPE_GENERIC = 1;
        /// <summary>
        /// Bit flags for FileIdentifierDescriptor.fileCharacteristics that can be combined. For
        /// example, 0x0A is a directory entry that is also the parent link, and any value with 0x04
        /// set is a deleted entry.
        /// </summary>
        public const Byte FILE_CHARACTERISTIC_NOT_EXISTENCE = 0x01;
        public const Byte FILE_CHARACTERISTIC_DIRECTORY = 0x02;
        public const Byte FILE_CHARACTERISTIC_DELETED = 0x04;
        public const Byte FILE_CHARACTERISTIC_PARENT = 0x08;
        /// <summary>
        /// First byte of an OSTA compressed Unicode string. A value of 8 means each following
        /// character takes one byte, and 16 means two bytes per character, so a 9-byte field with
        /// lead byte 16 holds 4 characters.
        /// </summary>
        public const Byte OSTA_COMPRESS_ALGO_8_BITS = 8;
        public const Byte OSTA_COMPRESS_ALGO_16_BITS = 16;
        /// <summary>
        /// 23 characters, short enough to fit in the 63-byte Charspec.characterSetInfo field.
        /// </summary>
        public const String OSTA_CHARSET_CS0 = "OSTA Compressed Unicode";

        /// <summary>
        /// Matched against DescriptorTag.tagIdentifier, which is UInt16, so comparisons need a
        /// cast. Values 0x0001 to 0x0009 identify volume-level descriptors, and values from 0x0100
        /// identify file-structure descriptors.
        /// </summary>
        public enum TAG_IDENTIFIER : int
        {
            TAG_IDENTIFIER_PRIMARY_VOL_DESC = 0x0001,         // /< Primary Volume Descriptor
            TAG_IDENTIFIER_ANCHOR_POINTER = 0x0002,           // /< Anchor Volume Descriptor Pointer
            TAG_IDENTIFIER_VOL_DESC_POINTER = 0x0003,         // /< Volume Descriptor Pointer
            TAG_IDENTIFIER_IMPLE_USE_DESC = 0x0004,           // /< Implementation Use Descriptor
            TAG_IDENTIFIER_PARTITION_DESC = 0x0005,           // /< Partition Descriptor
            TAG_IDENTIFIER_LOGIC_VOL_DESC = 0x0006,           // /< Logical Volume Descriptor
            TAG_IDENTIFIER_UNALLOC_SPACE_DESC = 0x0007,       // /< Unallocated Space Descriptor
            TAG_IDENTIFIER_TERMI_DESC = 0x0008,               // /< Terminating Descriptor
            TAG_IDENTIFIER_LOGIC_VOL_INTI_DESC = 0x0009,      // /< Logical Volume Integrity Descriptor
        
            TAG_IDENTIFIER_FILE_SET_DESC = 0x0100,            // /< File Set Descriptor
            TAG_IDENTIFIER_FILE_IDENTI_DESC = 0x0101,         // /< File Identifier Descriptor
            TAG_IDENTIFIER_ALLOC_EXTENT_DESC = 0x0102,        // /< Allocation Extent Descriptor
            TAG_IDENTIFIER_FILE_ENTRY = 0x0105,               // /< File Entry
            TAG_IDENTIFIER_EXTENDED_ATTR_HEADER = 0x0106,     // /< Extended Attribute Header Descriptor
            TAG_IDENTIFIER_EXTENDED_FILE_ENTRY = 0x010A,      // /< Extended File Entry
        }

        /// <summary>
        /// Same values as the low bits picked out by ICB_FLAGS_AD_TYPE_MASK, without the embedded
        /// case 3.
        /// </summary>
        public enum ICB_ALLOC_DESC_TYPE : int
        {
            ICB_ALLOC_DESC_TYPE_SHORT = 0,     // specifies a short_ad record
            ICB_ALLOC_DESC_TYPE_LONG = 1,      // long_ad
            ICB_ALLOC_DESC_TYPE_EXTENDED = 2   // ext_Ad
        }

        /// <summary>
        /// Values of ICBTag.fileType, which is a Byte. The byte at file entry offset 27 is compared
        /// with these to tell a directory (4) from ordinary data (5).
        /// </summary>
        public enum ICB_FILE_TYPE : int
        {
            ICB_FILE_TYPE_NOT_SPECIFIED = 0,
            ICB_FILE_TYPE_INDIRECT_ENTRY = 3,
            ICB_FILE_TYPE_DIRECTORY = 4,
            ICB_FILE_TYPE_SEQUENCE_BYTE = 5,
            ICB_FILE_TYPE_METADATA_FILE = 250, // UDF 2.50 spec
            ICB_FILE_TYPE_METADATA_MIR_FILE = 251,
            ICB_FILE_TYPE_METADATA_BIT_MAP = 252,
        }

        /// <summary>
        /// Values of LogicalVolumeIntegrityDescriptor.integrityType.
        /// </summary>
        public enum INTEGRITY_TYPE : int
        {
            INTEGRITY_TYPE_OPEN = 0,
            INTEGRITY_TYPE_CLOSE = 1,
        }

        /// <summary>
        /// Values of PartitionDescriptor.accessType.
        /// </summary>
        public enum PARTITION_ACCESS_TYPE : int
        {
            PARTITION_ACCESS_TYPE_NOT_SPECIFIED = 0,
            PARTITION_ACCESS_TYPE_READONLY = 1,
            PARTITION_ACCESS_TYPE_WRITEONCE = 2,
            PARTITION_ACCESS_TYPE_REWRITABLE = 3,
            PARTITION_ACCESS_TYPE_OVERWRITABLE = 4,
        }

        /// <summary>
        /// Six bytes in total, the same size as long_ad.implementationUse, so this layout can be
        /// overlaid on that field.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ADImpUse
        {
            public UInt16 Flags;
            public UInt32 uniqueID;
        }

        /// <summary>
        /// 24-byte header. It is followed directly by lenAllocationDescriptors bytes of further
        /// short_ad or long_ad records that continue a file's extent list.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct AllocationExtentDescriptor
        {
            public DescriptorTag tag;                         // descriptor tag = TAG_IDENTIFIER_ALLOC_EXTENT_DESC = 258 = 0x0102
            public UInt32 previousAllocationExtentLocation;
            public UInt32 lenAllocationDescriptors;
        }

        /// <summary>
        /// Adds up to 16 + 8 + 8 + 480 = 512 bytes, which is smaller than one sector.
        /// mainVolumeExtent and reserveVolumeExtent give the byte length and starting sector of two
        /// copies of the volume descriptor sequence.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct AnchorDescriptorPointer
        {
            public DescriptorTag tag;
            public extent_ad mainVolumeExtent;
            public extent_ad reserveVolumeExtent;

            /// <summary>
            /// Only the first reserved byte has a name. The nested struct's Size gives the full
            /// inline width, and any other byte can only be reached by pointer from
            /// FixedElementField's address. The same pattern is used for every fixed byte run
            /// below.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, Size = 480)]
            [UnsafeValueType()]
            public struct ReservedArea
            {
                public byte FixedElementField;
            }

            public ReservedArea reserved;
        }

        /// <summary>
        /// 64 bytes: a type byte followed by 63 bytes of character set information.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct Charspec
        {
            /// <summary>
            /// When this holds 0, characterSetInfo is expected to start with OSTA_CHARSET_CS0, with
            /// the rest of the 63 bytes padded.
            /// </summary>
            public Byte characterSetType;

            [StructLayout(LayoutKind.Sequential, Size = 63)]
            [UnsafeValueType()]
            public struct CharacterSetInfoBytes
            {
                public byte FixedElementField;
            }

            public CharacterSetInfoBytes characterSetInfo;
        }

        /// <summary>
        /// 16 bytes with no padding because of Pack = 1. Every tagged descriptor starts with this,
        /// so its fields sit at offsets 0 to 15 of the descriptor.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct DescriptorTag
        {
            public UInt16 tagIdentifier;                  // TAG_IDENTIFIER_FILE_SET_DESC = 256
            public UInt16 descriptorVersion;              // /< UDF 2.01 Spec: UDF version 1.02:2, 1.50:3, 2.0:4, 2.01: 4, 2.50: 4, 
            /// <summary>
            /// The low byte of the sum of tag bytes 0 to 3 and 5 to 15, leaving out this byte at
            /// offset 4. If the sum of those fifteen bytes is 0x1F3, this holds 0xF3.
            /// </summary>
            public Byte tagChecksum;                      // /< calc according UDF 2.01 Spec
            public Byte reserved;                         // /< Fixed = 0
            public UInt16 tagSerialNumber;                // /< if RAM is corrupted, and also the CRC is wrong, but this can be related to little corruption 
            /// <summary>
            /// The CRC covers descriptorCRCLength bytes starting at offset 16, just after the tag.
            /// That is why the tag's own bytes are checked by tagChecksum instead.
            /// </summary>
            public UInt16 descriptorCRC;                  // /< calc according UDF 2.01 Spec
            public UInt16 descriptorCRCLength;            // /< length of the region calculated, not len of descriptor
            /// <summary>
            /// The sector this descriptor claims to be recorded at. If it differs from the sector
            /// the bytes were actually read from, the descriptor is stale or misplaced.
            /// </summary>
            public UInt32 tagLocation;                    // /< location on disc or partition or reserved, useful if the RAM is corrupted
        }

        /// <summary>
        /// 32 bytes: one flags byte, 23 identifier bytes and 8 suffix bytes. Fields such as
        /// domainIdentifier and implementationIdentifier hold this.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct EntityID
        {
            public Byte flags;

            [StructLayout(LayoutKind.Sequential, Size = 23)]
            [UnsafeValueType()]
            public struct IdentifierBytes
            {
                public byte FixedElementField;
            }

            public IdentifierBytes identifier;

            [StructLayout(LayoutKind.Sequential, Size = 8)]
            [UnsafeValueType()]
            public struct IdentifierSuffixBytes
            {
                public byte FixedElementField;
            }

            public IdentifierSuffixBytes identifierSuffix;
        }

        /// <summary>
        /// 12-byte header common to every extended attribute. attributeLength covers the whole
        /// attribute including this header, so adding it to the current offset reaches the next
        /// attribute.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ExtendedAttributeGeneric
        {
            public UInt32 attributeType;
            public Byte attributeSubtype;

            [StructLayout(LayoutKind.Sequential, Size = 3)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
            public UInt32 attributeLength;
        }

        /// <summary>
        /// Placed at the start of a file's extended attribute space. The two location fields are
        /// byte offsets into that space where the implementation and application attributes begin.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ExtendedAttributeHeaderDescriptor
        {
            public DescriptorTag tag;                                  // descriptor tag = TAG_IDENTIFIER_EXTENDED_ATTR_HEADER = 262 = 0x0106
            public UInt32 implementationAttributesLocation;
            public UInt32 applicationAttributesLocation;
        }

        /// <summary>
        /// 56 bytes: the 48-byte implementation-use header followed by headerChecksum, two single
        /// bytes and 4 protection bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ExtendedAttributeImplementationUseDVDCopyright
        {
            public UInt32 attributeType;
            public Byte attributeSubtype;

            [StructLayout(LayoutKind.Sequential, Size = 3)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
            public UInt32 attributeLength;
            public UInt32 implementationUseLength;
            public EntityID implementationIdentifier;
            public UInt16 headerChecksum;
            public Byte cgmsInformation;
            public Byte dataSrtuctureType;

            [StructLayout(LayoutKind.Sequential, Size = 4)]
            [UnsafeValueType()]
            public struct ProtectionSystemInfoBytes
            {
                public byte FixedElementField;
            }

            public ProtectionSystemInfoBytes protectionSystemInformation;
        }

        /// <summary>
        /// 52 bytes: the 48-byte implementation-use header followed by headerChecksum and
        /// freeEASpace.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ExtendedAttributeImplementationUseFreeSpace
        {
            public UInt32 attributeType;
            public Byte attributeSubtype;

            [StructLayout(LayoutKind.Sequential, Size = 3)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
            public UInt32 attributeLength;
            public UInt32 implementationUseLength;
            public EntityID implementationIdentifier;
            public UInt16 headerChecksum;
            public UInt16 freeEASpace;
        }

        /// <summary>
        /// 48 bytes: the 12-byte generic header, implementationUseLength and a 32-byte EntityID.
        /// implementationIdentifier tells which specific layout to read the rest as.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ExtendedAttributeImplementationUseGeneric
        {
            public UInt32 attributeType;
            public Byte attributeSubtype;

            [StructLayout(LayoutKind.Sequential, Size = 3)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
            public UInt32 attributeLength;
            public UInt32 implementationUseLength;
            public EntityID implementationIdentifier;
        }

        /// <summary>
        /// Fixed part is 216 bytes. Extended attributes start at offset 216 and run for
        /// lenExtendedAttributes bytes, and allocation descriptors follow them. Compared with
        /// FileEntry it adds objectSize, creationTime, a reserved word and streamDirectoryICB, so
        /// everything after informationLength is shifted.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ExtendedFileEntry
        {
            public DescriptorTag tag;                                  // TAG_IDENTIFIER_EXTENDED_FILE_ENTRY = 266 = 0x010A
            public ICBTag icbTag;
            public UInt32 uid;
            public UInt32 gid;
            public UInt32 permissions;
            public UInt16 fileLinkCount;
            public Byte recordFormat;
            public Byte recordDisplayAttributes;
            public UInt32 recordLength;
            /// <summary>
            /// File length in bytes, as opposed to logicalBlocksRecorded, which counts blocks
            /// actually allocated and can be smaller for sparse or embedded data.
            /// </summary>
            public UInt64 informationLength;
            public UInt64 objectSize;
            public UInt64 logicalBlocksRecorded;
            public Timestamp accessTime;
            public Timestamp modificationTime;
            public Timestamp creationTime;
            public Timestamp attributeTime;
            public UInt32 checkpoint;
            public UInt32 reserved;
            public long_ad extendedAttributeICB;
            public long_ad streamDirectoryICB;
            public EntityID implementationIdentifier;
            public UInt64 uniqueID;
            public UInt32 lenExtendedAttributes;
            /// <summary>
            /// Byte length of the allocation descriptor run after the extended attributes. At 16
            /// bytes per long_ad, a value of 32 holds two extents.
            /// </summary>
            public UInt32 lenAllocationDescriptors;
        }

        /// <summary>
        /// Fixed part is 176 bytes. For example, with lenExtendedAttributes 0 and
        /// lenAllocationDescriptors 16, one long_ad or two short_ads occupy bytes 176 to 191. With
        /// ICB_FLAGS_EMBEDDED_ALLOC_DESC, those bytes are the file data itself.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct FileEntry
        {
            public DescriptorTag tag;                                  // /< descriptor tag = TAG_IDENTIFIER_FILE_ENTRY = 261 = 0x0105
            public ICBTag icbTag;
            public UInt32 uid;
            public UInt32 gid;
            public UInt32 permissions;
            public UInt16 fileLinkCount;
            public Byte recordFormat;
            public Byte recordDisplayAttributes;
            public UInt32 recordLength;
            public UInt64 informationLength;
            public UInt64 logicalBlocksRecorded;
            public Timestamp accessTime;
            public Timestamp modificationTime;
            public Timestamp attributeTime;
            public UInt32 checkpoint;
            public long_ad extendedAttributeICB;
            public EntityID implementationIdentifier;
            public UInt64 uniqueID;
            public UInt32 lenExtendedAttributes;
            public UInt32 lenAllocationDescriptors;
        }

        /// <summary>
        /// Fixed part is 38 bytes. It is followed by lenImplementationUse bytes and then
        /// lenFileIdentifier name bytes, and the record is padded up to a multiple of 4. For
        /// example, 38 + 0 + 9 = 47 is padded to 48, so the next entry in the directory starts 48
        /// bytes later.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct FileIdentifierDescriptor
        {
            public DescriptorTag tag;                                   // descriptor tag = TAG_IDENTIFIER_FILE_IDENTI_DESC = 257 = 0x0101
            public UInt16 fileVersionNumber;
            public Byte fileCharacteristics;
            /// <summary>
            /// Byte count of the name, including its compression lead byte. 0 occurs on parent
            /// entries, which have no name.
            /// </summary>
            public Byte lenFileIdentifier;
            /// <summary>
            /// Points to the File Entry or Extended File Entry of the object this name refers to.
            /// </summary>
            public long_ad ICB;
            public UInt16 lenImplementationUse;
        }

        /// <summary>
        /// Adds up to exactly 512 bytes. The logical volume descriptor's logicalVolumeContentsUse
        /// points here.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct FileSetDescriptor
        {
            public DescriptorTag tag;                                  // descriptor Tag = TAG_IDENTIFIER_FILE_SET_DESC = 256 = 0x0100
            public Timestamp recordingDateTime;
            public UInt16 interchangeLevel;
            public UInt16 maxInterchangeLevel;
            public UInt32 characterSetList;
            public UInt32 maxCharacterSetList;
            public UInt32 fileSetNumber;
            public UInt32 fileSetDescriptorNumber;
            public Charspec logicalVolumeIdentifierCharacterSet;

            [StructLayout(LayoutKind.Sequential, Size = 128)]
            [UnsafeValueType()]
            public struct LogicalVolumeIdentifierBytes
            {
                public byte FixedElementField;
            }

            public LogicalVolumeIdentifierBytes logicalVolumeIdentifier;
            public Charspec fileSetCharacterSet;

            [StructLayout(LayoutKind.Sequential, Size = 32)]
            [UnsafeValueType()]
            public struct FileSetIdentifierBytes
            {
                public byte FixedElementField;
            }

            public FileSetIdentifierBytes fileSetIdentifier;

            [StructLayout(LayoutKind.Sequential, Size = 32)]
            [UnsafeValueType()]
            public struct CopyrightFileIdentifierBytes
            {
                public byte FixedElementField;
            }

            public CopyrightFileIdentifierBytes copyrightFileIdentifier;

            [StructLayout(LayoutKind.Sequential, Size = 32)]
            [UnsafeValueType()]
            public struct AbstractFileIdentifierBytes
            {
                public byte FixedElementField;
            }

            public AbstractFileIdentifierBytes abstractFileIdentifier;
            /// <summary>
            /// Entry point of the directory tree; its long_ad locates the root directory's file
            /// entry.
            /// </summary>
            public long_ad rootDirectoryICB;
            public EntityID domainIdentifier;
            /// <summary>
            /// When its length is nonzero, it points to a further extent in which more file set
            /// descriptors continue.
            /// </summary>
            public long_ad nextExtent;
            public long_ad systemStreamDirectoryICB;

            [StructLayout(LayoutKind.Sequential, Size = 32)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
        }

        /// <summary>
        /// 16 + 20 + 2012 = 2048 bytes, one full sector. Both FileEntry and ExtendedFileEntry start
        /// with tag and icbTag at the same offsets, so this overlay lets tagIdentifier and
        /// icbTag.fileType be read before choosing either layout.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct GenericFileEntry
        {
            public DescriptorTag tag;
            public ICBTag icbTag;

            [StructLayout(LayoutKind.Sequential, Size = 2012)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
        }

        /// <summary>
        /// 16 + 4 + 2028 = 2048 bytes. The primary, implementation-use, partition, logical volume
        /// and unallocated space descriptors all keep volumeDescriptorSequenceNumber at offset 16,
        /// so this overlay can read it from any of them.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct GenericVolumeDescriptor
        {
            public DescriptorTag tag;

            public UInt32 volumeDescriptorSequenceNumber;

            [StructLayout(LayoutKind.Sequential, Size = 2028)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
        }

        /// <summary>
        /// 20 bytes, found at offset 16 of every file entry form.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ICBTag
        {
            public UInt32 priorRecordedNumDirectEntries;
            public UInt16 strategyType;

            [StructLayout(LayoutKind.Sequential, Size = 2)]
            [UnsafeValueType()]
            public struct StrategyParameterBytes
            {
                public byte FixedElementField;
            }

            public StrategyParameterBytes strategyParameter;
            public UInt16 maxNumEntries;
            public Byte reserved;
            /// <summary>
            /// Byte 11 of this struct, or byte 27 of the whole entry; it holds an ICB_FILE_TYPE
            /// value.
            /// </summary>
            public Byte fileType;
            public lb_addr parentICBLocation;
            /// <summary>
            /// The low three bits select the allocation descriptor form through
            /// ICB_FLAGS_AD_TYPE_MASK, and the higher bits are independent flags.
            /// </summary>
            public UInt16 flags;
        }

        /// <summary>
        /// 16 + 4 + 32 + 460 = 512 bytes, because LVInformation fills the rest of the descriptor.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct ImplementationUseVolumeDescriptor
        {
            public DescriptorTag tag;                                               // descriptor tag = TAG_IDENTIFIER_IMPLE_USE_DESC = 4 = 0x0004
            public UInt32 volumeDescriptorSequenceNumber;
            public EntityID implementationIdentifier;
            public LVInformation implementationUse;
        }

        /// <summary>
        /// Fixed part is 440 bytes. The partition map table follows at offset 440.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct LogicalVolumeDescriptor
        {
            public DescriptorTag tag;                                               // descriptor tag = TAG_IDENTIFIER_LOGIC_VOL_DESC = 6 = 0x0006
            public UInt32 volumeDescriptorSequenceNumber;
            public Charspec descriptorCharacterSet;

            [StructLayout(LayoutKind.Sequential, Size = 128)]
            [UnsafeValueType()]
            public struct LogicalVolumeIdentifierBytes
            {
                public byte FixedElementField;
            }

            public LogicalVolumeIdentifierBytes logicalVolumeIdentifier;
            public UInt32 logicalBlockSize;
            public EntityID domainIdentifier;
            public long_ad logicalVolumeContentsUse;            // pomter to file set decriptor
            /// <summary>
            /// Total bytes of the partition map table that follows.
            /// </summary>
            public UInt32 mapTableLength;
            /// <summary>
            /// Number of maps in that table. The maps vary in length, so they have to be walked one
            /// after another using each map's partitionMapLength, not indexed directly.
            /// </summary>
            public UInt32 numPartitionMaps;
            public EntityID implementationIdentifier;

            [StructLayout(LayoutKind.Sequential, Size = 128)]
            [UnsafeValueType()]
            public struct ImplementationUseBytes
            {
                public byte FixedElementField;
            }

            public ImplementationUseBytes implementationUse;
            public extent_ad integritySequenceExtent;
        }

        /// <summary>
        /// 8 + 24 = 32 bytes, matching the 32-byte logicalVolumeContentsUse field of
        /// LogicalVolumeIntegrityDescriptor. uniqueID records the next unique ID to assign.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct LogicalVolumeHeaderDescriptor
        {
            public UInt64 uniqueID;

            [StructLayout(LayoutKind.Sequential, Size = 24)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
        }

        /// <summary>
        /// Fixed part is 80 bytes. It is followed by numPartitions UInt32 free-space counts, then
        /// numPartitions UInt32 size counts, and then lenImplementationUse bytes. With
        /// numPartitions 1, implementation use begins at 80 + 4 + 4 = 88.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct LogicalVolumeIntegrityDescriptor
        {
            public DescriptorTag tag;                                    // descriptor tag = TAG_IDENTIFIER_LOGIC_VOL_INTI_DESC = 9 = 0x0009
            public Timestamp recordingDateTime;
            public UInt32 integrityType;
            /// <summary>
            /// When nonzero, continues the integrity sequence at another extent, so the latest
            /// integrity state may be further along.
            /// </summary>
            public extent_ad nextIntegrityExtent;

            [StructLayout(LayoutKind.Sequential, Size = 32)]
            [UnsafeValueType()]
            public struct LogicalVolumeContentsUseBytes
            {
                public byte FixedElementField;
            }

            public LogicalVolumeContentsUseBytes logicalVolumeContentsUse;
            public UInt32 numPartitions;
            public UInt32 lenImplementationUse;
        }

        /// <summary>
        /// 46 bytes, read at the start of the integrity descriptor's implementation-use area. It
        /// carries file and directory counts and the UDF revision range as 16-bit values.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct LogicalVolumeIntegrityImplementationUse
        {
            public EntityID implementationIdentifier;
            public UInt32 numFiles;
            public UInt32 numDirs;
            public UInt16 minUDFReadRevision;
            public UInt16 minUDFWriteRevision;
            public UInt16 maxUDFWriteRevision;
        }

        /// <summary>
        /// 64 + 128 + 3 × 36 + 32 + 128 = 460 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct LVInformation
        {
            public Charspec LVICharset;

            [StructLayout(LayoutKind.Sequential, Size = 128)]
            [UnsafeValueType()]
            public struct LogicalVolumeIdentifierBytes
            {
                public byte FixedElementField;
            }

            public LogicalVolumeIdentifierBytes LogicalVolumeIdentifier;

            [StructLayout(LayoutKind.Sequential, Size = 36)]
            [UnsafeValueType()]
            public struct LVInfo1Bytes
            {
                public byte FixedElementField;
            }

            public LVInfo1Bytes LVInfo1;

            [StructLayout(LayoutKind.Sequential, Size = 36)]
            [UnsafeValueType()]
            public struct LVInfo2Bytes
            {
                public byte FixedElementField;
            }

            public LVInfo2Bytes LVInfo2;

            [StructLayout(LayoutKind.Sequential, Size = 36)]
            [UnsafeValueType()]
            public struct LVInfo3Bytes
            {
                public byte FixedElementField;
            }

            public LVInfo3Bytes LVInfo3;
            public EntityID ImplementionID;

            [StructLayout(LayoutKind.Sequential, Size = 128)]
            [UnsafeValueType()]
            public struct ImplementationUseBytes
            {
                public byte FixedElementField;
            }

            public ImplementationUseBytes ImplementationUse;
        }

        /// <summary>
        /// Adds up to exactly 512 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct PartitionDescriptor
        {
            public DescriptorTag tag;                                               // descriptor tag = TAG_IDENTIFIER_PARTITION_DESC = 5 = 0x0005
            public UInt32 volumeDescriptorSequenceNumber;
            public UInt16 partitionFlag;                                            // Partition Flag Allocated bit (bit 0 
            public UInt16 partitionNumber;
            public EntityID partitionContents;

            [StructLayout(LayoutKind.Sequential, Size = 128)]
            [UnsafeValueType()]
            public struct PartitionContentsUseBytes
            {
                public byte FixedElementField;
            }

            public PartitionContentsUseBytes partitionContentsUse;
            public UInt32 accessType;
            /// <summary>
            /// First sector of the partition. With 2048-byte logical blocks, block n of the
            /// partition is at sector start + n; for example, start 272 and block 5 give sector
            /// 277, or byte 277 &lt;&lt; 11.
            /// </summary>
            public UInt32 partitionStartingLocation;
            /// <summary>
            /// Length of the partition in sectors, which is the upper bound for logical block
            /// numbers inside it.
            /// </summary>
            public UInt32 partitionLength;
            public EntityID implementationIdentifier;

            [StructLayout(LayoutKind.Sequential, Size = 128)]
            [UnsafeValueType()]
            public struct ImplementationUseBytes
            {
                public byte FixedElementField;
            }

            public ImplementationUseBytes implementationUse;

            [StructLayout(LayoutKind.Sequential, Size = 156)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
        }

        /// <summary>
        /// Two-byte header shared by every partition map. Read it first, then skip ahead by
        /// partitionMapLength to reach the next map.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct PartitionMapGeneric
        {
            public Byte partitionMapType;                                           // Partition map to be defined PARTITION_MAP_TYPE_ONE or PARTITION_MAP_TYPE_TWO
            public Byte partitionMapLength;
        }

        /// <summary>
        /// 64 bytes. Its first 40 bytes line up with PartitionMapType2Generic, so a map first read
        /// through that layout can be reinterpreted as this once partitionTypeIdentifier is known.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct PartitionMapMetadata
        {
            public Byte partitionMapType;
            public Byte partitionMapLength;

            [StructLayout(LayoutKind.Sequential, Size = 2)]
            [UnsafeValueType()]
            public struct Reserved1Bytes
            {
                public byte FixedElementField;
            }

            public Reserved1Bytes reserved1;
            public EntityID partitionTypeIdentifier;
            public UInt16 volumeSequenceNumber;
            public UInt16 partitionNumber;
            /// <summary>
            /// Logical block numbers, within the partition given by partitionNumber, of the file
            /// entries for the metadata file, its mirror and its bitmap.
            /// </summary>
            public UInt32 metadataFileLocation;
            public UInt32 metadataMirrorLocation;
            public UInt32 metadataBitmapLocation;
            public UInt32 allocationUnitSize;
            public UInt16 allignmentUnitSize;
            public Byte flags;

            [StructLayout(LayoutKind.Sequential, Size = 5)]
            [UnsafeValueType()]
            public struct Reserved2Bytes
            {
                public byte FixedElementField;
            }

            public Reserved2Bytes reserved2;
        }

        /// <summary>
        /// 6 bytes; partitionMapLength is expected to be 6.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct PartitionMapType1
        {
            public Byte partitionMapType;                                           // Partition map is defined PARTITION_MAP_TYPE_ONE
            public Byte partitionMapLength;
            public UInt16 volumeSequenceNumber;
            public UInt16 partitionNumber;
        }

        /// <summary>
        /// 64 bytes; partitionMapLength is expected to be 64.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct PartitionMapType2Generic
        {
            public Byte partitionMapType;                                           // Partition map is defined PARTITION_MAP_TYPE_TWO
            public Byte partitionMapLength;

            [StructLayout(LayoutKind.Sequential, Size = 2)]
            [UnsafeValueType()]
            public struct Reserved1Bytes
            {
                public byte FixedElementField;
            }

            public Reserved1Bytes reserved1;
            public EntityID partitionTypeIdentifier;
            public UInt16 volumeSequenceNumber;
            public UInt16 partitionNumber;

            [StructLayout(LayoutKind.Sequential, Size = 24)]
            [UnsafeValueType()]
            public struct Reserved2Bytes
            {
                public byte FixedElementField;
            }

            public Reserved2Bytes reserved2;
        }

        /// <summary>
        /// Adds up to exactly 512 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct PrimaryVolumeDescriptor
        {
            public DescriptorTag tag;                                    // descriptor Tag = TAG_IDENTIFIER_PRIMARY_VOL_DESC = 1 = 0x0001
            public UInt32 volumeDescriptorSequenceNumber;
            public UInt32 primaryVolumeDescriptorNumber;

            [StructLayout(LayoutKind.Sequential, Size = 32)]
            [UnsafeValueType()]
            public struct VolumeIdentifierBytes
            {
                public byte FixedElementField;
            }

            public VolumeIdentifierBytes volumeIdentifier;
            public UInt16 volumeSequenceNumber;
            public UInt16 maxVolumeSequenceNumber;
            public UInt16 interchangeLevel;
            public UInt16 maxInterchangeLevel;
            public UInt32 characterSetList;
            public UInt32 maxCharacterSetList;

            [StructLayout(LayoutKind.Sequential, Size = 128)]
            [UnsafeValueType()]
            public struct VolumeSetIdentifierBytes
            {
                public byte FixedElementField;
            }

            public VolumeSetIdentifierBytes volumeSetIdentifier;
            public Charspec descriptorCharacterSet;
            public Charspec explanatoryCharacterSet;
            public extent_ad volumeAbstract;
            public extent_ad volumeCoptwriteNotice;
            public EntityID applicationIdentifier;
            public Timestamp recordingDateTime;
            public EntityID implementationIdentifier;

            [StructLayout(LayoutKind.Sequential, Size = 64)]
            [UnsafeValueType()]
            public struct ImplementationUseBytes
            {
                public byte FixedElementField;
            }

            public ImplementationUseBytes implementationUse;
            public UInt32 predecessorVolumeDescriptorSequenceLocation;
            public UInt16 flags;

            [StructLayout(LayoutKind.Sequential, Size = 22)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
        }

        /// <summary>
        /// 16 + 496 = 512 bytes. It marks the end of a volume descriptor sequence and carries only
        /// a tag.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct TerminatingDescriptor
        {
            public DescriptorTag tag;                               // descriptor tag = TAG_INDENTIFIER_TERMI_DESC = 8 = 0x0008

            [StructLayout(LayoutKind.Sequential, Size = 496)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
        }

        /// <summary>
        /// 12 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct Timestamp
        {
            /// <summary>
            /// The upper 4 bits give the timestamp type, and the lower 12 bits a signed offset from
            /// UTC in minutes.
            /// </summary>
            public UInt16 TypeAndTimezone;
            public UInt16 Year;
            public Byte Month;
            public Byte Day;
            public Byte Hour;
            public Byte Minute;
            public Byte Second;
            public Byte Centiseconds;
            public Byte HundredsofMicroseconds;
            public Byte Microseconds;
        }

        /// <summary>
        /// 24-byte header. It is followed by numAllocationDescriptors extent_ad records of 8 bytes
        /// each.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct UnallocatedSpaceDescriptor
        {
            public DescriptorTag tag;                                        // descriptor tag = TAG_IDENTIFIER_UNALLOC_SPACE_DESC = 7 = 0x0007
            public UInt32 volumeDescriptorSequenceNumber;
            public UInt32 numAllocationDescriptors;
        }

        /// <summary>
        /// 1 + 5 + 1 + 2041 = 2048 bytes, one whole sector. This record has no DescriptorTag, so it
        /// is identified only by standardIdentifier.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct VolumeStructureDescriptor
        {
            public Byte structureType;

            [StructLayout(LayoutKind.Sequential, Size = 5)]
            [UnsafeValueType()]
            public struct StandardIdentifierBytes
            {
                public byte FixedElementField;
            }

            /// <summary>
            /// Compared with UDF_BEA_ID, UDF_NSR_ID_1, UDF_NSR_ID_2 or UDF_TEA_ID.
            /// </summary>
            public StandardIdentifierBytes standardIdentifier;
            public Byte structureVersion;

            [StructLayout(LayoutKind.Sequential, Size = 2041)]
            [UnsafeValueType()]
            public struct ReservedBytes
            {
                public byte FixedElementField;
            }

            public ReservedBytes reserved;
        }

        /// <summary>
        /// 8 bytes. The length is in bytes and the location is an absolute sector number, not one
        /// relative to a partition.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct extent_ad
        {
            public UInt32 length;
            public UInt32 location;
        }

        /// <summary>
        /// 6 bytes. logicalBlockNumber counts from the start of the partition selected by
        /// partitionReferenceNumber, which is an index into the logical volume's partition maps.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct lb_addr
        {
            public UInt32 logicalBlockNumber;
            public UInt16 partitionReferenceNumber;
        }

        /// <summary>
        /// 16 bytes: length, a 6-byte lb_addr and 6 bytes of implementation use.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct long_ad
        {
            /// <summary>
            /// The upper two bits are the extent type and the lower 30 bits the byte length. For
            /// example, 0x40000800 &amp; 0x3FFFFFFF gives 2048 bytes, with type 1 in the upper
            /// bits.
            /// </summary>
            public UInt32 extentLength;
            public lb_addr extentLocation;

            [StructLayout(LayoutKind.Sequential, Size = 6)]
            [UnsafeValueType()]
            public struct ImplementationUseBytes
            {
                public byte FixedElementField;
            }

            /// <summary>
            /// Six bytes, the same size as ADImpUse.
            /// </summary>
            public ImplementationUseBytes implementationUse;
        }

        /// <summary>
        /// 8 bytes. Unlike long_ad it has no partition reference, so extentPosition is taken within
        /// the partition of the entry that holds it.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public unsafe struct short_ad
        {
            /// <summary>
            /// Block number relative to that partition, not an absolute sector number.
            /// </summary>
            public UInt32 extentLength;
            public UInt32 extentPosition;
        }
    }
}
