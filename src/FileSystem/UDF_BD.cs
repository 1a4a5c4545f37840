using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using DVD_Protection;

namespace FileSystem
{
    /// <summary>
    /// Blu-ray image (UDF 2.50 with a metadata partition). The tree is read by UDF_DVD's reader; this
    /// class adds the BD checks, the protection layout (gap areas before and after the file data, dummy
    /// M2TS/CLPI entries whose data lies in the front gap) and writes the protected image as a new
    /// UDF 2.50 volume.
    /// </summary>
    internal class UDF_BD : UDF_DVD
    {
        // Layout of a written image: VDS at 32 (reserve at 48), LVID at 64, anchors at 256 and at the
        // last sector. The physical partition starts at BD_PARTITION_START; its block 0 is the metadata
        // file entry, block 1 the mirror entry; from block 32 on come the metadata content and its mirror
        // copy (whole 32-block units), the front gap, the file data and the rear gap.
        const UInt32 BD_MAIN_VDS = 32;
        const UInt32 BD_RESERVE_VDS = 48;
        const UInt32 BD_LVID = 64;
        const UInt64 BD_PARTITION_START = 288;
        const UInt64 BD_SEC_IN_MB = 512;          // the gap and dummy sizes are given in MiB
        const UInt16 BD_UDF_REVISION = 0x0250;
        const String BD_DOMAIN_ID = "*OSTA UDF Compliant";
        const String BD_METADATA_ID = "*UDF Metadata Partition";

        bool isBDVIDEO = false;
        bool isUHD = false;
        bool is3D = false;
        bool isAACS = false;
        UInt64 secTotalNew = 0;                     // protected image length in sectors, 0 until laid out
        UInt64 secMetadata = 0;                     // metadata content length in blocks
        UInt64 secGapFront = 0;
        UInt64 secGapRear = 0;
        UInt64 lenPartition = 0;
        List<UDF_NODE> nodesNew = new List<UDF_NODE>();   // every node in writing order, root first
        List<UDF_NODE> dummyNodes = new List<UDF_NODE>();

        /// <summary>
        /// Mounts with UDF_DVD's reader, then recognises BD-Video (BDMV/index.bdmv and
        /// BDMV/MovieObject.bdmv), UHD (index.bdmv version 0300), 3D (BDMV/STREAM/SSIF) and AACS (AACS
        /// folder at the root). Reader errors are returned in the BD band.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public new ErrorCode mount(Stream stream, Form1 form, ISOType iso)
        {
            ErrorCode ret = base.mount(stream, form, iso);
            if (ret != ErrorCode.ERR_OK)
            {
                return toBDErrorCode(ret);
            }
            try
            {
                if (mySrcVersion == 0)
                {
                    log("no UDF volume");
                    return ErrorCode.ERR_UDF_BD_NO_VALID_VOLUME;
                }
                UDF_NODE bdmv = findChild(directories[0], "BDMV");
                UDF_NODE index = findChild(bdmv, "index.bdmv");
                isBDVIDEO = index != null && findChild(bdmv, "MovieObject.bdmv") != null;
                is3D = findChild(findChild(bdmv, "STREAM"), "SSIF") != null;
                isAACS = findChild(directories[0], "AACS") != null;
                byte[] head = new byte[8];
                if (index != null && index.lenData >= 8)
                {
                    if (!readFile(index, false, 0, head, 8))
                    {
                        return ErrorCode.ERR_UDF_BD_READ_STREAM_FAIL;
                    }
                    isUHD = System.Text.Encoding.ASCII.GetString(head) == "INDX0300";
                }
                log("BD-Video {0}, UHD {1}, 3D {2}, AACS {3}", new object[] { isBDVIDEO, isUHD, is3D, isAACS });
            }
            catch (Exception e)
            {
                log("err = {0}", new object[] { e.Message });
                return ErrorCode.ERR_UDF_BD_MOUNT_UNHANDLED_EXCEPTION;
            }
            return ErrorCode.ERR_OK;
        }

        public bool isBD_Video() { return isBDVIDEO; }
        public bool isUHD_BD() { return isUHD; }
        public bool is3D_Video() { return is3D; }
        public bool isAACS_Protected() { return isAACS; }

        /// <summary>
        /// Sectors of the protected image once the parameters are set, of the source before.
        /// </summary>
        public new UInt64 getCurrTotalLength()
        {
            return secTotalNew != 0 ? secTotalNew : (UInt64)mySize / UDF_SEC_SIZE;
        }

