using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;

namespace FileSystem
{
    /// <summary>
    /// What Form1 asks of UDF_DVD beyond mount and verify: the disc's figures, the protection
    /// parameters and create, which writes the protected image. The target is a header of
    /// lenHeader sectors followed by a UDF 1.02 / ISO 9660 bridge image: the source tree with its
    /// decoy entries (links to the real file entries), the files in the order of files, and an
    /// unreadable area (listed in the header) behind the last VOB of each protected title set.
    /// </summary>
    partial class UDF_DVD : UDF
    {
        const UInt64 TARGET_PARTITION_START = 257;
        const UInt16 TARGET_UDF_REVISION = 0x102;

        bool protectionSet;
        UInt64 lenImageNew;
        UInt64 firstDataBlock;
        Dictionary<UDF_NODE, UInt64> dirFIDSize = new Dictionary<UDF_NODE, UInt64>();
        Dictionary<UInt64, UDF_NODE> realByICB = new Dictionary<UInt64, UDF_NODE>();
        List<ISO_NODE> isoDirsNew = new List<ISO_NODE>();
        UInt64 locPathTableL, locPathTableM, lenPathTable;

        public bool isDVD_Video()
        {
            return isDVDVIDEO;
        }

        /// <summary>
        /// Number of titles in the title search pointer table of VIDEO_TS.IFO; 0 when it cannot
        /// be read.
        /// </summary>
        public int getTitleNo()
        {
            byte[] ifo = readVMGI();
            if (ifo == null)
                return 0;
            UInt32 srpt = getBE32(ifo, 0xC4) * (UInt32)UDF_SEC_SIZE;
            return srpt + 2 <= ifo.Length ? (ifo[srpt] << 8) | ifo[srpt + 1] : 0;
        }

        /// <summary>
        /// Sectors of the target once protection is set, of the source before.
        /// </summary>
        public UInt64 getCurrTotalLength()
        {
            if (lenImageNew != 0)
                return lenHeader + lenImageNew;
            return (UInt64)mySize / UDF_SEC_SIZE;
        }

        public String getUDFVersion()
        {
            return String.Format("{0:X}.{1:X2}", mySrcVersion >> 8, mySrcVersion & 0xFF);
        }

        public List<String> getBadFileList()
        {
            return BadFileList;
        }

        public List<String> getReadErrorFileList()
        {
            return ReadErrorFileList;
        }

        /// <summary>
        /// File data create or verify has gone through, in thousands of bytes (the unit of Form1's
        /// progress bar).
        /// </summary>
        public int getProgress()
        {
            return (int)(lenProcessedFileData * UDF_SEC_SIZE / 1000);
        }

        /// <summary>
        /// Sets the protection and lays out the target; getCurrTotalLength then gives its size.
        /// scramble is the header type (2: a header of four units, with the checksum of the
        /// image's sector 16), headerUnit the sectors of a header unit, reserveSectors and
        /// extentSectors the readable gap on each side of and the length of the unreadable area,
        /// numVTS the title sets the target shows (decoys make up the difference, spread over the
        /// protected sets), swapVTS renumbers each protected set into the decoy range,
        /// protectVTSMask has bit n-1 set for each title set n to protect, maxVTSAttributeNo caps
        /// the numbers swapping may use, moveBUP moves the BUP files behind all others. The other
        /// arguments are taken as given; this engine does not use them. A later call starts again
        /// from the source tree.
        /// </summary>
        public ErrorCode setProtectionParameters(int scramble, int headerUnit, int reserveSectors, uint extentSectors,
                                                 int numVTS, int vtsNo, bool swapVTS, uint protectVTSMask,
                                                 int descramble, bool flag10, bool CCCD_Protection, int maxVTSAttributeNo,
                                                 bool flag13, bool flag14, bool flag15, bool flag16,
                                                 bool fDummyProcess, int value18, int numTitles, bool moveBUP)
        {
            try
            {
                log("setProtectionParameters({0}, {1}, {2}, {3}, {4}, {5}, {6}, {7})", new object[] { scramble, headerUnit, reserveSectors, extentSectors, numVTS, swapVTS, protectVTSMask, maxVTSAttributeNo });
                if (protectionSet)
                {
                    ErrorCode ret = mount(myInStream, myForm, LogList);
                    if (ret != ErrorCode.ERR_OK)
                        return ret;
                }
                protectionSet = true;
                HeaderType = scramble;
                lenHeader = (UInt64)headerUnit * (scramble == 2 ? 4UL : 1UL);
                ProtectVTSReserve = (UInt64)reserveSectors;
                ProtectVTSExtent = extentSectors;
                SwapProtectVTS = swapVTS;
                MaxVTSAttributeNo = maxVTSAttributeNo;
                ProtectVTS.Clear();
                if (isDVDVIDEO)
                {
                    List<UDF_NODE> ifos = findNode("VIDEO_TS/VTS_*_0.IFO");
                    int maxNo = 0;
                    foreach (UDF_NODE ifo in ifos)
                    {
                        int no = Convert.ToInt32(ifo.strName.Substring(4, 2));
                        maxNo = Math.Max(maxNo, no);
                        if (no >= 1 && no <= 32 && ((protectVTSMask >> (no - 1)) & 1) != 0)
                        {
                            ProtectVTS.Add(ifo);
                            List<UDF_NODE> vobs = findNode(String.Format("VIDEO_TS/VTS_{0:D2}_*", no));
                            vobs.ForEach(n => n.isProtected = true);
                            vobs = vobs.FindAll(n => n.strName.ToUpper().EndsWith(".VOB"));
                            if (vobs.Count > 0)
                                vobs[vobs.Count - 1].isLastVOB = true;
                        }
                    }
                    int numDummy = Math.Min(numVTS - ISONumVTS, 99 - maxNo);
                    foreach (UDF_NODE ifo in ProtectVTS)
                        ifo.numDummy = numDummy > 0 ? numDummy / ProtectVTS.Count : 0;
                    createDummyFiles();
                    if (moveBUP)
                        moveBUPToTheEnd();
                }
                return planTarget();
            }
            catch (Exception e)
            {
                log("err = {0}", new object[] { e.Message });
                return ErrorCode.ERR_UDF_DVD_SETPROPARA_UNHANDLED_EXCEPTION;
            }
        }

