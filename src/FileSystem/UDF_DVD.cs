using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using DVD_Protection;

namespace FileSystem
{
    /// <summary>
    /// UDF_DVD's state and its reading of a UDF volume (ECMA-167 / OSTA UDF): volume recognition,
    /// anchor, volume descriptors, file set and the directory tree. Sector numbers kept in the
    /// nodes are relative to the image, which starts ISOStart sectors into the stream.
    /// </summary>
    partial class UDF_DVD : UDF
    {
        /// <summary>
        /// Sectors moved per read or write: 32 sectors of 2048 bytes, 64 KiB.
        /// </summary>
        internal const UInt64 UDF_ALLOCATION_BASIC = 32;

        internal Stream myInStream;
        internal Stream myOutStream;
        internal Form1 myForm;
        internal List<String> LogList = new List<String>();
        internal List<UDF_NODE> directories = new List<UDF_NODE>();
        internal List<UDF_NODE> files = new List<UDF_NODE>();
        internal ISO9660_DVD iso;
        internal UDF_DVD target;

        internal UInt16 mySrcVersion;
        internal List<UDF_ALLOCATION> metadataAllocations = new List<UDF_ALLOCATION>();
        internal long mySize;
        internal long targetSize;
        internal UInt64 lenHeader;
        internal int HeaderType;
        internal int ISOHeaderType;
        internal UInt64 ISOStart;
        internal String myVolumeID = "";
        internal UInt64 lenProcessedFileData;
        internal UInt64 lenFiledataNew;
        internal List<BAD_AREA> BadAreaList = new List<BAD_AREA>();
        internal List<IFO_V> IFO_DATA_V = new List<IFO_V>();
        internal List<VOBU_V> VOBU_NAV_V = new List<VOBU_V>();

        internal UInt64 ProtectVTSExtent;
        internal UInt64 ProtectVTSReserve;
        internal UInt64 ProtectVTSOriginal;
        internal List<UDF_NODE> ProtectVTS = new List<UDF_NODE>();
        internal bool SwapProtectVTS;
        internal List<SWAP_PAIR> SwapVTSList = new List<SWAP_PAIR>();
        internal int MaxVTSAttributeNo = 99;
        internal UInt64 currUniqueID = 16;
        internal bool isDVDVIDEO;
        internal Byte mySysCoding;

        internal int idxMetadataPartition = -1;
        internal int idxPhyPartition;
        internal UInt64 locRootICB;
        internal int ISONumVTS;
        internal int ISONumMenuFile;

        // Start sector of the partition each partition map refers to, by map index, and the main
        // volume descriptor sequence and file set descriptor found on the way.
        internal List<UInt64> partitionStarts = new List<UInt64>();
        internal UDF.extent_ad mainVDS;
        internal UDF.long_ad locFSD;

        internal List<String> BadFileList = new List<String>();
        internal List<String> ReadErrorFileList = new List<String>();

        internal void log(String format, object[] args)
        {
            LogList.Add(DateTime.Now.ToString("HH:mm:ss ") + (args.Length == 0 ? format : String.Format(format, args)));
        }

        internal void log(String message)
        {
            log(message, new object[] { });
        }