        /// <summary>
        /// Sets the gaps (lenGapFront/lenGapRear MiB, none unless gaps) and numDummy dummy M2TS files in
        /// BDMV/STREAM, numbered from firstDummySerial on with serials no real clip uses. Each is
        /// lenDummyMax MiB long, or a random lenDummyMin + k * lenDummyStep MiB up to lenDummyMax when
        /// randomDummyLength, cut to the front gap where its data lies. Every intervalDummyCLPI-th dummy
        /// gets a BDMV/CLIPINF entry of the same serial sharing a real CLPI's data. Each call replaces
        /// the dummies of the call before and lays the image out again.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ErrorCode setProtectionParameters(bool gaps, uint lenGapFront, uint lenGapRear, int lenDummyMin, int lenDummyStep, int lenDummyMax,
                                                 int intervalDummyCLPI, uint numDummy, int firstDummySerial, bool randomDummyLength)
        {
            try
            {
                foreach (UDF_NODE node in dummyNodes)
                {
                    node.parent.children.Remove(node);
                }
                dummyNodes.Clear();
                secGapFront = gaps ? lenGapFront * BD_SEC_IN_MB : 0;
                secGapRear = gaps ? lenGapRear * BD_SEC_IN_MB : 0;

                UDF_NODE bdmv = findChild(directories[0], "BDMV");
                UDF_NODE stream = findChild(bdmv, "STREAM");
                UDF_NODE clipinf = findChild(bdmv, "CLIPINF");
                if (stream != null && numDummy > 0)
                {
                    DUMMY_SERIAL_FRAGMENTS serials = new DUMMY_SERIAL_FRAGMENTS();
                    List<UDF_NODE> clpis = new List<UDF_NODE>();
                    int serial;
                    foreach (UDF_NODE node in stream.children)
                    {
                        if (int.TryParse(node.strName.Split('.')[0], out serial))
                            serials.maskAt(serial);
                    }
                    if (clipinf != null)
                    {
                        foreach (UDF_NODE node in clipinf.children)
                        {
                            if (int.TryParse(node.strName.Split('.')[0], out serial))
                                serials.maskAt(serial);
                            if (!node.isDirectory)
                                clpis.Add(node);
                        }
                    }
                    Random rnd = new Random();
                    serial = firstDummySerial;
                    for (int i = 0; i < numDummy; i++, serial++)
                    {
                        if (!serials.getNextAt(ref serial))
                        {
                            log("no free serial for dummy {0}", new object[] { i });
                            return ErrorCode.ERR_UDF_BD_INSUFFICIENT_FILENAME_SEQ_NUM;
                        }
                        UInt64 lenMB = (UInt64)lenDummyMax;
                        if (randomDummyLength && lenDummyStep > 0)
                        {
                            lenMB = (UInt64)(lenDummyMin + lenDummyStep * rnd.Next(0, (lenDummyMax - lenDummyMin) / lenDummyStep + 1));
                        }
                        addDummy(stream, String.Format("{0:D5}.m2ts", serial), Math.Min(lenMB * BD_SEC_IN_MB, secGapFront) * UDF_SEC_SIZE, new List<UDF_ALLOCATION>());
                        if (clpis.Count > 0 && intervalDummyCLPI > 0 && i % intervalDummyCLPI == 0)
                        {
                            UDF_NODE clpi = clpis[i / intervalDummyCLPI % clpis.Count];
                            addDummy(clipinf, String.Format("{0:D5}.clpi", serial), clpi.lenData, clpi.allocations).isCLPIDummy = true;
                        }
                    }
                    sortChildren(stream);
                    if (clipinf != null)
                        sortChildren(clipinf);
                }
                layout();
                log("protection: gaps {0}+{1} sectors, {2} dummies, {3} sectors", new object[] { secGapFront, secGapRear, dummyNodes.Count, secTotalNew });
            }
            catch (Exception e)
            {
                log("err = {0}", new object[] { e.Message });
                return ErrorCode.ERR_UDF_BD_SETPROPARA_UNHANDLED_EXCEPTION;
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Writes the protected image: volume structures, metadata and its mirror, the front gap, the
        /// file data (when writeFileData) and the rear gap. lenProcessedFileData follows the sectors
        /// written.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ErrorCode create(Stream instream, Stream outstream, bool writeFileData, BackgroundWorker bwConvert)
        {
            try
            {
                myInStream = instream;
                myOutStream = outstream;
                if (secTotalNew == 0)
                {
                    layout();
                }
                targetSize = (long)(secTotalNew * UDF_SEC_SIZE);
                lenProcessedFileData = 0;

                byte[] head = new byte[(BD_PARTITION_START + UDF_SEC_IN_BLOCK) * UDF_SEC_SIZE];
                writeVolume(head);
                byte[] meta = new byte[secMetadata * UDF_SEC_SIZE];
                writeMetadata(meta);
                outstream.Position = 0;
                if (!myForm.Write_Stream(outstream, head, 0, head.Length) ||
                    !myForm.Write_Stream(outstream, meta, 0, meta.Length) ||
                    !myForm.Write_Stream(outstream, meta, 0, meta.Length) ||
                    !writeZero(secGapFront))
                {
                    return ErrorCode.ERR_UDF_BD_WRITE_STREAM_FAIL;
                }

                byte[] buf = new byte[64 * 1024];
                foreach (UDF_NODE node in nodesNew)
                {
                    if (node.isDirectory || node.isDummy)
                        continue;
                    if ((UInt64)outstream.Position != (BD_PARTITION_START + node.offDataNew) * UDF_SEC_SIZE)
                    {
                        log("wrong target LSN for {0}", new object[] { node.strName });
                        return ErrorCode.ERR_UDF_BD_WRONG_CALCULATED_TARGET_LSN;
                    }
                    if (!writeFileData)
                    {
                        outstream.Position += (long)(node.secDataNew * UDF_SEC_SIZE);
                        continue;
                    }
                    for (UInt64 pos = 0; pos < node.lenData; pos += (UInt64)buf.Length)
                    {
                        if (bwConvert.CancellationPending)
                        {
                            return ErrorCode.ERR_UDF_BD_USER_ABORT;
                        }
                        int len = (int)Math.Min((UInt64)buf.Length, node.lenData - pos);
                        Array.Clear(buf, 0, buf.Length);
                        if (!readFile(node, false, pos, buf, len))
                        {
                            log("read error {0}", new object[] { node.strName });
                            logReadErrorFile(node.strName, false);
                            return ErrorCode.ERR_UDF_BD_READ_STREAM_FAIL;
                        }
                        int lenSec = (len + (int)UDF_SEC_SIZE - 1) / (int)UDF_SEC_SIZE;
                        if (!myForm.Write_Stream(outstream, buf, 0, lenSec * (int)UDF_SEC_SIZE))
                        {
                            return ErrorCode.ERR_UDF_BD_WRITE_STREAM_FAIL;
                        }
                        lenProcessedFileData = (UInt64)outstream.Position / UDF_SEC_SIZE;
                    }
                }
                byte[] anchor = new byte[UDF_SEC_SIZE];
                writeAnchor(anchor, 0, (UInt32)(secTotalNew - 1));
                if (!writeZero(secGapRear) || !myForm.Write_Stream(outstream, anchor, 0, anchor.Length))
                {
                    return ErrorCode.ERR_UDF_BD_WRITE_STREAM_FAIL;
                }
                outstream.Flush();
            }
            catch (Exception e)
            {
                log("err = {0}", new object[] { e.Message });
                return ErrorCode.ERR_UDF_BD_CREATE_UNHANDLED_EXCEPTION;
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Mounts the written image and compares its tree with the source tree (names, kinds, sizes;
        /// the data too when verifyFileData, except the dummies') and its metadata with the mirror copy.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public new ErrorCode verify(Stream instream, Stream outstream, bool verifyFileData, BackgroundWorker bwConvert)
        {
            try
            {
                myInStream = instream;
                myOutStream = outstream;
                lenProcessedFileData = 0;
                UDF_BD dst = new UDF_BD();
                target = dst;
                ISOType dstType = new ISOType();
                dstType.size = (long)(getCurrTotalLength() * UDF_SEC_SIZE);
                ErrorCode ret = dst.mount(outstream, myForm, dstType);
                if (ret != ErrorCode.ERR_OK)
                {
                    log("mount() fail {0}", new object[] { ret });
                    return ret == ErrorCode.ERR_UDF_BD_READ_STREAM_FAIL ? ErrorCode.ERR_UDF_BD_READ_DSTREAM_FAIL : ret;
                }
                ret = verifyDirectory(directories[0], dst, dst.directories[0], verifyFileData, bwConvert);
                if (ret != ErrorCode.ERR_OK)
                {
                    return ret;
                }
                if (dst.metadataAllocations.Count > 0)
                {
                    byte[] meta = new byte[secMetadata * UDF_SEC_SIZE];
                    byte[] mirror = new byte[meta.Length];
                    outstream.Position = (long)(dst.metadataAllocations[0].start * UDF_SEC_SIZE);
                    if (!myForm.Read_DStream(outstream, meta, 0, meta.Length) || !myForm.Read_DStream(outstream, mirror, 0, mirror.Length))
                    {
                        return ErrorCode.ERR_UDF_BD_READ_DSTREAM_FAIL;
                    }
                    if (!UTILITY.compareBuffer(meta, mirror, 0, meta.Length))
                    {
                        log("metadata mirror differs");
                        return ErrorCode.ERR_UDF_BD_VERIFY_FAIL_MIRRORMETA;
                    }
                }
                lenProcessedFileData = secTotalNew;
            }
            catch (Exception e)
            {
                log("err = {0}", new object[] { e.Message });
                return ErrorCode.ERR_UDF_BD_VERIFY_UNHANDLED_EXCEPTION;
            }
            return ErrorCode.ERR_OK;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        ErrorCode verifyDirectory(UDF_NODE dir1, UDF_BD dst, UDF_NODE dir2, bool verifyFileData, BackgroundWorker bwConvert)
        {
            if (dir1.children.Count != dir2.children.Count)
            {
                log("child count of directory does not equal [{0}] [{1}]", new object[] { dir1.strName, dir2.strName });
                return ErrorCode.ERR_UDF_BD_VERIFY_FAIL_DIRECTORY;
            }
            byte[] buf1 = new byte[64 * 1024];
            byte[] buf2 = new byte[64 * 1024];
            for (int i = 0; i < dir1.children.Count; i++)
            {
                UDF_NODE file1 = dir1.children[i];
                UDF_NODE file2 = dir2.children[i];
                if (!string.Equals(file1.strName, file2.strName, StringComparison.OrdinalIgnoreCase) || file1.isDirectory != file2.isDirectory)
                {
                    log("fail to compare, [{0}]/[{1}] mismatch", new object[] { file1.strName, file2.strName });
                    return ErrorCode.ERR_UDF_BD_VERIFY_FAIL_DIRECTORY;
                }
                if (file1.isDirectory)
                {
                    ErrorCode ret = verifyDirectory(file1, dst, file2, verifyFileData, bwConvert);
                    if (ret != ErrorCode.ERR_OK)
                        return ret;
                    continue;
                }
                if (file1.lenData != file2.lenData)
                {
                    log("file size differs {0}", new object[] { file1.strName });
                    return ErrorCode.ERR_UDF_BD_VERIFY_FAIL_FILEDATA;
                }
                if (!verifyFileData || file1.isDummy)
                    continue;
                for (UInt64 pos = 0; pos < file1.lenData; pos += (UInt64)buf1.Length)
                {
                    if (bwConvert.CancellationPending)
                    {
                        return ErrorCode.ERR_UDF_BD_USER_ABORT;
                    }
                    int len = (int)Math.Min((UInt64)buf1.Length, file1.lenData - pos);
                    if (!readFile(file1, false, pos, buf1, len))
                    {
                        logReadErrorFile(file1.strName, false);
                        return ErrorCode.ERR_UDF_BD_READ_STREAM_FAIL;
                    }
                    if (!dst.readFile(file2, true, pos, buf2, len))
                    {
                        logReadErrorFile(file2.strName, true);
                        return ErrorCode.ERR_UDF_BD_READ_DSTREAM_FAIL;
                    }
                    if (!UTILITY.compareBuffer(buf1, buf2, 0, len))
                    {
                        log("file data differs {0}, byte {1}", new object[] { file1.strName, pos });
                        return ErrorCode.ERR_UDF_BD_VERIFY_FAIL_FILEDATA;
                    }
                    lenProcessedFileData += (UInt64)(len + (int)UDF_SEC_SIZE - 1) / UDF_SEC_SIZE;
                }
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Reads len bytes from byte pos of a file's data through its extents (embedded data has a
        /// non-zero offset inside its sector), whole sectors at a time.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        bool readFile(UDF_NODE file, bool isTarget, UInt64 pos, byte[] buf, int len)
        {
            int done = 0;
            foreach (UDF_ALLOCATION alloc in file.allocations)
            {
                if (done == len)
                    break;
                if (pos >= alloc.lenByte)
                {
                    pos -= alloc.lenByte;
                    continue;
                }
                int n = (int)Math.Min((UInt64)(len - done), alloc.lenByte - pos);
                UInt64 first = alloc.offset + pos;
                byte[] sectors = new byte[(first % UDF_SEC_SIZE + (UInt64)n + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE * UDF_SEC_SIZE];
                myInStream.Position = (long)((alloc.start + first / UDF_SEC_SIZE + ISOStart) * UDF_SEC_SIZE);
                if (!(isTarget ? myForm.Read_DStream(myInStream, sectors, 0, sectors.Length) : myForm.Read_Stream(myInStream, sectors, 0, sectors.Length)))
                    return false;
                Buffer.BlockCopy(sectors, (int)(first % UDF_SEC_SIZE), buf, done, n);
                done += n;
                pos = 0;
            }
            return done == len;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        bool writeZero(UInt64 lenSec)
        {
            byte[] zero = new byte[64 * 1024];
            for (UInt64 n = 0; n < lenSec; n += UDF_SEC_IN_BLOCK)
            {
                if (!myForm.Write_Stream(myOutStream, zero, 0, (int)(Math.Min(UDF_SEC_IN_BLOCK, lenSec - n) * UDF_SEC_SIZE)))
                    return false;
                lenProcessedFileData = (UInt64)myOutStream.Position / UDF_SEC_SIZE;
            }
            return true;
        }

        static UDF_NODE findChild(UDF_NODE dir, String name)
        {
            return dir == null ? null : dir.children.Find(c => string.Equals(c.strName, name, StringComparison.OrdinalIgnoreCase));
        }

        // The order UDF_DVD's arrange gives a folder: directories first, then names.
        static void sortChildren(UDF_NODE dir)
        {
            dir.children.Sort(delegate (UDF_NODE cd1, UDF_NODE cd2)
            {
                if (cd1.isDirectory != cd2.isDirectory)
                    return cd1.isDirectory ? -1 : 1;
                return String.Compare(cd1.strName, cd2.strName);
            });
        }

        UDF_NODE addDummy(UDF_NODE dir, String name, UInt64 lenData, List<UDF_ALLOCATION> allocations)
        {
            UDF_NODE node = new UDF_NODE();
            node.strName = name;
            node.lenData = lenData;
            node.allocations = allocations;
            node.parent = dir;
            node.isDummy = true;
            node.uniqueID = currUniqueID++;
            dir.children.Add(node);
            dummyNodes.Add(node);
            return node;
        }

        static ErrorCode toBDErrorCode(ErrorCode code)
        {
            switch (code)
            {
                case ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL:
                case ErrorCode.ERR_ISO_READ_STREAM_FAIL: return ErrorCode.ERR_UDF_BD_READ_STREAM_FAIL;
                case ErrorCode.ERR_UDF_DVD_WRONG_TAG_ID: return ErrorCode.ERR_UDF_BD_WRONG_TAG_ID;
                case ErrorCode.ERR_UDF_DVD_UNSUPPORTED_PARTITION_TYPE: return ErrorCode.ERR_UDF_BD_UNSUPPORTED_PARTITION_TYPE;
                case ErrorCode.ERR_UDF_DVD_UNSUPPORTED_ICB_STRATEGY: return ErrorCode.ERR_UDF_BD_UNSUPPORTED_ICB_STRATEGY;
                case ErrorCode.ERR_UDF_DVD_INVALID_ICB_AD_TYPE: return ErrorCode.ERR_UDF_BD_INVALID_ICB_AD_TYPE;
                case ErrorCode.ERR_UDF_DVD_INVALID_LAST_AD: return ErrorCode.ERR_UDF_BD_INVALID_LAST_AD;
                case ErrorCode.ERR_UDF_DVD_DIR_NO_ALLOCATIONS: return ErrorCode.ERR_UDF_BD_DIR_NO_ALLOCATIONS;
                case ErrorCode.ERR_ISO_NO_VALID_VOLUME: return ErrorCode.ERR_UDF_BD_NO_VALID_VOLUME;
                default: return ErrorCode.ERR_UDF_BD_MOUNT_UNHANDLED_EXCEPTION;
            }
        }

        //
        // layout of the protected image
        //
        [MethodImpl(MethodImplOptions.NoInlining)]
        void layout()
        {
            nodesNew.Clear();
            collect(directories[0]);
            // metadata block 0 holds the file set descriptor, block 1 its terminating descriptor
            UInt64 meta = 2;
            foreach (UDF_NODE node in nodesNew)
            {
                node.secICBNew = meta++;
                if (node.isDirectory)
                {
                    node.offDataNew = meta;
                    node.secDataNew = ((UInt64)buildFIDs(node).Length + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE;
                    meta += node.secDataNew;
                }
            }
            secMetadata = (meta + UDF_SEC_IN_BLOCK - 1) / UDF_SEC_IN_BLOCK * UDF_SEC_IN_BLOCK;
            UInt64 lbnGapFront = UDF_SEC_IN_BLOCK + 2 * secMetadata;
            UInt64 lbn = lbnGapFront + secGapFront;
            foreach (UDF_NODE node in nodesNew)
            {
                if (node.isDirectory)
                    continue;
                node.secDataNew = (node.lenData + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE;
                if (!node.isDummy)
                {
                    node.offDataNew = lbn;
                    lbn += node.secDataNew;
                }
            }
            foreach (UDF_NODE node in dummyNodes)
            {
                // a dummy CLPI shares the data of the real CLPI it copies; a dummy M2TS lies in the front gap
                UDF_NODE real = node.isCLPIDummy ? node.parent.children.Find(c => !c.isDummy && c.allocations == node.allocations) : null;
                node.offDataNew = real != null ? real.offDataNew : lbnGapFront;
            }
            lenPartition = lbn + secGapRear;
            secTotalNew = BD_PARTITION_START + lenPartition + 1;
        }

        void collect(UDF_NODE dir)
        {
            nodesNew.Add(dir);
            foreach (UDF_NODE node in dir.children)
            {
                if (node.isDirectory)
                    collect(node);
                else
                    nodesNew.Add(node);
            }
        }

        //
        // UDF 2.50 structures of the protected image
        //
        [MethodImpl(MethodImplOptions.NoInlining)]
        unsafe void writeVolume(byte[] buf)
        {
            String[] vrs = { UDF_BEA_ID, UDF_NSR_ID_2, UDF_TEA_ID };
            for (int i = 0; i < vrs.Length; i++)
            {
                fixed (byte* p = &buf[(16 + i) * (int)UDF_SEC_SIZE])
                {
                    UTILITY.convertStr2BytePtr(p + 1, vrs[i]);
                    p[6] = 1;
                }
            }
            writeVDS(buf, BD_MAIN_VDS);
            writeVDS(buf, BD_RESERVE_VDS);

            int off = (int)(BD_LVID * UDF_SEC_SIZE);
            int numDirs = nodesNew.FindAll(n => n.isDirectory).Count;
            fixed (byte* p = &buf[off])
            {
                LogicalVolumeIntegrityDescriptor* lvid = (LogicalVolumeIntegrityDescriptor*)p;
                lvid->integrityType = (UInt32)INTEGRITY_TYPE.INTEGRITY_TYPE_CLOSE;
                ((LogicalVolumeHeaderDescriptor*)&lvid->logicalVolumeContentsUse)->uniqueID = 16 + (UInt64)nodesNew.Count;
                lvid->numPartitions = 2;
                lvid->lenImplementationUse = (UInt32)sizeof(LogicalVolumeIntegrityImplementationUse);
                UInt32* table = (UInt32*)(p + sizeof(LogicalVolumeIntegrityDescriptor));
                table[2] = (UInt32)lenPartition;            // size table: physical, metadata
                table[3] = (UInt32)secMetadata;
                LogicalVolumeIntegrityImplementationUse* iu = (LogicalVolumeIntegrityImplementationUse*)(table + 4);
                iu->numFiles = (UInt32)(nodesNew.Count - numDirs);
                iu->numDirs = (UInt32)numDirs;
                iu->minUDFReadRevision = iu->minUDFWriteRevision = iu->maxUDFWriteRevision = BD_UDF_REVISION;
            }
            setTag(buf, off, TAG_IDENTIFIER.TAG_IDENTIFIER_LOGIC_VOL_INTI_DESC, BD_LVID, sizeof(LogicalVolumeIntegrityDescriptor) + 16 + sizeof(LogicalVolumeIntegrityImplementationUse));
            setTag(buf, off + (int)UDF_SEC_SIZE, TAG_IDENTIFIER.TAG_IDENTIFIER_TERMI_DESC, BD_LVID + 1, 512);
            writeAnchor(buf, (int)(UDF_ANCHOR_POINTER_LBA_1 * UDF_SEC_SIZE), UDF_ANCHOR_POINTER_LBA_1);

            // metadata file and mirror file entries, partition blocks 0 and 1
            for (UInt32 i = 0; i < 2; i++)
            {
                off = (int)((BD_PARTITION_START + i) * UDF_SEC_SIZE);
                fixed (byte* p = &buf[off])
                {
                    ExtendedFileEntry* efe = (ExtendedFileEntry*)p;
                    setEntry(efe, (Byte)(i == 0 ? ICB_FILE_TYPE.ICB_FILE_TYPE_METADATA_FILE : ICB_FILE_TYPE.ICB_FILE_TYPE_METADATA_MIR_FILE), ICB_FLAGS_SHORT_ALLOC_DESC, secMetadata * UDF_SEC_SIZE, 0);
                    short_ad* ad = (short_ad*)(p + sizeof(ExtendedFileEntry));
                    ad->extentLength = (UInt32)(secMetadata * UDF_SEC_SIZE);
                    ad->extentPosition = (UInt32)(UDF_SEC_IN_BLOCK + i * secMetadata);
                    efe->lenAllocationDescriptors = (UInt32)sizeof(short_ad);
                }
                setTag(buf, off, TAG_IDENTIFIER.TAG_IDENTIFIER_EXTENDED_FILE_ENTRY, i, sizeof(ExtendedFileEntry) + sizeof(short_ad));
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        unsafe void writeVDS(byte[] buf, UInt32 sec)
        {
            int off = (int)(sec * UDF_SEC_SIZE);
            int size = (int)UDF_SEC_SIZE;
            fixed (byte* p = &buf[off])
            {
                PrimaryVolumeDescriptor* pvd = (PrimaryVolumeDescriptor*)p;
                setDString(&pvd->volumeIdentifier.FixedElementField, 32, myVolumeID);
                pvd->volumeSequenceNumber = pvd->maxVolumeSequenceNumber = 1;
                pvd->interchangeLevel = 2;
                pvd->maxInterchangeLevel = 3;
                pvd->characterSetList = pvd->maxCharacterSetList = 1;
                setDString(&pvd->volumeSetIdentifier.FixedElementField, 128, myVolumeID);
                putCharspec(&pvd->descriptorCharacterSet);
                putCharspec(&pvd->explanatoryCharacterSet);

                PartitionDescriptor* pd = (PartitionDescriptor*)(p + size);
                pd->volumeDescriptorSequenceNumber = 1;
                pd->partitionFlag = 1;
                putEntity(&pd->partitionContents, "+NSR03", 0);
                pd->accessType = (UInt32)PARTITION_ACCESS_TYPE.PARTITION_ACCESS_TYPE_READONLY;
                pd->partitionStartingLocation = (UInt32)BD_PARTITION_START;
                pd->partitionLength = (UInt32)lenPartition;

                LogicalVolumeDescriptor* lvd = (LogicalVolumeDescriptor*)(p + 2 * size);
                lvd->volumeDescriptorSequenceNumber = 2;
                putCharspec(&lvd->descriptorCharacterSet);
                setDString(&lvd->logicalVolumeIdentifier.FixedElementField, 128, myVolumeID);
                lvd->logicalBlockSize = (UInt32)UDF_SEC_SIZE;
                putEntity(&lvd->domainIdentifier, BD_DOMAIN_ID, BD_UDF_REVISION);
                lvd->logicalVolumeContentsUse.extentLength = (UInt32)UDF_SEC_SIZE;   // file set descriptor, metadata block 0
                lvd->logicalVolumeContentsUse.extentLocation.partitionReferenceNumber = 1;
                lvd->numPartitionMaps = 2;
                lvd->mapTableLength = (UInt32)(sizeof(PartitionMapType1) + sizeof(PartitionMapMetadata));
                lvd->integritySequenceExtent.length = 2 * (UInt32)UDF_SEC_SIZE;
                lvd->integritySequenceExtent.location = BD_LVID;
                PartitionMapType1* map1 = (PartitionMapType1*)(p + 2 * size + sizeof(LogicalVolumeDescriptor));
                map1->partitionMapType = PARTITION_MAP_TYPE_ONE;
                map1->partitionMapLength = (Byte)sizeof(PartitionMapType1);
                map1->volumeSequenceNumber = 1;
                PartitionMapMetadata* map2 = (PartitionMapMetadata*)(map1 + 1);
                map2->partitionMapType = PARTITION_MAP_TYPE_TWO;
                map2->partitionMapLength = (Byte)sizeof(PartitionMapMetadata);
                putEntity(&map2->partitionTypeIdentifier, BD_METADATA_ID, BD_UDF_REVISION);
                map2->volumeSequenceNumber = 1;
                map2->metadataFileLocation = 0;
                map2->metadataMirrorLocation = 1;
                map2->metadataBitmapLocation = 0xFFFFFFFF;
                map2->allocationUnitSize = (UInt32)UDF_SEC_IN_BLOCK;
                map2->allignmentUnitSize = (UInt16)UDF_SEC_IN_BLOCK;
                map2->flags = 1;                                                      // mirror holds its own copy

                UnallocatedSpaceDescriptor* usd = (UnallocatedSpaceDescriptor*)(p + 3 * size);
                usd->volumeDescriptorSequenceNumber = 3;
            }
            setTag(buf, off, TAG_IDENTIFIER.TAG_IDENTIFIER_PRIMARY_VOL_DESC, sec, 512);
            setTag(buf, off + size, TAG_IDENTIFIER.TAG_IDENTIFIER_PARTITION_DESC, sec + 1, 512);
            setTag(buf, off + 2 * size, TAG_IDENTIFIER.TAG_IDENTIFIER_LOGIC_VOL_DESC, sec + 2, sizeof(LogicalVolumeDescriptor) + sizeof(PartitionMapType1) + sizeof(PartitionMapMetadata));
            setTag(buf, off + 3 * size, TAG_IDENTIFIER.TAG_IDENTIFIER_UNALLOC_SPACE_DESC, sec + 3, sizeof(UnallocatedSpaceDescriptor));
            setTag(buf, off + 4 * size, TAG_IDENTIFIER.TAG_IDENTIFIER_TERMI_DESC, sec + 4, 512);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        unsafe void writeAnchor(byte[] buf, int off, UInt32 sec)
        {
            fixed (byte* p = &buf[off])
            {
                AnchorDescriptorPointer* avdp = (AnchorDescriptorPointer*)p;
                avdp->mainVolumeExtent.length = avdp->reserveVolumeExtent.length = 16 * (UInt32)UDF_SEC_SIZE;
                avdp->mainVolumeExtent.location = BD_MAIN_VDS;
                avdp->reserveVolumeExtent.location = BD_RESERVE_VDS;
            }
            setTag(buf, off, TAG_IDENTIFIER.TAG_IDENTIFIER_ANCHOR_POINTER, sec, 512);
        }

        /// <summary>
        /// The metadata partition: file set descriptor, then for every node its extended file entry
        /// and, for a directory, its file identifiers.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        unsafe void writeMetadata(byte[] buf)
        {
            fixed (byte* p = buf)
            {
                FileSetDescriptor* fsd = (FileSetDescriptor*)p;
                fsd->interchangeLevel = fsd->maxInterchangeLevel = 3;
                fsd->characterSetList = fsd->maxCharacterSetList = 1;
                putCharspec(&fsd->logicalVolumeIdentifierCharacterSet);
                setDString(&fsd->logicalVolumeIdentifier.FixedElementField, 128, myVolumeID);
                putCharspec(&fsd->fileSetCharacterSet);
                setDString(&fsd->fileSetIdentifier.FixedElementField, 32, myVolumeID);
                fsd->rootDirectoryICB.extentLength = (UInt32)UDF_SEC_SIZE;
                fsd->rootDirectoryICB.extentLocation.logicalBlockNumber = (UInt32)directories[0].secICBNew;
                fsd->rootDirectoryICB.extentLocation.partitionReferenceNumber = 1;
                putEntity(&fsd->domainIdentifier, BD_DOMAIN_ID, BD_UDF_REVISION);
            }
            setTag(buf, 0, TAG_IDENTIFIER.TAG_IDENTIFIER_FILE_SET_DESC, 0, 512);
            setTag(buf, (int)UDF_SEC_SIZE, TAG_IDENTIFIER.TAG_IDENTIFIER_TERMI_DESC, 1, 512);

            for (int i = 0; i < nodesNew.Count; i++)
            {
                UDF_NODE node = nodesNew[i];
                int off = (int)(node.secICBNew * UDF_SEC_SIZE);
                int lenAD;
                byte[] fids = node.isDirectory ? buildFIDs(node) : null;
                fixed (byte* p = &buf[off])
                {
                    ExtendedFileEntry* efe = (ExtendedFileEntry*)p;
                    if (node.isDirectory)
                    {
                        setEntry(efe, (Byte)ICB_FILE_TYPE.ICB_FILE_TYPE_DIRECTORY, ICB_FLAGS_SHORT_ALLOC_DESC, (UInt64)fids.Length, uniqueIDOf(node));
                        efe->fileLinkCount = (UInt16)(1 + node.children.FindAll(c => c.isDirectory).Count);
                        short_ad* ad = (short_ad*)(p + sizeof(ExtendedFileEntry));
                        ad->extentLength = (UInt32)fids.Length;
                        ad->extentPosition = (UInt32)node.offDataNew;
                        lenAD = sizeof(short_ad);
                    }
                    else
                    {
                        setEntry(efe, (Byte)ICB_FILE_TYPE.ICB_FILE_TYPE_SEQUENCE_BYTE, ICB_FLAGS_LONG_ALLOC_DESC, node.lenData, uniqueIDOf(node));
                        long_ad* ad = (long_ad*)(p + sizeof(ExtendedFileEntry));
                        lenAD = 0;
                        for (UInt64 pos = 0; pos < node.lenData; pos += UDF_MAX_EXTENT_BYTE_SIZE, ad++)
                        {
                            ad->extentLength = (UInt32)Math.Min(UDF_MAX_EXTENT_BYTE_SIZE, node.lenData - pos);
                            ad->extentLocation.logicalBlockNumber = (UInt32)(node.offDataNew + pos / UDF_SEC_SIZE);
                            lenAD += sizeof(long_ad);
                        }
                    }
                    efe->lenAllocationDescriptors = (UInt32)lenAD;
                }
                setTag(buf, off, TAG_IDENTIFIER.TAG_IDENTIFIER_EXTENDED_FILE_ENTRY, (UInt32)node.secICBNew, sizeof(ExtendedFileEntry) + lenAD);
                if (fids != null)
                {
                    Buffer.BlockCopy(fids, 0, buf, (int)(node.offDataNew * UDF_SEC_SIZE), fids.Length);
                }
            }
        }

        unsafe void setEntry(ExtendedFileEntry* efe, Byte fileType, UInt16 flags, UInt64 len, UInt64 uniqueID)
        {
            efe->icbTag.strategyType = 4;
            efe->icbTag.maxNumEntries = 1;
            efe->icbTag.fileType = fileType;
            efe->icbTag.flags = flags;
            efe->uid = efe->gid = 0xFFFFFFFF;
            efe->permissions = 0x14A5;                   // read (and execute for directories) for everyone
            efe->fileLinkCount = 1;
            efe->informationLength = efe->objectSize = len;
            efe->logicalBlocksRecorded = (len + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE;
            efe->uniqueID = uniqueID;
        }

        UInt64 uniqueIDOf(UDF_NODE node)
        {
            // the root has unique ID 0; 1 to 15 are reserved
            return node == directories[0] ? 0 : 15 + (UInt64)nodesNew.IndexOf(node);
        }

        /// <summary>
        /// A directory's file identifiers: the parent entry, then one per child, each padded to 4
        /// bytes; ICBs point at the metadata partition.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        unsafe byte[] buildFIDs(UDF_NODE dir)
        {
            MemoryStream ms = new MemoryStream();
            for (int i = -1; i < dir.children.Count; i++)
            {
                UDF_NODE node = i < 0 ? dir.parent : dir.children[i];
                byte[] name = i < 0 ? new byte[0] : encodeName(node.strName);
                byte[] fid = new byte[(sizeof(FileIdentifierDescriptor) + name.Length + 3) / 4 * 4];
                fixed (byte* p = fid)
                {
                    FileIdentifierDescriptor* f = (FileIdentifierDescriptor*)p;
                    f->fileVersionNumber = 1;
                    f->fileCharacteristics = (Byte)((node.isDirectory ? FILE_CHARACTERISTIC_DIRECTORY : 0) | (i < 0 ? FILE_CHARACTERISTIC_PARENT : 0));
                    f->lenFileIdentifier = (Byte)name.Length;
                    f->ICB.extentLength = (UInt32)UDF_SEC_SIZE;
                    f->ICB.extentLocation.logicalBlockNumber = (UInt32)node.secICBNew;
                    f->ICB.extentLocation.partitionReferenceNumber = 1;
                    ((ADImpUse*)&f->ICB.implementationUse)->uniqueID = (UInt32)uniqueIDOf(node);
                }
                Buffer.BlockCopy(name, 0, fid, sizeof(FileIdentifierDescriptor), name.Length);
                setTag(fid, 0, TAG_IDENTIFIER.TAG_IDENTIFIER_FILE_IDENTI_DESC, (UInt32)(dir.offDataNew + (UInt64)ms.Length / UDF_SEC_SIZE), fid.Length);
                ms.Write(fid, 0, fid.Length);
            }
            return ms.ToArray();
        }

        // OSTA CS0: 8 bits a character when every character fits, else 16 bits, high byte first
        static byte[] encodeName(String name)
        {
            bool wide = name.Any(ch => ch > 0xFF);
            byte[] bytes = wide ? System.Text.Encoding.BigEndianUnicode.GetBytes(name) : System.Text.Encoding.GetEncoding(28591).GetBytes(name);
            byte[] res = new byte[bytes.Length + 1];
            res[0] = wide ? OSTA_COMPRESS_ALGO_16_BITS : OSTA_COMPRESS_ALGO_8_BITS;
            Buffer.BlockCopy(bytes, 0, res, 1, bytes.Length);
            return res;
        }

        static unsafe void setDString(byte* p, int size, String str)
        {
            if (String.IsNullOrEmpty(str))
                return;
            byte[] name = encodeName(str);
            int len = Math.Min(name.Length, size - 1);
            for (int i = 0; i < len; i++)
                p[i] = name[i];
            p[size - 1] = (byte)len;
        }

        /// <summary>
        /// Fills a descriptor tag: CRC over the descriptor's bytes after the tag, then the checksum.
        /// </summary>
        static unsafe void setTag(byte[] buf, int off, TAG_IDENTIFIER id, UInt32 location, int lenDescriptor)
        {
            fixed (byte* p = &buf[off])
            {
                DescriptorTag* tag = (DescriptorTag*)p;
                tag->tagIdentifier = (UInt16)id;
                tag->descriptorVersion = 3;
                tag->tagSerialNumber = 1;
                tag->tagLocation = location;
                tag->descriptorCRCLength = (UInt16)(lenDescriptor - 16);
                tag->descriptorCRC = Crc16_ITU_T_V41.ComputeChecksum(buf, off + 16, lenDescriptor - 16);
                Byte sum = 0;
                for (int i = 0; i < 16; i++)
                {
                    if (i != 4)
                        sum += p[i];
                }
                tag->tagChecksum = sum;
            }
        }
    }
}