        static UInt32 getBE32(byte[] b, UInt32 pos)
        {
            return ((UInt32)b[pos] << 24) | ((UInt32)b[pos + 1] << 16) | ((UInt32)b[pos + 2] << 8) | b[pos + 3];
        }

        /// <summary>
        /// The whole data of a file, null when it cannot be read.
        /// </summary>
        byte[] readFileData(UDF_NODE file)
        {
            byte[] data = new byte[file.lenData];
            UInt64 done = 0;
            foreach (UDF_ALLOCATION a in file.allocations)
            {
                byte[] buf = new byte[a.lenSec * UDF_SEC_SIZE];
                if (!readSector(a.start, buf, buf.Length))
                {
                    logReadErrorFile(file.strName, false);
                    return null;
                }
                UInt64 len = Math.Min(a.lenByte, file.lenData - done);
                Buffer.BlockCopy(buf, (int)a.offset, data, (int)done, (int)len);
                done += len;
            }
            return data;
        }

        byte[] readVMGI()
        {
            List<UDF_NODE> vmg = findNode("VIDEO_TS/VIDEO_TS.IFO");
            if (vmg.Count == 0 || vmg[0].lenData < 0x100)
                return null;
            byte[] ifo = readFileData(vmg[0]);
            if (ifo == null || Encoding.ASCII.GetString(ifo, 0, 12) != "DVDVIDEO-VMG")
                return null;
            return ifo;
        }

        /// <summary>
        /// The title search pointers of VIDEO_TS.IFO hold the start sector of each title's title
        /// set, counted from VIDEO_TS.IFO; they are set to where the target puts the sets, and the
        /// result is kept in IFO_DATA_V for VIDEO_TS.IFO and VIDEO_TS.BUP.
        /// </summary>
        void updateVMGI()
        {
            IFO_DATA_V.Clear();
            byte[] ifo = isDVDVIDEO ? readVMGI() : null;
            if (ifo == null)
                return;
            UInt64 vmgStart = findNode("VIDEO_TS/VIDEO_TS.IFO")[0].offDataNew;
            UInt32 srpt = getBE32(ifo, 0xC4) * (UInt32)UDF_SEC_SIZE;
            if (srpt + 8 > ifo.Length)
                return;
            int numTitles = (ifo[srpt] << 8) | ifo[srpt + 1];
            for (int i = 0; i < numTitles && srpt + 8 + 12 * i + 12 <= ifo.Length; i++)
            {
                UInt32 e = srpt + 8 + 12 * (UInt32)i;
                int no = ifo[e + 6];
                SWAP_PAIR swap = SwapVTSList.Find(s => s.fromNo == no);
                UDF_NODE vts = findNode(String.Format("VIDEO_TS/VTS_{0:D2}_0.IFO", swap != null ? swap.toNo : no)).Find(n => !n.isDummy);
                if (vts == null)
                    continue;
                byte[] sec = BitConverter.GetBytes(UTILITY.changeEndian((UInt32)(vts.offDataNew - vmgStart)));
                Buffer.BlockCopy(sec, 0, ifo, (int)e + 8, 4);
            }
            IFO_DATA_V.Add(new IFO_V { position = "VIDEO_TS.IFO", data = ifo });
            List<UDF_NODE> bup = findNode("VIDEO_TS/VIDEO_TS.BUP");
            if (bup.Count > 0 && bup[0].lenData == (UInt64)ifo.Length)
                IFO_DATA_V.Add(new IFO_V { position = "VIDEO_TS.BUP", data = ifo });
        }

        static int lenFID(UDF_NODE node)
        {
            return (38 + encodeCS0(node).Length + 3) & ~3;
        }

        static byte[] encodeCS0(UDF_NODE node)
        {
            String name = node.strName;
            bool wide = node.encoding == OSTA_COMPRESS_ALGO_16_BITS || name.Any(c => c > 0xFF);
            byte[] b = new byte[1 + name.Length * (wide ? 2 : 1)];
            b[0] = wide ? OSTA_COMPRESS_ALGO_16_BITS : OSTA_COMPRESS_ALGO_8_BITS;
            for (int i = 0; i < name.Length; i++)
            {
                if (wide)
                {
                    b[1 + 2 * i] = (byte)(name[i] >> 8);
                    b[2 + 2 * i] = (byte)name[i];
                }
                else
                {
                    b[1 + i] = (byte)name[i];
                }
            }
            return b;
        }

        static int lenISORecord(int lenId)
        {
            return 33 + lenId + ((lenId & 1) == 0 ? 1 : 0);
        }