        void output(FileStream f, String format, object[] args)
        {
            if (f == null)
                return;
            byte[] bytes = Encoding.UTF8.GetBytes((args.Length == 0 ? format : String.Format(format, args)) + "\r\n");
            f.Write(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Notes a file whose data could not be read: source files in the bad file list, target
        /// files in the read error list, each name once.
        /// </summary>
        internal void logReadErrorFile(String name, bool isTarget)
        {
            List<String> list = isTarget ? ReadErrorFileList : BadFileList;
            if (!list.Contains(name))
                list.Add(name);
        }

        /// <summary>
        /// Reads count bytes from image sector lsn. A read past the end of the stream fails
        /// without asking the stream.
        /// </summary>
        internal bool readSector(UInt64 lsn, byte[] buf, int count)
        {
            long pos = (long)((lsn + ISOStart) * UDF_SEC_SIZE);
            if (pos + count > myInStream.Length)
                return false;
            myInStream.Position = pos;
            return myForm.Read_Stream(myInStream, buf, 0, count);
        }

        /// <summary>
        /// Image sector of block lbn of the partition that map idxPartition names. Blocks of the
        /// metadata partition are found through the extents of the metadata file.
        /// </summary>
        internal UInt64 getLSN(int idxPartition, UInt64 lbn)
        {
            if (idxPartition == idxMetadataPartition && metadataAllocations.Count > 0)
            {
                foreach (UDF_ALLOCATION a in metadataAllocations)
                {
                    if (lbn < a.lenSec)
                        return a.start + lbn;
                    lbn -= a.lenSec;
                }
            }
            return partitionStarts[idxPartition] + lbn;
        }

        // From UDF 2.50 on, file entries sit in the metadata partition.
        int icbPartition()
        {
            return mySrcVersion >= 0x250 && idxMetadataPartition >= 0 ? idxMetadataPartition : idxPhyPartition;
        }

        static unsafe String getIdentifier(byte* p, int len)
        {
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < len && p[i] != 0; i++)
                sb.Append((char)p[i]);
            return sb.ToString();
        }

        /// <summary>
        /// Decodes an OSTA CS0 name: a compression byte (8 or 16) and then one or two bytes a
        /// character, high byte first.
        /// </summary>
        internal static String decodeCS0(byte[] buf, int offset, int len, out Byte encoding)
        {
            encoding = len > 0 ? buf[offset] : OSTA_COMPRESS_ALGO_8_BITS;
            StringBuilder sb = new StringBuilder();
            if (encoding == OSTA_COMPRESS_ALGO_16_BITS)
            {
                for (int i = 1; i + 1 < len; i += 2)
                    sb.Append((char)((buf[offset + i] << 8) | buf[offset + i + 1]));
            }
            else
            {
                for (int i = 1; i < len; i++)
                    sb.Append((char)buf[offset + i]);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Looks for the volume recognition sequence at sector 16 of the stream, or behind a header
        /// of whole 32-sector blocks, and sets ISOStart, ISOHeaderType (first byte of such a header)
        /// and mySrcVersion (0 without an NSR descriptor). Also clears what an earlier mount read.
        /// </summary>
        internal ErrorCode parseVRS()
        {
            directories.Clear();
            files.Clear();
            metadataAllocations.Clear();
            partitionStarts.Clear();
            idxMetadataPartition = -1;
            mySrcVersion = 0;
            ISOHeaderType = 0;
            byte[] buf = new byte[UDF_SEC_SIZE];
            for (ISOStart = 0; ISOStart <= UDF_ALLOCATION_BASIC * 8; ISOStart += UDF_ALLOCATION_BASIC)
            {
                if (!readSector(16, buf, (int)UDF_SEC_SIZE))
                    break;
                String id = Encoding.ASCII.GetString(buf, 1, 5);
                if (id != ISO9660.ISO_STD_ID && id != UDF_BEA_ID)
                    continue;
                for (UInt64 sec = 16; sec < 16 + 64; sec++)
                {
                    if (!readSector(sec, buf, (int)UDF_SEC_SIZE))
                        return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
                    id = Encoding.ASCII.GetString(buf, 1, 5);
                    if (id == UDF_NSR_ID_1)
                        mySrcVersion = 0x102;
                    else if (id == UDF_NSR_ID_2)
                        mySrcVersion = 0x250;
                    else if (id == UDF_TEA_ID || (id != UDF_BEA_ID && id != ISO9660.ISO_STD_ID && id != "BOOT2" && id != "CDW02"))
                        break;
                }
                if (ISOStart > 0)
                {
                    myInStream.Position = 0;
                    if (!myForm.Read_Stream(myInStream, buf, 0, (int)UDF_SEC_SIZE))
                        return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
                    ISOHeaderType = buf[0];
                }
                log("VRS at {0}, version {1:X}", new object[] { ISOStart, mySrcVersion });
                return ErrorCode.ERR_OK;
            }
            ISOStart = 0;
            log("no volume recognition sequence");
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Reads the anchor volume descriptor pointer at sector 256 for the main volume descriptor
        /// sequence.
        /// </summary>
        internal unsafe ErrorCode parseAP()
        {
            byte[] buf = new byte[UDF_SEC_SIZE];
            if (!readSector(UDF_ANCHOR_POINTER_LBA_1, buf, (int)UDF_SEC_SIZE))
                return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
            fixed (byte* p = buf)
            {
                AnchorDescriptorPointer* avdp = (AnchorDescriptorPointer*)p;
                if (avdp->tag.tagIdentifier != (UInt16)TAG_IDENTIFIER.TAG_IDENTIFIER_ANCHOR_POINTER)
                {
                    log("no anchor at {0}", new object[] { UDF_ANCHOR_POINTER_LBA_1 });
                    return ErrorCode.ERR_UDF_DVD_WRONG_TAG_ID;
                }
                mainVDS = avdp->mainVolumeExtent;
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Walks the main volume descriptor sequence up to its terminator: the volume name, the
        /// partitions and the logical volume with its partition maps and file set location. A
        /// metadata partition map (UDF 2.50) has its metadata file read into metadataAllocations.
        /// </summary>
        internal unsafe ErrorCode parseVDS()
        {
            byte[] buf = new byte[UDF_SEC_SIZE];
            Dictionary<UInt16, UInt64> partStart = new Dictionary<UInt16, UInt64>();
            List<UInt16> mapPartNo = new List<UInt16>();
            List<int> mapKind = new List<int>(); // 1 physical, 2 metadata
            List<UInt32> metadataFile = new List<UInt32>();
            UInt64 end = mainVDS.location + Math.Max(1u, mainVDS.length / (UInt32)UDF_SEC_SIZE);
            for (UInt64 sec = mainVDS.location; sec < end; sec++)
            {
                if (!readSector(sec, buf, (int)UDF_SEC_SIZE))
                    return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
                fixed (byte* p = buf)
                {
                    DescriptorTag* tag = (DescriptorTag*)p;
                    switch ((TAG_IDENTIFIER)tag->tagIdentifier)
                    {
                        case TAG_IDENTIFIER.TAG_IDENTIFIER_PRIMARY_VOL_DESC:
                            Byte enc;
                            myVolumeID = decodeCS0(buf, 24, buf[24 + 31], out enc);
                            break;
                        case TAG_IDENTIFIER.TAG_IDENTIFIER_PARTITION_DESC:
                            PartitionDescriptor* pd = (PartitionDescriptor*)p;
                            partStart[pd->partitionNumber] = pd->partitionStartingLocation;
                            break;
                        case TAG_IDENTIFIER.TAG_IDENTIFIER_LOGIC_VOL_DESC:
                            LogicalVolumeDescriptor* lvd = (LogicalVolumeDescriptor*)p;
                            locFSD = lvd->logicalVolumeContentsUse;
                            if (getIdentifier(&lvd->domainIdentifier.identifier.FixedElementField, 23) == "*OSTA UDF Compliant")
                            {
                                UInt16 rev = *(UInt16*)&lvd->domainIdentifier.identifierSuffix.FixedElementField;
                                if (rev != 0)
                                    mySrcVersion = rev;
                            }
                            byte* map = p + sizeof(LogicalVolumeDescriptor);
                            for (UInt32 i = 0; i < lvd->numPartitionMaps && map < p + UDF_SEC_SIZE; i++)
                            {
                                PartitionMapGeneric* gen = (PartitionMapGeneric*)map;
                                if (gen->partitionMapType == PARTITION_MAP_TYPE_ONE)
                                {
                                    mapKind.Add(1);
                                    mapPartNo.Add(((PartitionMapType1*)map)->partitionNumber);
                                    metadataFile.Add(0);
                                }
                                else if (gen->partitionMapType == PARTITION_MAP_TYPE_TWO)
                                {
                                    PartitionMapMetadata* meta = (PartitionMapMetadata*)map;
                                    String type = getIdentifier(&meta->partitionTypeIdentifier.identifier.FixedElementField, 23);
                                    if (type == "*UDF Metadata Partition")
                                        mapKind.Add(2);
                                    else if (type == "*UDF Sparable Partition")
                                        mapKind.Add(1);
                                    else
                                    {
                                        log("unsupported partition map {0}", new object[] { type });
                                        return ErrorCode.ERR_UDF_DVD_UNSUPPORTED_PARTITION_TYPE;
                                    }
                                    mapPartNo.Add(meta->partitionNumber);
                                    metadataFile.Add(meta->metadataFileLocation);
                                }
                                else
                                {
                                    return ErrorCode.ERR_UDF_DVD_UNSUPPORTED_PARTITION_TYPE;
                                }
                                map += gen->partitionMapLength;
                            }
                            break;
                        case TAG_IDENTIFIER.TAG_IDENTIFIER_TERMI_DESC:
                            sec = end;
                            break;
                        case TAG_IDENTIFIER.TAG_IDENTIFIER_VOL_DESC_POINTER:
                        case TAG_IDENTIFIER.TAG_IDENTIFIER_IMPLE_USE_DESC:
                        case TAG_IDENTIFIER.TAG_IDENTIFIER_UNALLOC_SPACE_DESC:
                        case TAG_IDENTIFIER.TAG_IDENTIFIER_LOGIC_VOL_INTI_DESC:
                            break;
                        default:
                            log("wrong tag {0} at {1}", new object[] { tag->tagIdentifier, sec });
                            return ErrorCode.ERR_UDF_DVD_WRONG_TAG_ID;
                    }
                }
            }
            if (mapKind.Count == 0)
                return ErrorCode.ERR_UDF_DVD_UNSUPPORTED_PARTITION_TYPE;
            idxPhyPartition = mapKind.IndexOf(1);
            for (int i = 0; i < mapKind.Count; i++)
            {
                if (!partStart.ContainsKey(mapPartNo[i]))
                    return ErrorCode.ERR_UDF_DVD_UNSUPPORTED_PARTITION_TYPE;
                partitionStarts.Add(partStart[mapPartNo[i]]);
            }
            if (idxPhyPartition < 0)
                return ErrorCode.ERR_UDF_DVD_UNSUPPORTED_PARTITION_TYPE;
            idxMetadataPartition = mapKind.IndexOf(2);
            if (idxMetadataPartition >= 0)
            {
                // The metadata file lies in the physical partition under the metadata map.
                UDF_NODE metadata = new UDF_NODE();
                int idxUnder = mapPartNo.FindIndex(n => n == mapPartNo[idxMetadataPartition]);
                ErrorCode ret = parseICB(idxUnder, metadataFile[idxMetadataPartition], metadataAllocations, metadata);
                if (ret != ErrorCode.ERR_OK)
                    return ret;
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Reads the file set descriptor the logical volume names, for the root directory's ICB.
        /// </summary>
        internal unsafe ErrorCode parseFSD()
        {
            byte[] buf = new byte[UDF_SEC_SIZE];
            if (!readSector(getLSN(locFSD.extentLocation.partitionReferenceNumber, locFSD.extentLocation.logicalBlockNumber), buf, (int)UDF_SEC_SIZE))
                return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
            fixed (byte* p = buf)
            {
                FileSetDescriptor* fsd = (FileSetDescriptor*)p;
                if (fsd->tag.tagIdentifier != (UInt16)TAG_IDENTIFIER.TAG_IDENTIFIER_FILE_SET_DESC)
                    return ErrorCode.ERR_UDF_DVD_WRONG_TAG_ID;
                locRootICB = fsd->rootDirectoryICB.extentLocation.logicalBlockNumber;
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Reads a file entry (or extended file entry) at block locICB of partition idxPartition:
        /// its length and unique ID into node, its extents into allocations. Embedded data gives one
        /// allocation inside the entry's own sector, with offset set to where the data starts.
        /// </summary>
        internal unsafe ErrorCode parseICB(int idxPartition, UInt64 locICB, List<UDF_ALLOCATION> allocations, UDF_NODE node)
        {
            byte[] buf = new byte[UDF_SEC_SIZE];
            UInt64 lsn = getLSN(idxPartition, locICB);
            if (!readSector(lsn, buf, (int)UDF_SEC_SIZE))
                return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
            int posAD, lenAD;
            UInt16 flags;
            fixed (byte* p = buf)
            {
                GenericFileEntry* gfe = (GenericFileEntry*)p;
                if (gfe->icbTag.strategyType != 4)
                    return ErrorCode.ERR_UDF_DVD_UNSUPPORTED_ICB_STRATEGY;
                flags = gfe->icbTag.flags;
                if (gfe->tag.tagIdentifier == (UInt16)TAG_IDENTIFIER.TAG_IDENTIFIER_FILE_ENTRY)
                {
                    FileEntry* fe = (FileEntry*)p;
                    node.lenData = fe->informationLength;
                    node.uniqueID = fe->uniqueID;
                    posAD = sizeof(FileEntry) + (int)fe->lenExtendedAttributes;
                    lenAD = (int)fe->lenAllocationDescriptors;
                }
                else if (gfe->tag.tagIdentifier == (UInt16)TAG_IDENTIFIER.TAG_IDENTIFIER_EXTENDED_FILE_ENTRY)
                {
                    ExtendedFileEntry* efe = (ExtendedFileEntry*)p;
                    node.lenData = efe->informationLength;
                    node.uniqueID = efe->uniqueID;
                    posAD = sizeof(ExtendedFileEntry) + (int)efe->lenExtendedAttributes;
                    lenAD = (int)efe->lenAllocationDescriptors;
                }
                else
                {
                    log("wrong tag {0} at ICB {1}", new object[] { gfe->tag.tagIdentifier, locICB });
                    return ErrorCode.ERR_UDF_DVD_WRONG_TAG_ID;
                }
            }
            if (node.uniqueID >= currUniqueID)
                currUniqueID = node.uniqueID + 1;
            if (posAD + lenAD > (int)UDF_SEC_SIZE)
                return ErrorCode.ERR_UDF_DVD_INVALID_LAST_AD;

            int adType = flags & ICB_FLAGS_AD_TYPE_MASK;
            if (adType == ICB_FLAGS_EMBEDDED_ALLOC_DESC)
            {
                allocations.Add(new UDF_ALLOCATION { start = lsn, offset = (UInt64)posAD, lenByte = (UInt64)lenAD, lenSec = 1 });
                return ErrorCode.ERR_OK;
            }
            if (adType != ICB_FLAGS_SHORT_ALLOC_DESC && adType != ICB_FLAGS_LONG_ALLOC_DESC)
                return ErrorCode.ERR_UDF_DVD_INVALID_ICB_AD_TYPE;
            int sizeAD = adType == ICB_FLAGS_SHORT_ALLOC_DESC ? 8 : 16;
            for (int pos = posAD; pos + sizeAD <= posAD + lenAD; pos += sizeAD)
            {
                UInt32 extentLength = BitConverter.ToUInt32(buf, pos);
                UInt32 block = BitConverter.ToUInt32(buf, pos + 4);
                int part = adType == ICB_FLAGS_SHORT_ALLOC_DESC ? idxPartition : BitConverter.ToUInt16(buf, pos + 8);
                UInt32 len = extentLength & 0x3FFFFFFF;
                if (len == 0)
                    break;
                if ((extentLength >> 30) == 3)
                {
                    // The rest of the descriptors continue in an allocation extent descriptor.
                    lsn = getLSN(part, block);
                    if (!readSector(lsn, buf, (int)UDF_SEC_SIZE))
                        return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
                    if (BitConverter.ToUInt16(buf, 0) != (UInt16)TAG_IDENTIFIER.TAG_IDENTIFIER_ALLOC_EXTENT_DESC)
                        return ErrorCode.ERR_UDF_DVD_INVALID_LAST_AD;
                    posAD = 24;
                    lenAD = (int)Math.Min(BitConverter.ToUInt32(buf, 20), UDF_SEC_SIZE - 24);
                    pos = posAD - sizeAD;
                    continue;
                }
                // Only recorded extents hold data; allocated or unallocated ones read as zeros
                // and are left out.
                if ((extentLength >> 30) == 0)
                    allocations.Add(new UDF_ALLOCATION { start = getLSN(part, block), lenByte = len, lenSec = (len + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE });
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Reads the file identifiers of dir: each child is linked to dir, directories are read
        /// in turn, files get their extents.
        /// </summary>
        internal ErrorCode parseDirectory(UDF_NODE dir)
        {
            ErrorCode ret = parseICB(icbPartition(), dir.locICB, dir.allocations, dir);
            if (ret != ErrorCode.ERR_OK)
                return ret;
            if (dir.allocations.Count == 0)
                return ErrorCode.ERR_UDF_DVD_DIR_NO_ALLOCATIONS;
            byte[] data = new byte[dir.lenData];
            UInt64 done = 0;
            foreach (UDF_ALLOCATION a in dir.allocations)
            {
                byte[] buf = new byte[a.lenSec * UDF_SEC_SIZE];
                if (!readSector(a.start, buf, buf.Length))
                    return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
                UInt64 len = Math.Min(a.lenByte, dir.lenData - done);
                Buffer.BlockCopy(buf, (int)a.offset, data, (int)done, (int)len);
                done += len;
            }
            for (int pos = 0; pos + 38 <= (int)done; )
            {
                if (BitConverter.ToUInt16(data, pos) != (UInt16)TAG_IDENTIFIER.TAG_IDENTIFIER_FILE_IDENTI_DESC)
                {
                    log("wrong tag in directory {0}", new object[] { dir.strName });
                    return ErrorCode.ERR_UDF_DVD_WRONG_TAG_ID;
                }
                Byte chars = data[pos + 18];
                Byte lenFI = data[pos + 19];
                UInt32 icb = BitConverter.ToUInt32(data, pos + 24);
                UInt16 lenIU = BitConverter.ToUInt16(data, pos + 36);
                if ((chars & (FILE_CHARACTERISTIC_PARENT | FILE_CHARACTERISTIC_DELETED)) == 0)
                {
                    UDF_NODE node = new UDF_NODE();
                    node.strName = decodeCS0(data, pos + 38 + lenIU, lenFI, out node.encoding);
                    node.isDirectory = (chars & FILE_CHARACTERISTIC_DIRECTORY) != 0;
                    node.locICB = icb;
                    node.parent = dir;
                    dir.children.Add(node);
                    if (node.isDirectory)
                    {
                        directories.Add(node);
                        ret = parseDirectory(node);
                        if (ret != ErrorCode.ERR_OK)
                            return ret;
                    }
                    else
                    {
                        files.Add(node);
                        parseFile(node);
                    }
                }
                pos += (38 + lenIU + lenFI + 3) & ~3;
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Builds the tree from the ISO 9660 view when the image has no UDF volume: the ";1"
        /// version is dropped from names, and each file is one extent.
        /// </summary>
        void sync2ISO9660(ISO9660_DVD iso)
        {
            UDF_NODE root = new UDF_NODE();
            root.isDirectory = true;
            root.strName = "/";
            root.parent = root;
            directories.Add(root);
            sync2ISO9660(iso.directories[0], root);
        }

        void sync2ISO9660(ISO_NODE isoDir, UDF_NODE dir)
        {
            foreach (ISO_NODE child in isoDir.children)
            {
                UDF_NODE node = new UDF_NODE();
                node.isDirectory = child.isDirectory;
                node.strName = child.strName.Split(';')[0].TrimEnd('.');
                node.encoding = OSTA_COMPRESS_ALGO_8_BITS;
                node.locICB = child.locData;
                node.lenData = child.lenData;
                node.uniqueID = currUniqueID++;
                node.parent = dir;
                node.allocations.Add(new UDF_ALLOCATION { start = child.locData, lenByte = child.lenData, lenSec = (child.lenData + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE });
                dir.children.Add(node);
                if (node.isDirectory)
                {
                    directories.Add(node);
                    sync2ISO9660(child, node);
                }
                else
                {
                    files.Add(node);
                }
            }
        }

        /// <summary>
        /// The nodes whose path below the root matches pattern, without regard to case: "NAME"
        /// matches at any depth, "DIR/NAME" from the root; '*' stands for any run of characters.
        /// </summary>
        internal List<UDF_NODE> findNode(String pattern)
        {
            List<UDF_NODE> found = new List<UDF_NODE>();
            if (directories.Count == 0)
                return found;
            Regex re = new Regex((pattern.Contains("/") ? "^" : "(^|/)") + Regex.Escape(pattern).Replace(@"\*", ".*") + "$", RegexOptions.IgnoreCase);
            findNode(directories[0], "", re, found);
            return found;
        }

        void findNode(UDF_NODE dir, String path, Regex re, List<UDF_NODE> found)
        {
            foreach (UDF_NODE child in dir.children)
            {
                String childPath = path + child.strName;
                if (re.IsMatch(childPath))
                    found.Add(child);
                if (child.isDirectory)
                    findNode(child, childPath + "/", re, found);
            }
        }

        /// <summary>
        /// Number of title sets: VTS_nn_0.IFO files in VIDEO_TS, decoys not counted.
        /// </summary>
        public int getVTSNo()
        {
            return findNode("VIDEO_TS/VTS_*_0.IFO").Count(n => !n.isDummy);
        }

        /// <summary>
        /// Number of menu files: VIDEO_TS.VOB and the VTS_nn_0.VOB files, decoys not counted.
        /// </summary>
        int getMenuFileNo()
        {
            return findNode("VIDEO_TS/VIDEO_TS.VOB").Count + findNode("VIDEO_TS/VTS_*_0.VOB").Count(n => !n.isDummy);
        }
    }
}