        static UInt64 sectors(UInt64 bytes)
        {
            return (bytes + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE;
        }

        /// <summary>
        /// Places everything of the target: in the partition the file set descriptor, the file
        /// entries and identifiers of the directories, the file entries of the files, the ISO 9660
        /// path tables and directories, then the file data in the order of files, each protected
        /// title set followed by its reserve, unreadable extent and reserve.
        /// </summary>
        ErrorCode planTarget()
        {
            UInt64 block = 2;
            dirFIDSize.Clear();
            realByICB.Clear();
            foreach (UDF_NODE dir in directories)
            {
                dir.offICBNew = block++;
                UInt64 size = 40;
                foreach (UDF_NODE child in dir.children)
                    size += (UInt64)lenFID(child);
                dirFIDSize[dir] = size;
                dir.offDataNew = TARGET_PARTITION_START + block;
                block += sectors(size);
            }
            foreach (UDF_NODE file in files)
            {
                if (file.isDummy)
                    continue;
                file.offICBNew = block++;
                if (!realByICB.ContainsKey(file.locICB))
                    realByICB[file.locICB] = file;
            }

            isoDirsNew.Clear();
            lenPathTable = 0;
            if (iso != null && iso.directories.Count > 0)
            {
                isoDirsNew.Add(iso.directories[0]);
                for (int i = 0; i < isoDirsNew.Count; i++)
                    isoDirsNew.AddRange(isoDirsNew[i].children.Where(n => n.isDirectory));
                foreach (ISO_NODE dir in isoDirsNew)
                {
                    int lenId = dir == isoDirsNew[0] ? 1 : dir.strName.Length;
                    lenPathTable += (UInt64)(8 + lenId + (lenId & 1));
                }
                locPathTableL = TARGET_PARTITION_START + block;
                block += sectors(lenPathTable);
                locPathTableM = TARGET_PARTITION_START + block;
                block += sectors(lenPathTable);
                foreach (ISO_NODE dir in isoDirsNew)
                {
                    int pos = 68;
                    foreach (ISO_NODE child in dir.children)
                    {
                        int len = lenISORecord(child.strName.Length);
                        if (pos % (int)UDF_SEC_SIZE + len > (int)UDF_SEC_SIZE)
                            pos = (pos / (int)UDF_SEC_SIZE + 1) * (int)UDF_SEC_SIZE;
                        pos += len;
                    }
                    dir.offDataNew = TARGET_PARTITION_START + block;
                    dir.secDataNew = sectors((UInt64)pos);
                    block += dir.secDataNew;
                }
            }
            firstDataBlock = block;

            lenFiledataNew = 0;
            BadAreaList.Clear();
            foreach (UDF_NODE file in files)
            {
                if (file.isDummy)
                    continue;
                file.secDataNew = sectors(file.lenData);
                file.offDataNew = TARGET_PARTITION_START + block;
                block += file.secDataNew;
                lenFiledataNew += file.secDataNew;
                if (file.isProtected && file.isLastVOB && ProtectVTSExtent > 0)
                {
                    BadAreaList.Add(new BAD_AREA { sec = (UInt32)ProtectVTSExtent, lsn = (UInt32)(lenHeader + TARGET_PARTITION_START + block + ProtectVTSReserve) });
                    block += ProtectVTSExtent + 2 * ProtectVTSReserve;
                    lenFiledataNew += ProtectVTSExtent + 2 * ProtectVTSReserve;
                }
            }
            foreach (UDF_NODE file in files)
            {
                if (file.isDummy && realByICB.ContainsKey(file.locICB))
                {
                    file.offICBNew = realByICB[file.locICB].offICBNew;
                    file.offDataNew = realByICB[file.locICB].offDataNew;
                }
            }
            // ISO 9660 files point at the data of the UDF file that shares their source extent.
            Dictionary<UInt64, UDF_NODE> byStart = new Dictionary<UInt64, UDF_NODE>();
            foreach (UDF_NODE file in files)
            {
                if (!file.isDummy && file.allocations.Count > 0 && file.allocations[0].offset == 0 && !byStart.ContainsKey(file.allocations[0].start))
                    byStart[file.allocations[0].start] = file;
            }
            foreach (ISO_NODE dir in isoDirsNew)
            {
                foreach (ISO_NODE child in dir.children.Where(n => !n.isDirectory))
                {
                    UDF_NODE file;
                    if (byStart.TryGetValue(child.locData, out file))
                    {
                        child.offDataNew = file.offDataNew;
                    }
                    else
                    {
                        child.offDataNew = 0;
                        if (child.lenData != 0)
                            log("no UDF file for ISO file {0}", new object[] { child.strName });
                    }
                }
            }
            lenImageNew = TARGET_PARTITION_START + block + 1;
            targetSize = (long)((lenHeader + lenImageNew) * UDF_SEC_SIZE);
            updateVMGI();
            log("target: header {0}, image {1} sectors, {2} bad areas", new object[] { lenHeader, lenImageNew, BadAreaList.Count });
            return ErrorCode.ERR_OK;
        }

        //
        // descriptor writing
        //
        static void setTag(byte[] buf, int off, TAG_IDENTIFIER id, UInt32 location, int lenDescriptor)
        {
            Array.Copy(BitConverter.GetBytes((UInt16)id), 0, buf, off, 2);
            Array.Copy(BitConverter.GetBytes((UInt16)2), 0, buf, off + 2, 2);
            buf[off + 5] = 0;
            Array.Copy(BitConverter.GetBytes((UInt16)0), 0, buf, off + 6, 2);
            Array.Copy(BitConverter.GetBytes(Crc16_ITU_T_V41.ComputeChecksum(buf, off + 16, lenDescriptor - 16)), 0, buf, off + 8, 2);
            Array.Copy(BitConverter.GetBytes((UInt16)(lenDescriptor - 16)), 0, buf, off + 10, 2);
            Array.Copy(BitConverter.GetBytes(location), 0, buf, off + 12, 4);
            byte sum = 0;
            for (int i = 0; i < 16; i++)
                if (i != 4)
                    sum += buf[off + i];
            buf[off + 4] = sum;
        }

        protected static unsafe void putEntity(EntityID* e, String id, UInt16 suffix)
        {
            byte* p = &e->identifier.FixedElementField;
            for (int i = 0; i < id.Length && i < 23; i++)
                p[i] = (byte)id[i];
            *(UInt16*)&e->identifierSuffix.FixedElementField = suffix;
        }

        static unsafe void putDString(byte* p, int size, String s)
        {
            if (s.Length == 0)
                return;
            int len = Math.Min(s.Length, size - 2);
            p[0] = OSTA_COMPRESS_ALGO_8_BITS;
            for (int i = 0; i < len; i++)
                p[1 + i] = (byte)s[i];
            p[size - 1] = (byte)(len + 1);
        }

        protected static unsafe void putCharspec(Charspec* c)
        {
            c->characterSetType = 0;
            UTILITY.convertStr2BytePtr(&c->characterSetInfo.FixedElementField, OSTA_CHARSET_CS0);
        }

        static unsafe void putTimestamp(Timestamp* t, DateTime d)
        {
            t->TypeAndTimezone = 0x1000;
            t->Year = (UInt16)d.Year;
            t->Month = (Byte)d.Month;
            t->Day = (Byte)d.Day;
            t->Hour = (Byte)d.Hour;
            t->Minute = (Byte)d.Minute;
            t->Second = (Byte)d.Second;
        }

        static void putBoth32(byte[] buf, int off, UInt32 value)
        {
            Array.Copy(BitConverter.GetBytes(value), 0, buf, off, 4);
            Array.Copy(BitConverter.GetBytes(UTILITY.changeEndian(value)), 0, buf, off + 4, 4);
        }

        static void putBoth16(byte[] buf, int off, UInt16 value)
        {
            Array.Copy(BitConverter.GetBytes(value), 0, buf, off, 2);
            Array.Copy(BitConverter.GetBytes(UTILITY.changeEndian(value)), 0, buf, off + 2, 2);
        }

        static int putISORecord(byte[] buf, int off, UInt64 extent, UInt64 length, bool isDirectory, byte[] id, DateTime d)
        {
            int len = lenISORecord(id.Length);
            buf[off] = (byte)len;
            putBoth32(buf, off + 2, (UInt32)extent);
            putBoth32(buf, off + 10, (UInt32)length);
            buf[off + 18] = (byte)(d.Year - 1900);
            buf[off + 19] = (byte)d.Month;
            buf[off + 20] = (byte)d.Day;
            buf[off + 21] = (byte)d.Hour;
            buf[off + 22] = (byte)d.Minute;
            buf[off + 23] = (byte)d.Second;
            buf[off + 25] = isDirectory ? ISO9660.FILE_FLAG_DIRECTORY : (byte)0;
            putBoth16(buf, off + 28, 1);
            buf[off + 32] = (byte)id.Length;
            Array.Copy(id, 0, buf, off + 33, id.Length);
            return len;
        }

        unsafe void putFileEntry(byte[] meta, UDF_NODE node, UInt64 lenInfo, UInt64 dataLSN, UInt16 linkCount, DateTime d)
        {
            int off = (int)((TARGET_PARTITION_START + node.offICBNew) * UDF_SEC_SIZE);
            int lenAD = 0;
            fixed (byte* p = meta)
            {
                FileEntry* fe = (FileEntry*)(p + off);
                fe->icbTag.strategyType = 4;
                fe->icbTag.maxNumEntries = 1;
                fe->icbTag.fileType = (Byte)(node.isDirectory ? ICB_FILE_TYPE.ICB_FILE_TYPE_DIRECTORY : ICB_FILE_TYPE.ICB_FILE_TYPE_SEQUENCE_BYTE);
                fe->icbTag.flags = ICB_FLAGS_SHORT_ALLOC_DESC;
                fe->uid = 0xFFFFFFFF;
                fe->gid = 0xFFFFFFFF;
                fe->permissions = node.isDirectory ? 0x14A5u : 0x1084u;
                fe->fileLinkCount = linkCount;
                fe->informationLength = lenInfo;
                fe->logicalBlocksRecorded = sectors(lenInfo);
                putTimestamp(&fe->accessTime, d);
                putTimestamp(&fe->modificationTime, d);
                putTimestamp(&fe->attributeTime, d);
                fe->checkpoint = 1;
                putEntity(&fe->implementationIdentifier, "*DVD_Protection", 0);
                fe->uniqueID = node.uniqueID;
                // Extents of up to 1 GB - 2 KB each, in short_ad form.
                short_ad* ad = (short_ad*)(p + off + sizeof(FileEntry));
                for (UInt64 done = 0; done < lenInfo; done += UDF_MAX_EXTENT_BYTE_SIZE, ad++, lenAD += sizeof(short_ad))
                {
                    ad->extentLength = (UInt32)Math.Min(UDF_MAX_EXTENT_BYTE_SIZE, lenInfo - done);
                    ad->extentPosition = (UInt32)(dataLSN - TARGET_PARTITION_START + done / UDF_SEC_SIZE);
                }
                fe->lenAllocationDescriptors = (UInt32)lenAD;
            }
            setTag(meta, off, TAG_IDENTIFIER.TAG_IDENTIFIER_FILE_ENTRY, (UInt32)node.offICBNew, 176 + lenAD);
        }

        unsafe int putFID(byte[] meta, int off, UInt32 block, Byte characteristics, UDF_NODE node, byte[] name)
        {
            int len = (38 + name.Length + 3) & ~3;
            fixed (byte* p = meta)
            {
                FileIdentifierDescriptor* fid = (FileIdentifierDescriptor*)(p + off);
                fid->fileVersionNumber = 1;
                fid->fileCharacteristics = characteristics;
                fid->lenFileIdentifier = (Byte)name.Length;
                fid->ICB.extentLength = (UInt32)UDF_SEC_SIZE;
                fid->ICB.extentLocation.logicalBlockNumber = (UInt32)node.offICBNew;
                ((ADImpUse*)&fid->ICB.implementationUse.FixedElementField)->uniqueID = (UInt32)node.uniqueID;
            }
            Array.Copy(name, 0, meta, off + 38, name.Length);
            setTag(meta, off, TAG_IDENTIFIER.TAG_IDENTIFIER_FILE_IDENTI_DESC, block, len);
            return len;
        }

        /// <summary>
        /// Everything in front of the first file's data: volume recognition, ISO 9660 and UDF
        /// volume descriptors, anchor, file set, file entries, directories and path tables.
        /// </summary>
        unsafe byte[] buildMetadata()
        {
            DateTime d = DateTime.Now;
            byte[] meta = new byte[(TARGET_PARTITION_START + firstDataBlock) * UDF_SEC_SIZE];
            UInt64 partLen = lenImageNew - 1 - TARGET_PARTITION_START;
            String volumeID = myVolumeID != "" ? myVolumeID : (iso != null ? iso.volumeID : "DVD_VIDEO");
            int numDirs = directories.Count, numFiles = files.Count;
            fixed (byte* p = meta)
            {
                // ISO 9660 primary volume descriptor and terminator
                ISO9660.PrimaryVolumeDescriptor* ipvd = (ISO9660.PrimaryVolumeDescriptor*)(p + 16 * UDF_SEC_SIZE);
                for (int i = 8; i < 72; i++)
                    meta[16 * UDF_SEC_SIZE + (UInt64)i] = (byte)' ';
                for (int i = 190; i < 813; i++)
                    meta[16 * UDF_SEC_SIZE + (UInt64)i] = (byte)' ';
                ipvd->type = 1;
                UTILITY.convertStr2BytePtr(ipvd->standardIdentifier, ISO9660.ISO_STD_ID);
                ipvd->version = 1;
                UTILITY.convertStr2BytePtr(ipvd->volumeIdentifier, new String(volumeID.ToUpper().Select(c => c < 0x80 ? c : '_').Take(32).ToArray()));
                ipvd->volumeSpaceSize.LB32 = (UInt32)lenImageNew;
                ipvd->volumeSpaceSize.MB32 = UTILITY.changeEndian((UInt32)lenImageNew);
                putBoth16(meta, (int)(16 * UDF_SEC_SIZE) + 120, 1);
                putBoth16(meta, (int)(16 * UDF_SEC_SIZE) + 124, 1);
                putBoth16(meta, (int)(16 * UDF_SEC_SIZE) + 128, (UInt16)UDF_SEC_SIZE);
                putBoth32(meta, (int)(16 * UDF_SEC_SIZE) + 132, (UInt32)lenPathTable);
                ipvd->typeLPathTable = (UInt32)locPathTableL;
                ipvd->typeMPathTable = UTILITY.changeEndian((UInt32)locPathTableM);
                if (isoDirsNew.Count > 0)
                    putISORecord(meta, (int)(16 * UDF_SEC_SIZE) + 156, isoDirsNew[0].offDataNew, isoDirsNew[0].secDataNew * UDF_SEC_SIZE, true, new byte[] { 0 }, d);
                for (int i = 813; i < 881; i += 17)
                    for (int j = 0; j < 16; j++)
                        meta[16 * UDF_SEC_SIZE + (UInt64)(i + j)] = (byte)'0';
                ipvd->fileStructureVersion = 1;
                meta[17 * UDF_SEC_SIZE] = 255;
                UTILITY.convertStr2BytePtr(p + 17 * UDF_SEC_SIZE + 1, ISO9660.ISO_STD_ID);
                meta[17 * UDF_SEC_SIZE + 6] = 1;

                // volume recognition sequence
                String[] vrs = { UDF_BEA_ID, UDF_NSR_ID_1, UDF_TEA_ID };
                for (int i = 0; i < vrs.Length; i++)
                {
                    UTILITY.convertStr2BytePtr(p + (18 + (UInt64)i) * UDF_SEC_SIZE + 1, vrs[i]);
                    meta[(18 + (UInt64)i) * UDF_SEC_SIZE + 6] = 1;
                }

                // main (32) and reserve (48) volume descriptor sequences
                foreach (UInt32 vds in new UInt32[] { 32, 48 })
                {
                    int off = (int)(vds * UDF_SEC_SIZE);
                    PrimaryVolumeDescriptor* pvd = (PrimaryVolumeDescriptor*)(p + off);
                    putDString(&pvd->volumeIdentifier.FixedElementField, 32, volumeID);
                    pvd->volumeSequenceNumber = 1;
                    pvd->maxVolumeSequenceNumber = 1;
                    pvd->interchangeLevel = 2;
                    pvd->maxInterchangeLevel = 2;
                    pvd->characterSetList = 1;
                    pvd->maxCharacterSetList = 1;
                    putDString(&pvd->volumeSetIdentifier.FixedElementField, 128, d.Ticks.ToString("X16") + volumeID);
                    putCharspec(&pvd->descriptorCharacterSet);
                    putCharspec(&pvd->explanatoryCharacterSet);
                    putTimestamp(&pvd->recordingDateTime, d);
                    putEntity(&pvd->implementationIdentifier, "*DVD_Protection", 0);
                    setTag(meta, off, TAG_IDENTIFIER.TAG_IDENTIFIER_PRIMARY_VOL_DESC, vds, 512);

                    off += (int)UDF_SEC_SIZE;
                    ImplementationUseVolumeDescriptor* iuvd = (ImplementationUseVolumeDescriptor*)(p + off);
                    iuvd->volumeDescriptorSequenceNumber = 1;
                    putEntity(&iuvd->implementationIdentifier, "*UDF LV Info", TARGET_UDF_REVISION);
                    putCharspec(&iuvd->implementationUse.LVICharset);
                    putDString(&iuvd->implementationUse.LogicalVolumeIdentifier.FixedElementField, 128, volumeID);
                    putEntity(&iuvd->implementationUse.ImplementionID, "*DVD_Protection", 0);
                    setTag(meta, off, TAG_IDENTIFIER.TAG_IDENTIFIER_IMPLE_USE_DESC, vds + 1, 512);

                    off += (int)UDF_SEC_SIZE;
                    PartitionDescriptor* pd = (PartitionDescriptor*)(p + off);
                    pd->volumeDescriptorSequenceNumber = 2;
                    pd->partitionFlag = 1;
                    putEntity(&pd->partitionContents, "+NSR02", 0);
                    pd->accessType = (UInt32)PARTITION_ACCESS_TYPE.PARTITION_ACCESS_TYPE_READONLY;
                    pd->partitionStartingLocation = (UInt32)TARGET_PARTITION_START;
                    pd->partitionLength = (UInt32)partLen;
                    putEntity(&pd->implementationIdentifier, "*DVD_Protection", 0);
                    setTag(meta, off, TAG_IDENTIFIER.TAG_IDENTIFIER_PARTITION_DESC, vds + 2, 512);

                    off += (int)UDF_SEC_SIZE;
                    LogicalVolumeDescriptor* lvd = (LogicalVolumeDescriptor*)(p + off);
                    lvd->volumeDescriptorSequenceNumber = 3;
                    putCharspec(&lvd->descriptorCharacterSet);
                    putDString(&lvd->logicalVolumeIdentifier.FixedElementField, 128, volumeID);
                    lvd->logicalBlockSize = (UInt32)UDF_SEC_SIZE;
                    putEntity(&lvd->domainIdentifier, "*OSTA UDF Compliant", TARGET_UDF_REVISION);
                    lvd->logicalVolumeContentsUse.extentLength = (UInt32)UDF_SEC_SIZE;
                    lvd->mapTableLength = (UInt32)sizeof(PartitionMapType1);
                    lvd->numPartitionMaps = 1;
                    putEntity(&lvd->implementationIdentifier, "*DVD_Protection", 0);
                    lvd->integritySequenceExtent.length = 2 * (UInt32)UDF_SEC_SIZE;
                    lvd->integritySequenceExtent.location = 64;
                    PartitionMapType1* map = (PartitionMapType1*)(p + off + sizeof(LogicalVolumeDescriptor));
                    map->partitionMapType = PARTITION_MAP_TYPE_ONE;
                    map->partitionMapLength = (Byte)sizeof(PartitionMapType1);
                    map->volumeSequenceNumber = 1;
                    setTag(meta, off, TAG_IDENTIFIER.TAG_IDENTIFIER_LOGIC_VOL_DESC, vds + 3, sizeof(LogicalVolumeDescriptor) + sizeof(PartitionMapType1));

                    off += (int)UDF_SEC_SIZE;
                    ((UnallocatedSpaceDescriptor*)(p + off))->volumeDescriptorSequenceNumber = 4;
                    setTag(meta, off, TAG_IDENTIFIER.TAG_IDENTIFIER_UNALLOC_SPACE_DESC, vds + 4, sizeof(UnallocatedSpaceDescriptor));

                    off += (int)UDF_SEC_SIZE;
                    setTag(meta, off, TAG_IDENTIFIER.TAG_IDENTIFIER_TERMI_DESC, vds + 5, 512);
                }

                // logical volume integrity: closed, with the partition's size and the counts
                int lvidOff = (int)(64 * UDF_SEC_SIZE);
                LogicalVolumeIntegrityDescriptor* lvid = (LogicalVolumeIntegrityDescriptor*)(p + lvidOff);
                putTimestamp(&lvid->recordingDateTime, d);
                lvid->integrityType = (UInt32)INTEGRITY_TYPE.INTEGRITY_TYPE_CLOSE;
                ((LogicalVolumeHeaderDescriptor*)&lvid->logicalVolumeContentsUse.FixedElementField)->uniqueID = currUniqueID;
                lvid->numPartitions = 1;
                lvid->lenImplementationUse = (UInt32)sizeof(LogicalVolumeIntegrityImplementationUse);
                UInt32* tables = (UInt32*)(p + lvidOff + sizeof(LogicalVolumeIntegrityDescriptor));
                tables[0] = 0;
                tables[1] = (UInt32)partLen;
                LogicalVolumeIntegrityImplementationUse* lviu = (LogicalVolumeIntegrityImplementationUse*)(tables + 2);
                putEntity(&lviu->implementationIdentifier, "*DVD_Protection", 0);
                lviu->numFiles = (UInt32)numFiles;
                lviu->numDirs = (UInt32)numDirs;
                lviu->minUDFReadRevision = TARGET_UDF_REVISION;
                lviu->minUDFWriteRevision = TARGET_UDF_REVISION;
                lviu->maxUDFWriteRevision = TARGET_UDF_REVISION;
                setTag(meta, lvidOff, TAG_IDENTIFIER.TAG_IDENTIFIER_LOGIC_VOL_INTI_DESC, 64, sizeof(LogicalVolumeIntegrityDescriptor) + 8 + sizeof(LogicalVolumeIntegrityImplementationUse));
                setTag(meta, lvidOff + (int)UDF_SEC_SIZE, TAG_IDENTIFIER.TAG_IDENTIFIER_TERMI_DESC, 65, 512);

                // anchor
                AnchorDescriptorPointer* avdp = (AnchorDescriptorPointer*)(p + UDF_ANCHOR_POINTER_LBA_1 * UDF_SEC_SIZE);
                avdp->mainVolumeExtent.length = 16 * (UInt32)UDF_SEC_SIZE;
                avdp->mainVolumeExtent.location = 32;
                avdp->reserveVolumeExtent.length = 16 * (UInt32)UDF_SEC_SIZE;
                avdp->reserveVolumeExtent.location = 48;
                setTag(meta, (int)(UDF_ANCHOR_POINTER_LBA_1 * UDF_SEC_SIZE), TAG_IDENTIFIER.TAG_IDENTIFIER_ANCHOR_POINTER, UDF_ANCHOR_POINTER_LBA_1, 512);

                // file set descriptor and its terminator, partition blocks 0 and 1
                int fsdOff = (int)(TARGET_PARTITION_START * UDF_SEC_SIZE);
                FileSetDescriptor* fsd = (FileSetDescriptor*)(p + fsdOff);
                putTimestamp(&fsd->recordingDateTime, d);
                fsd->interchangeLevel = 3;
                fsd->maxInterchangeLevel = 3;
                fsd->characterSetList = 1;
                fsd->maxCharacterSetList = 1;
                putCharspec(&fsd->logicalVolumeIdentifierCharacterSet);
                putDString(&fsd->logicalVolumeIdentifier.FixedElementField, 128, volumeID);
                putCharspec(&fsd->fileSetCharacterSet);
                putDString(&fsd->fileSetIdentifier.FixedElementField, 32, volumeID);
                fsd->rootDirectoryICB.extentLength = (UInt32)UDF_SEC_SIZE;
                fsd->rootDirectoryICB.extentLocation.logicalBlockNumber = (UInt32)directories[0].offICBNew;
                putEntity(&fsd->domainIdentifier, "*OSTA UDF Compliant", TARGET_UDF_REVISION);
                setTag(meta, fsdOff, TAG_IDENTIFIER.TAG_IDENTIFIER_FILE_SET_DESC, 0, 512);
                setTag(meta, fsdOff + (int)UDF_SEC_SIZE, TAG_IDENTIFIER.TAG_IDENTIFIER_TERMI_DESC, 1, 512);
            }

            // directories: file entry, then the identifiers of the parent and the children
            foreach (UDF_NODE dir in directories)
            {
                UInt16 links = (UInt16)(1 + dir.children.Count(n => n.isDirectory));
                putFileEntry(meta, dir, dirFIDSize[dir], dir.offDataNew, links, d);
                int start = (int)(dir.offDataNew * UDF_SEC_SIZE);
                int off = start;
                off += putFID(meta, off, (UInt32)(dir.offDataNew - TARGET_PARTITION_START), (Byte)(FILE_CHARACTERISTIC_DIRECTORY | FILE_CHARACTERISTIC_PARENT), dir.parent, new byte[0]);
                foreach (UDF_NODE child in dir.children)
                {
                    UDF_NODE real = child.isDummy && realByICB.ContainsKey(child.locICB) ? realByICB[child.locICB] : child;
                    UInt32 block = (UInt32)(dir.offDataNew - TARGET_PARTITION_START + (UInt64)(off - start) / UDF_SEC_SIZE);
                    off += putFID(meta, off, block, child.isDirectory ? FILE_CHARACTERISTIC_DIRECTORY : (Byte)0, real, encodeCS0(child));
                }
            }
            // files: one entry for each real file; decoys link to it
            foreach (UDF_NODE file in files)
            {
                if (file.isDummy)
                    continue;
                UInt16 links = (UInt16)(1 + files.Count(n => n.isDummy && n.locICB == file.locICB));
                putFileEntry(meta, file, file.lenData, file.offDataNew, links, d);
            }

            // ISO 9660 path tables (L and M) and directories
            int pt = 0;
            for (int i = 0; i < isoDirsNew.Count; i++)
            {
                ISO_NODE dir = isoDirsNew[i];
                byte[] id = i == 0 ? new byte[] { 0 } : Encoding.ASCII.GetBytes(dir.strName);
                UInt16 parentNo = (UInt16)(i == 0 ? 1 : isoDirsNew.IndexOf(dir.parent) + 1);
                foreach (bool isL in new bool[] { true, false })
                {
                    int off = (int)((isL ? locPathTableL : locPathTableM) * UDF_SEC_SIZE) + pt;
                    meta[off] = (byte)id.Length;
                    Array.Copy(BitConverter.GetBytes(isL ? (UInt32)dir.offDataNew : UTILITY.changeEndian((UInt32)dir.offDataNew)), 0, meta, off + 2, 4);
                    Array.Copy(BitConverter.GetBytes(isL ? parentNo : UTILITY.changeEndian(parentNo)), 0, meta, off + 6, 2);
                    Array.Copy(id, 0, meta, off + 8, id.Length);
                }
                pt += 8 + id.Length + (id.Length & 1);

                int start = (int)(dir.offDataNew * UDF_SEC_SIZE);
                int pos = start;
                pos += putISORecord(meta, pos, dir.offDataNew, dir.secDataNew * UDF_SEC_SIZE, true, new byte[] { 0 }, d);
                pos += putISORecord(meta, pos, dir.parent.offDataNew, dir.parent.secDataNew * UDF_SEC_SIZE, true, new byte[] { 1 }, d);
                foreach (ISO_NODE child in dir.children)
                {
                    byte[] name = Encoding.ASCII.GetBytes(child.strName);
                    if ((pos - start) % (int)UDF_SEC_SIZE + lenISORecord(name.Length) > (int)UDF_SEC_SIZE)
                        pos = start + ((pos - start) / (int)UDF_SEC_SIZE + 1) * (int)UDF_SEC_SIZE;
                    pos += putISORecord(meta, pos, child.offDataNew, child.isDirectory ? child.secDataNew * UDF_SEC_SIZE : child.lenData, child.isDirectory, name, d);
                }
            }
            return meta;
        }

        /// <summary>
        /// The header in front of the image: the header type in byte 0, for type 2 the checksum of
        /// the image's sector 16 at byte 1499, the number of unreadable areas at byte 2040, and
        /// from byte 2048 each area's sector count and start, their bytes spread as verifyHeader
        /// reads them.
        /// </summary>
        byte[] buildHeader(byte[] meta)
        {
            byte[] header = new byte[lenHeader * UDF_SEC_SIZE];
            header[0] = (byte)HeaderType;
            if (HeaderType == 2)
                Array.Copy(BitConverter.GetBytes(Crc16_ITU_T_V41.ComputeChecksum(meta, (int)(16 * UDF_SEC_SIZE), (int)UDF_SEC_SIZE)), 0, header, 1499, 2);
            Array.Copy(BitConverter.GetBytes((UInt64)BadAreaList.Count), 0, header, 2040, 8);
            int n = (int)(lenHeader / (UDF_ALLOCATION_BASIC * (HeaderType == 2 ? 4u : 1u)));
            int interval = BadAreaList.Count < 5 ? 9 : 25;
            for (int i = 0; i < BadAreaList.Count; i++)
            {
                int idx = 2048 + 200 * i + n;
                for (int k = 0; k < 4; k++)
                {
                    header[idx + interval * k] = (byte)(BadAreaList[i].sec >> (8 * k));
                    header[idx + 100 + interval * k] = (byte)(BadAreaList[i].lsn >> (8 * k));
                }
            }
            return header;
        }

        bool write(byte[] buf, int count)
        {
            if (myForm.Write_Stream(myOutStream, buf, 0, count))
                return true;
            log("fail to write out stream at {0}", new object[] { myOutStream.Position });
            return false;
        }

        bool writeZero(UInt64 secs)
        {
            byte[] zero = new byte[UDF_SEC_SIZE * UDF_ALLOCATION_BASIC];
            for (; secs > 0; secs -= Math.Min(secs, UDF_ALLOCATION_BASIC))
            {
                if (!write(zero, (int)(Math.Min(secs, UDF_ALLOCATION_BASIC) * UDF_SEC_SIZE)))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Copies a file's data to the target in 64 KiB steps, padded to whole sectors; a
        /// rewritten IFO (IFO_DATA_V) is written in place of the source bytes.
        /// </summary>
        ErrorCode copyFile(UDF_NODE file, BackgroundWorker bwConvert)
        {
            IFO_V ifo = file.parent.parent == directories[0] && file.parent.strName.ToUpper() == "VIDEO_TS" ? IFO_DATA_V.Find(v => v.position == file.strName) : null;
            byte[] buf = new byte[UDF_SEC_SIZE * UDF_ALLOCATION_BASIC];
            UInt64 written = 0;
            foreach (UDF_ALLOCATION a in file.allocations)
            {
                for (UInt64 done = 0; done < a.lenByte && written < file.lenData; )
                {
                    if (bwConvert != null && bwConvert.CancellationPending)
                        return ErrorCode.ERR_UDF_DVD_USER_ABORT;
                    UInt64 len = Math.Min(Math.Min((UInt64)buf.Length - a.offset, a.lenByte - done), file.lenData - written);
                    if (ifo != null)
                    {
                        Array.Clear(buf, 0, buf.Length);
                        Buffer.BlockCopy(ifo.data, (int)written, buf, (int)a.offset, (int)len);
                    }
                    else if (!readSector(a.start + done / UDF_SEC_SIZE, buf, (int)(sectors(a.offset + len) * UDF_SEC_SIZE)))
                    {
                        log("fail to read {0}, LSN {1}", new object[] { file.strName, a.start + done / UDF_SEC_SIZE });
                        logReadErrorFile(file.strName, false);
                        return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
                    }
                    if (a.offset != 0)
                        Buffer.BlockCopy(buf, (int)a.offset, buf, 0, (int)len);
                    Array.Clear(buf, (int)len, (int)(sectors(len) * UDF_SEC_SIZE - len));
                    if (!write(buf, (int)(sectors(len) * UDF_SEC_SIZE)))
                        return ErrorCode.ERR_UDF_DVD_WRITE_STREAM_FAIL;
                    done += len;
                    written += len;
                    lenProcessedFileData += sectors(len);
                }
            }
            // Extents that end short of the file's length leave the rest as zeros.
            if (!writeZero(file.secDataNew - sectors(written)))
                return ErrorCode.ERR_UDF_DVD_WRITE_STREAM_FAIL;
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Writes the protected image of instream to outstream: the header (when writeHeader),
        /// the structures, the file data (zeros without copyFileData) and the closing anchor.
        /// preallocate sizes outstream to the target first. Stops with ERR_UDF_DVD_USER_ABORT
        /// when bwConvert is cancelled.
        /// </summary>
        public ErrorCode create(Stream instream, Stream outstream, bool writeHeader, bool copyFileData, BackgroundWorker bwConvert, bool preallocate)
        {
            try
            {
                log("create: header {0}, file data {1}", new object[] { writeHeader, copyFileData });
                myInStream = instream;
                myOutStream = outstream;
                lenProcessedFileData = 0;
                if (!writeHeader)
                {
                    lenHeader = 0;
                    HeaderType = 0;
                }
                ErrorCode ret = planTarget();
                if (ret != ErrorCode.ERR_OK)
                    return ret;
                byte[] meta = buildMetadata();
                if (preallocate)
                    outstream.SetLength(targetSize);
                outstream.Position = 0;
                if (lenHeader > 0 && !write(buildHeader(meta), (int)(lenHeader * UDF_SEC_SIZE)))
                    return ErrorCode.ERR_UDF_DVD_WRITE_STREAM_FAIL;
                if (!write(meta, meta.Length))
                    return ErrorCode.ERR_UDF_DVD_WRITE_STREAM_FAIL;

                UInt64 curr = TARGET_PARTITION_START + firstDataBlock;
                foreach (UDF_NODE file in files)
                {
                    if (file.isDummy)
                        continue;
                    if (bwConvert != null && bwConvert.CancellationPending)
                        return ErrorCode.ERR_UDF_DVD_USER_ABORT;
                    if (file.offDataNew < curr)
                        return ErrorCode.ERR_UDF_DVD_WRONG_CALCULATED_TARGET_LSN;
                    // The gap before a file is the unreadable area behind a protected title set.
                    if (!writeZero(file.offDataNew - curr))
                        return ErrorCode.ERR_UDF_DVD_WRITE_STREAM_FAIL;
                    lenProcessedFileData += file.offDataNew - curr;
                    ret = copyFileData ? copyFile(file, bwConvert) : (writeZero(file.secDataNew) ? ErrorCode.ERR_OK : ErrorCode.ERR_UDF_DVD_WRITE_STREAM_FAIL);
                    if (ret != ErrorCode.ERR_OK)
                        return ret;
                    curr = file.offDataNew + file.secDataNew;
                }
                if (!writeZero(lenImageNew - 1 - curr))
                    return ErrorCode.ERR_UDF_DVD_WRITE_STREAM_FAIL;
                // closing anchor in the last sector
                byte[] anchor = new byte[UDF_SEC_SIZE];
                Array.Copy(meta, (int)(UDF_ANCHOR_POINTER_LBA_1 * UDF_SEC_SIZE), anchor, 0, 512);
                setTag(anchor, 0, TAG_IDENTIFIER.TAG_IDENTIFIER_ANCHOR_POINTER, (UInt32)(lenImageNew - 1), 512);
                if (!write(anchor, anchor.Length))
                    return ErrorCode.ERR_UDF_DVD_WRITE_STREAM_FAIL;
                outstream.Flush();
                lenProcessedFileData = lenFiledataNew;
                log("create done, {0} sectors", new object[] { lenHeader + lenImageNew });
            }
            catch (Exception e)
            {
                log("err = {0}", new object[] { e.Message });
                return ErrorCode.ERR_UDF_DVD_CREATE_UNHANDLED_EXCEPTION;
            }
            return ErrorCode.ERR_OK;
        }
    }
}
