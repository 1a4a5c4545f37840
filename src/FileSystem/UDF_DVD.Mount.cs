/*
 * Mounts a UDF DVD image, builds a sorted file tree, and checks copied output against the source.
 * mount parses the UDF descriptors when the version read from the image is nonzero, always mounts
 * the ISO9660 side at ISOStart, detects a DVD-Video layout and then rebuilds the shared
 * directories and files lists through arrange. Later steps assume directories[0] is the root,
 * which is its own parent. createDummyFiles adds decoy title-set nodes that share a real file's
 * ICB and allocation list. verifyFile reads each file pair from myInStream and myOutStream,
 * patches VOB navigation bytes from VOBU_NAV_V before comparing, and adds to lenProcessedFileData.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using DVD_Protection;
using System.Management;
using System.ComponentModel;

namespace FileSystem
{
    partial class UDF_DVD : UDF
    {
        /// <summary>
        /// Compares a source node with its output node and returns the first failure found. The
        /// size check always runs; data is compared only when verifyFileData is set. IFO and BUP
        /// files in the root VIDEO_TS folder, and all other files, go through separate paths.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        ErrorCode verifyFile(UDF_NODE file1, UDF_NODE file2, bool verifyFileData, BackgroundWorker bwConvert)
        {
            // Sizes are checked even when data verification is off, so a truncated output fails
            // either way.
            if (file1.lenData != file2.lenData)
            {
                log("檔案大小不同 {0}", new object[] { file1.strName });
                return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_FILEDATA;
            }
			
            // Without data verification nothing is added to lenProcessedFileData.
            if (!verifyFileData)
            {
                return ErrorCode.ERR_OK;
            }
			
            // Dummy nodes are not read back. Only those whose names contain VIDEO_TS/VIDEO_TS.VOB
            // or VIDEO_TS/VIDEO_TS.BUP count their secDataNew as processed.
            if (file1.isDummy)
            {
                if (file1.strName.ToUpper().Contains("VIDEO_TS/VIDEO_TS.VOB") || file1.strName.ToUpper().Contains("VIDEO_TS/VIDEO_TS.BUP"))
                {
                    lenProcessedFileData += file1.secDataNew;
                }
                return ErrorCode.ERR_OK;
            }
            // In the root VIDEO_TS folder, VIDEO_TS.IFO and VIDEO_TS.BUP are compared whole from
            // their first allocation. The expected bytes may be a rewritten copy held in
            // IFO_DATA_V rather than the source data.
            if (isDVDVIDEO && file1.parent.parent == directories[0] && file1.parent.strName.ToUpper() == "VIDEO_TS")
            {
                if (file1.strName.ToUpper().Contains("VIDEO_TS.IFO") || file1.strName.ToUpper().Contains("VIDEO_TS.BUP"))
                {
                    // A rewritten entry matches when its position equals the node's full name;
                    // only the first match is used.
                    List<IFO_V> rewritten = IFO_DATA_V.FindAll(delegate (IFO_V cs)
                    {
                        return cs.position == file1.strName;
                    });
                    byte[] readbytes;
                    if (rewritten.Count == 0)
                    {
                        // The buffer is rounded up to whole sectors. For a 2048-byte sector and
                        // lenData 3000: (3000 + 2047) / 2048 * 2048 = 4096.
                        readbytes = new byte[(file1.lenData + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE * UDF_SEC_SIZE];
                        // Source sectors are offset by ISOStart and output sectors by lenHeader
                        // before being turned into byte positions.
                        myInStream.Position = (long)(file1.allocations[0].start + ISOStart) * (long)UDF_SEC_SIZE;
                        if (!myForm.Read_Stream(myInStream, readbytes, 0, readbytes.Length))
                        {
                            log("讀取原始檔案時發生錯誤 {0}, LSN {1}", new object[] { file1.strName, file1.allocations[0].start + ISOStart });
                            logReadErrorFile(file1.strName, false);
                            return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
                        }
                    }
                    else
                    {
                        readbytes = rewritten[0].data;
                    }
                    byte[] readbytes2;
                    readbytes2 = new byte[(file2.lenData + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE * UDF_SEC_SIZE];
                    myOutStream.Position = (long)(file2.allocations[0].start + lenHeader) * (long)UDF_SEC_SIZE;
                    if (!myForm.Read_DStream(myOutStream, readbytes2, 0, readbytes2.Length))
                    {
                        log("讀取輸出檔案時發生錯誤 {0}, LSN {1}", new object[] { file2.strName, file2.allocations[0].start + lenHeader });
                        logReadErrorFile(file2.strName, true);
                        return ErrorCode.ERR_UDF_DVD_READ_DSTREAM_FAIL;
                    }
                    // Only lenData bytes are compared, so padding in the last sector does not
                    // affect the result.
                    if (!UTILITY.compareBuffer(readbytes, readbytes2, 0, (int)file1.lenData))
                    {
                        log("檔案資料不同 {0}", new object[] { file1.strName });
                        return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_FILEDATA;

                    }

                    lenProcessedFileData += file1.secDataNew;
                    // A node flagged both protected and last VOB also counts the protect extent
                    // plus two reserve areas.
                    if (file1.isProtected && file1.isLastVOB)
                    {
                        lenProcessedFileData += ProtectVTSExtent + 2 * ProtectVTSReserve;
                    }
                   
                    return ErrorCode.ERR_OK;
                }
            }
            // General path: both files' allocation lists are walked in parallel in chunks of at
            // most 64 KiB, each list keeping its own extent index and offset.
            byte[] buf1, buf2;
            ulong read1, read2;
            int idx_file1, idx_file2;
            ulong offset_file1, offset_file2;
            ulong read;

            buf1 = new byte[64 * 1024];
            buf2 = new byte[64 * 1024];

            read1 = 0;
            read2 = 0;
            idx_file1 = 0;
            offset_file1 = 0;
            idx_file2 = 0;
            offset_file2 = 0;
            read = 0;
            // For an extended file only lenDataOld bytes are compared, and the output position is
            // pushed forward by lenDataOffset on every chunk.
            while (read1 < (file1.isExtended ? file1.lenDataOld : file1.lenData))
            {
                if (bwConvert.CancellationPending)
                {
                    return ErrorCode.ERR_UDF_DVD_USER_ABORT;
                }
                myInStream.Position = (long)(file1.allocations[idx_file1].start + ISOStart) * (long)UDF_SEC_SIZE + (long)offset_file1;
                myOutStream.Position = (long)(file2.allocations[idx_file2].start + lenHeader) * (long)UDF_SEC_SIZE + (long)offset_file2;
                if (file1.isExtended)
                {
                    myOutStream.Position += (long)file1.lenDataOffset;
                }

                // The chunk never crosses the end of the current extent in either file. With a
                // 100000-byte source extent and offset 65536, only 34464 bytes remain, so read
                // becomes 34464.
                read = 64 * 1024;
                if (read > file1.allocations[idx_file1].lenByte - offset_file1)
                {
                    read = file1.allocations[idx_file1].lenByte - offset_file1;
                }

                if (read > file2.allocations[idx_file2].lenByte - offset_file2)
                {
                    read = file2.allocations[idx_file2].lenByte - offset_file2;
                }

                // Both reads are rounded up to whole sectors, but the comparison below uses only
                // the exact read length.
                if (!myForm.Read_Stream(myInStream, buf1, 0, (int)((read + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE * UDF_SEC_SIZE)))
                {
                    log("讀取原始檔案時發生錯誤 {0}, LSN {1}", new object[] { file1.strName, myInStream.Position / (long)UDF_SEC_SIZE });
                    logReadErrorFile(file1.strName, false);
                    return ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL;
                }

                if (!myForm.Read_DStream(myOutStream, buf2, 0, (int)((read + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE * UDF_SEC_SIZE)))
                {
                    log("讀取輸出檔案時發生錯誤 {0}, LSN {1}", new object[] { file2.strName, myOutStream.Position / (long)UDF_SEC_SIZE });
                    logReadErrorFile(file2.strName, true);
                    return ErrorCode.ERR_UDF_DVD_READ_DSTREAM_FAIL;
                }

                // For real VOBs in the root VIDEO_TS folder, the output holds updated navigation
                // fields. The same changes are applied to the source buffer so that the two can
                // match.
                if (isDVDVIDEO && file1.parent.parent == directories[0] && file1.parent.strName.ToUpper() == "VIDEO_TS" && !file1.isDummy &&
                    file1.strName.ToUpper().Contains("VOB"))
                {
                    // currTargetLSN is the output sector where this chunk starts, including
                    // lenDataOffset. currSecLen is the chunk size in whole sectors, rounded down.
                    // For an allocation start of 1000, offset 4096, lenDataOffset 0 and 2048-byte
                    // sectors, currTargetLSN is 1002.
                    var chunk = new
                    {
                        file = file1,
                        currTargetLSN = (file2.allocations[idx_file2].start * UDF_SEC_SIZE + offset_file2 + file1.lenDataOffset) / UDF_SEC_SIZE,
                        currSecLen = read / UDF_SEC_SIZE
                    };
                    // Selects the VOBU records whose lsn lies in the half-open range from
                    // currTargetLSN to currTargetLSN + currSecLen.
                    var vobus = VOBU_NAV_V.FindAll(delegate (VOBU_V cs)
                    {
                        return chunk.currTargetLSN <= cs.lsn && cs.lsn < chunk.currTargetLSN + chunk.currSecLen;
                    });
                    for (int i = 0; i < vobus.Count; i++)
                    {
                        // The stored sector value is byte-swapped by changeEndian, then split into
                        // four bytes. It is written at offset 0x2d and/or 0x40b of that VOBU's
                        // sector in the chunk, depending on which flags are set.
                        byte[] new_sec = BitConverter.GetBytes(UTILITY.changeEndian(vobus[i].sec));
                        if (vobus[i].pci_sec_updated)
                        {
                            Buffer.BlockCopy(new_sec, 0, buf1, (int)((vobus[i].lsn - chunk.currTargetLSN) * UDF_SEC_SIZE + 0x2d), 4);
                        }
                        if (vobus[i].dsi_sec_updated)
                        {
                            Buffer.BlockCopy(new_sec, 0, buf1, (int)((vobus[i].lsn - chunk.currTargetLSN) * UDF_SEC_SIZE + 0x40b), 4);
                        }
                        // These flags only OR bits into the byte at offset 0x38; bits already set
                        // there are kept.
                        if (vobus[i].pci_puop_0x40_updated)
                        {
                            buf1[(int)((vobus[i].lsn - chunk.currTargetLSN) * UDF_SEC_SIZE + 0x38)] |= 0x40;
                        }
                        if (vobus[i].pci_puop_0x80_updated)
                        {
                            buf1[(int)((vobus[i].lsn - chunk.currTargetLSN) * UDF_SEC_SIZE + 0x38)] |= 0x80;
                        }
                        // A 648-byte replacement block is copied at offset 0xbb only when the flag
                        // is set and the block exists.
                        if (vobus[i].pci_btn_vm_cmd_updated && vobus[i].pci_btn != null)
                        {
                            Buffer.BlockCopy(vobus[i].pci_btn, 0, buf1, (int)((vobus[i].lsn - chunk.currTargetLSN) * UDF_SEC_SIZE + 0xbb), 648);
                        }
                    }
                }

                if (!UTILITY.compareBuffer(buf1, buf2, 0, (int)read))
                {

                    log("檔案資料不同 {0}, LSN {1}", new object[] { file1.strName, read1 });
                    return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_FILEDATA;
                }

                // Progress is counted in sectors, rounded up per chunk.
                read1 += read;
                lenProcessedFileData += (read + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE;

                offset_file1 += read;
                offset_file2 += read;

                // Once an extent is used up, that file moves to its next allocation. The two files
                // advance independently, so their extent boundaries need not line up.
                if (offset_file1 >= file1.allocations[idx_file1].lenByte)
                {
                    offset_file1 = 0;
                    idx_file1++;
                }

                if (offset_file2 >= file2.allocations[idx_file2].lenByte)
                {
                    offset_file2 = 0;
                    idx_file2++;
                }
            }
            // Substring(7, 1) is the character after the "VTS_nn_" prefix; for VTS_01_1.VOB it is
            // "1". A non-digit there makes Convert.ToInt32 throw FormatException. When it is 1,
            // the protect extent, both reserves and the original area are counted once.
            if (file1.isExtended && Convert.ToInt32(file1.strName.Substring(7, 1)) == 1)
            {
                lenProcessedFileData += ProtectVTSExtent + 2 * ProtectVTSReserve + ProtectVTSOriginal;
            }
            return ErrorCode.ERR_OK;
        }
        /// <summary>
        /// Stores the image size from the ISOType in mySize, then mounts with a new, empty log
        /// list.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ErrorCode mount(Stream stream, Form1 form, ISOType iso)
        {
            mySize = iso.size;
            return mount(stream, form, new List<String>());
        }
        /// <summary>
        /// Returns the first failing step's code. Any exception is logged and mapped to
        /// ERR_UDF_DVD_MOUNT_UNHANDLED_EXCEPTION.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private ErrorCode mount(Stream stream, Form1 form, List<String> log_list)
        {
            try
            {
                LogList = log_list;
                log("準備轉換 UDF 部分", new object[] { });

                myInStream = stream;
                myForm = form;

                ErrorCode ret = ErrorCode.ERR_OK;

                ret = parseVRS();
                if (ret != ErrorCode.ERR_OK)
                {
                    return ret;
                }
                // A zero mySrcVersion after parseVRS skips every UDF descriptor step; the tree
                // then comes from ISO9660 through sync2ISO9660.
                if (mySrcVersion != 0)
                {
                    ret = parseAP();
                    if (ret != ErrorCode.ERR_OK)
                    {
                        return ret;
                    }

                    ret = parseVDS();
                    if (ret != ErrorCode.ERR_OK)
                    {
                        return ret;
                    }

                    ret = parseFSD();
                    if (ret != ErrorCode.ERR_OK)
                    {
                        return ret;
                    }

                    // The root is its own parent, so parent.parent == directories[0] holds for
                    // entries one level below the root, such as files in /VIDEO_TS.
                    UDF_NODE rootDir = new UDF_NODE();

                    rootDir.isDirectory = true;
                    rootDir.locICB = locRootICB;
                    rootDir.strName = "/";
                    rootDir.parent = rootDir;

                    rootDir.uniqueID = 0;
                    directories.Add(rootDir);
                    ret = parseDirectory(rootDir);
                    if (ret != ErrorCode.ERR_OK)
                    {
                        return ret;
                    }
                }
                iso = new ISO9660_DVD();
                // The ISO9660 side is always mounted, but its error is returned only when there is
                // no UDF tree to fall back on.
                ret = iso.mount(myInStream, myForm, LogList, ISOStart);
                if (mySrcVersion == 0)
                {
                    if (ret != ErrorCode.ERR_OK)
                    {
                        return ret;
                    }

                    sync2ISO9660(iso);
                }
                // Detection must run before arrange, because arrange groups VOB files only when
                // isDVDVIDEO is set.
                getDVDStructureType();

                arrange();

                ISONumVTS = getVTSNo();
                ISONumMenuFile = getMenuFileNo();

               
                log("編號大小 {0}, 選選檔案 {1}", new object[] { ISONumVTS, ISONumMenuFile });
            }
            catch (Exception e)
            {
                log("未知的錯誤。{0}", new object[] { e.Message });
                return ErrorCode.ERR_UDF_DVD_MOUNT_UNHANDLED_EXCEPTION;

            }
            return ErrorCode.ERR_OK;
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private ErrorCode parseFile(UDF_NODE file)
        {
            // The ICB is read from the metadata partition for versions 0x250 and above and from
            // the physical partition otherwise; ERR_OK is returned either way.
            parseICB(mySrcVersion >= 0x250 ? idxMetadataPartition : idxPhyPartition, file.locICB, file.allocations, file);
            if (file.allocations.Count == 0)
            {
                return ErrorCode.ERR_OK;
            }

            return ErrorCode.ERR_OK;
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void arrange()
        {
            // With no root, the method returns and the existing files list is left as it is.
            // Otherwise both lists are cleared and refilled from the root down.
            if (directories.Count == 0)
            {
                return;
            }
            UDF_NODE root = directories[0];
            directories.Clear();
            files.Clear();
            directories.Add(root);

            arrange(directories[0]);
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void arrange(UDF_NODE dir)
        {
            // Children are ordered with directories first, then by name using the culture-aware
            // String.Compare.
            dir.children.Sort(
                delegate (UDF_NODE cd1, UDF_NODE cd2)
                {
                    if (cd1.isDirectory && !cd2.isDirectory)
                    {
                        return -1;
                    }
                    else if (!cd1.isDirectory && cd2.isDirectory)
                    {
                        return 1;
                    }
                    else
                    {
                        return String.Compare(cd1.strName, cd2.strName);
                    }
                }
            );
            bool is_video_ts_folder = isDVDVIDEO && dir.parent == directories[0] && dir.strName.ToUpper() == "VIDEO_TS";
            // Holds the pending VOB of the current name group. For VTS_01_0.VOB followed by
            // VTS_01_1.VOB, the first is added when the second arrives, and the second waits until
            // a file with a different six-character prefix or the end of the folder.
            UDF_NODE node_dvd_vob = null;
            for (int i = 0; i < dir.children.Count; i++)
            {
                if (mySysCoding != 0)
                {
                    dir.children[i].encoding = mySysCoding;
                }
                if (dir.children[i].isDirectory)
                {
                    directories.Add(dir.children[i]);
                }
                else
                {
                    if (is_video_ts_folder)
                    {
                        // The name is cut at ';' and uppercased. Names shorter than six characters
                        // make Substring throw, which mount's catch turns into an error code.
                        string strName = dir.children[i].strName.Split(';')[0].ToUpper();
                        List<string> name_parts = strName.Split('.').ToList();
                        if (node_dvd_vob != null)
                        {
                            if (String.Compare(name_parts[0].Substring(0, 6), node_dvd_vob.strName.Split('.')[0].Substring(0, 6), StringComparison.OrdinalIgnoreCase) != 0)
                            {
                                files.Add(node_dvd_vob);
                                node_dvd_vob = null;
                            }
                        }
                        if (name_parts.Count == 2 && String.Compare(name_parts[1], "VOB", StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            if (node_dvd_vob != null)
                            {
                                log("將重複的 VOB 檔案 {0} 替代為 {1}", new object[] { node_dvd_vob.strName, dir.children[i].strName });
                                files.Add(node_dvd_vob);
                            }

                            node_dvd_vob = dir.children[i];
                        }
                        else
                        {
                            files.Add(dir.children[i]);
                        }

                    }
                    else
                    {
                        files.Add(dir.children[i]);
                    }
                }
            }
            // Flushes the last pending VOB so that no VOB in the folder is dropped.
            if (is_video_ts_folder && node_dvd_vob != null)
            {
                files.Add(node_dvd_vob);
            }
            // Subfolders are recursed only after all of this folder's files are added, so files
            // lists a folder's own files before those of its subfolders.
            for (int i = 0; i < dir.children.Count; i++)
            {
                if (dir.children[i].isDirectory)
                {
                    arrange(dir.children[i]);
                }
            }

        }
        
        /// <summary>
        /// Marks the disc as DVD-Video only when VIDEO_TS and AUDIO_TS exist and every VIDEO_TS.VOB
        /// has at least one VTS_01_0.IFO with the same 6-character parent prefix. The lists
        /// returned by findNode are sorted in place.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void getDVDStructureType()
        {
            // Reset first so that any early return leaves the disc marked as not DVD-Video.
            isDVDVIDEO = false;
            if (findNode("VIDEO_TS").Count == 0 || findNode("AUDIO_TS").Count == 0)
            {
                return;
            }
            var list_vob = findNode("VIDEO_TS.VOB");
            var list_ifo = findNode("VTS_01_0.IFO");
            list_vob.Sort(delegate (UDF_NODE cd1, UDF_NODE cd2)
            {
                return String.Compare(cd1.parent.strName.Trim(), cd2.parent.strName.Trim());
            });
            list_ifo.Sort(delegate (UDF_NODE cd1, UDF_NODE cd2)
            {
                return String.Compare(cd1.parent.strName.Trim(), cd2.parent.strName.Trim());
            });

            if (list_vob.Count > 0 && list_vob[0].strName.ToUpper() == "DVD_RTAV")
            {
                list_vob.RemoveAt(0);
            }
            if (list_ifo.Count > 0 && list_ifo[0].strName.ToUpper() == "HVDVD_TS")
            {
                list_ifo.RemoveAt(0);
            }
            if (list_vob.Count == 0 || list_ifo.Count == 0)
            {
                return;
            }
            int i = 0;
            int j = 0;
            int cnt = 0;
            // Both lists are walked in parent-name order. Each VOB entry must match one or more
            // IFO entries in a row, or detection stops with isDVDVIDEO false.
            while (i < list_vob.Count)
            {
                // Example: one VOB and one IFO, both under VIDEO_TS. The first pass matches and
                // sets cnt to 1. The second pass finds no IFO left, cnt is nonzero, so i moves
                // past the end and the loop ends with a match. Parent names shorter than six
                // characters throw.
                if (j < list_ifo.Count && list_ifo[j].parent.strName.Substring(0, 6).ToUpper() == list_vob[i].parent.strName.Substring(0, 6).ToUpper())
                {
                    cnt++;
                    j++;
                }
                else
                {
                    if (cnt == 0)
                    {
                        return;
                    }
                    cnt = 0;
                    i++;
                }
            }
            isDVDVIDEO = true;
        }
        /// <summary>
        /// Moves every BUP file in the root VIDEO_TS folder to just after the last non-BUP file
        /// there, keeping the BUPs in their original order. If there is no non-BUP file,
        /// IndexOf(null) returns -1 and the BUPs go to the front. Names shorter than four
        /// characters make Substring throw.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void moveBUPToTheEnd()
        {
            UDF_NODE insert_after = null;
            List<UDF_NODE> bups = new List<UDF_NODE>();
            for (int i = 0; i < files.Count; i++)
            {
                if (files[i].parent.parent==directories[0] && files[i].parent.strName.ToUpper()=="VIDEO_TS")
                {
                    if (files[i].strName.Substring(files[i].strName.Length - 4, 4).ToUpper() != ".BUP")
                    {
                        insert_after = files[i];
                    }
                    else
                    {
                        bups.Add(files[i]);
                    } 
                }
            }
            for (int i = 0; i < bups.Count; i++)
            {
                
                int idx;

                idx = files.IndexOf(bups[i]);
                files.RemoveAt(idx);
                idx = files.IndexOf(insert_after);
                files.Insert(idx + 1, bups[i]);

                insert_after = bups[i];
            }
        }

        /// <summary>
        /// For each protected title set, adds numDummy decoy IFO, BUP and VOB entries. The entries
        /// reuse the real file's ICB, length and allocations. Numbering starts after the highest
        /// existing two-digit number in the VTS_nn_0.IFO names, the last after the sort. With
        /// SwapProtectVTS, the real set may first be renamed to a random number in the decoy range,
        /// and the pair is recorded in SwapVTSList.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void createDummyFiles()
        {
            // The swap list is reset on every call, even when nothing is protected.
            SwapVTSList = new List<SWAP_PAIR>();
            if (ProtectVTS.Count == 0)
            {
                return;
            }
            // After sorting by name, characters 4 and 5 of the last IFO give the highest title
            // number. VTS_03_0.IFO yields 3, so decoys start at 4. An empty match list would throw
            // here.
            List<UDF_NODE> vts_ifos = findNode("VIDEO_TS/VTS_*_0.IFO");
            vts_ifos.Sort(delegate (UDF_NODE cd1, UDF_NODE cd2)
            {
                return string.Compare(cd1.strName, cd2.strName);
            });

            int suffix_id = Convert.ToInt32(vts_ifos[vts_ifos.Count - 1].strName.Substring(4, 2)) + 1;
            Random rnd = new Random();
            for (int j = 0; j < ProtectVTS.Count; j++)
            {

                UDF_NODE vts_ifo = ProtectVTS[j];

                // The BUP is found by the IFO's base name and the VOBs by its seven-character
                // "VTS_nn_" prefix; only the first BUP match is used.
                UDF_NODE vts_bup = findNode("VIDEO_TS/" + ProtectVTS[j].strName.Split('.').ToList()[0] + ".BUP")[0];
                List<UDF_NODE> vts_vobs = findNode("VIDEO_TS/" + ProtectVTS[j].strName.Substring(0, 7) + "_*.VOB");
                // Swapping is skipped once the next free number is past MaxVTSAttributeNo.
                bool swap = SwapProtectVTS && suffix_id <= MaxVTSAttributeNo;
                int new_no = 0;
                int orig_no = 0;
                if (swap)
                {
                    orig_no = Convert.ToInt32(vts_ifo.strName.Substring(4, 2));
                    // Random.Next excludes its upper bound. With suffix_id 4, MaxVTSAttributeNo 99
                    // and numDummy 3, the bound is min(95, 2) = 2, so new_no is 4 or 5. A bound of
                    // 0 always gives 0.
                    new_no = suffix_id + rnd.Next(0, MaxVTSAttributeNo - suffix_id < ProtectVTS[j].numDummy - 1 ? MaxVTSAttributeNo - suffix_id : ProtectVTS[j].numDummy - 1);
                    Console.WriteLine("packed_new_no={0}, packed_orig={1}", orig_no, new_no);
                    SwapVTSList.Add(new SWAP_PAIR { fromNo = orig_no, toNo = new_no });
                    // Only characters 4 and 5 are replaced, so the rest of the IFO, BUP and VOB
                    // names stays the same.
                    vts_ifo.strName = vts_ifo.strName.Substring(0, 4) + string.Format("{0:D2}", new_no) + vts_ifo.strName.Substring(6, vts_ifo.strName.Length - 6);
                    vts_bup.strName = vts_bup.strName.Substring(0, 4) + string.Format("{0:D2}", new_no) + vts_bup.strName.Substring(6, vts_bup.strName.Length - 6);
                    for (int j2 = 0; j2 < vts_vobs.Count; j2++)
                    {
                        vts_vobs[j2].strName = vts_vobs[j2].strName.Substring(0, 4) + string.Format("{0:D2}", new_no) + vts_vobs[j2].strName.Substring(6, vts_vobs[j2].strName.Length - 6);
                    }

                }

           
                for (int i = 0; i < ProtectVTS[j].numDummy; i++)
                {
                    UDF_NODE node_new = new UDF_NODE();

                    node_new.isDirectory = vts_ifo.isDirectory;
                    node_new.uniqueID = currUniqueID;
                    currUniqueID++;
                    node_new.encoding = vts_ifo.encoding;
                    // The decoy whose number would equal the real set's new number takes the freed
                    // original number instead. With orig 02, new 05 and three decoys from 4, the
                    // decoys become 04, 02 and 06.
                    node_new.strName = vts_ifo.strName.Substring(0, 4) + string.Format("{0:D2}", (swap && new_no == suffix_id) ? orig_no : suffix_id) + vts_ifo.strName.Substring(6, vts_ifo.strName.Length - 6);
                    node_new.locICB = vts_ifo.locICB;
                    // The allocations list is assigned by reference, so every decoy and the real
                    // file share one list object.
                    node_new.lenData = vts_ifo.lenData;
                    node_new.parent = vts_ifo.parent;
                    node_new.allocations = vts_ifo.allocations;

                    node_new.isDummy = true;
                    // Taken from the IFO name after any rename, so a swapped set records new_no
                    // here.
                    node_new.noDummiedVTS = Convert.ToInt32(vts_ifo.strName.Substring(4, 2));

                    node_new.parent.children.Add(node_new);
                    // The decoy IFO entries go before the real IFO in files. The BUP decoys go
                    // after the real BUP, in order, offset by i.
                    files.Insert(files.IndexOf(vts_ifo), node_new);

                    node_new = new UDF_NODE();

                    node_new.isDirectory = vts_bup.isDirectory;
                    node_new.uniqueID = currUniqueID;
                    currUniqueID++;
                    node_new.encoding = vts_bup.encoding;
                    node_new.strName = vts_bup.strName.Substring(0, 4) + string.Format("{0:D2}", (swap && new_no == suffix_id) ? orig_no : suffix_id) + vts_bup.strName.Substring(6, vts_bup.strName.Length - 6);
                    node_new.locICB = vts_bup.locICB;
                    node_new.lenData = vts_bup.lenData;
                    node_new.parent = vts_bup.parent;
                    node_new.allocations = vts_bup.allocations;

                    node_new.isDummy = true;
                    node_new.noDummiedVTS = Convert.ToInt32(vts_bup.strName.Substring(4, 2));

                    node_new.parent.children.Add(node_new);
                    files.Insert(files.IndexOf(vts_bup) + 1 + i, node_new);

                    for (int k = 0; k < vts_vobs.Count; k++)
                    {
                        node_new = new UDF_NODE();

                        node_new.isDirectory = vts_vobs[k].isDirectory;
                        node_new.uniqueID = currUniqueID;
                        currUniqueID++;
                        node_new.encoding = vts_vobs[k].encoding;
                        node_new.strName = vts_vobs[k].strName.Substring(0, 4) + string.Format("{0:D2}", (swap && new_no == suffix_id) ? orig_no : suffix_id) + vts_vobs[k].strName.Substring(6, vts_vobs[k].strName.Length - 6);
                        node_new.locICB = vts_vobs[k].locICB;
                        node_new.lenData = vts_vobs[k].lenData;
                        node_new.parent = vts_vobs[k].parent;
                        node_new.allocations = vts_vobs[k].allocations;

                        node_new.isDummy = true;
                        node_new.noDummiedVTS = Convert.ToInt32(vts_vobs[k].strName.Substring(4, 2));

                        // VOB decoys are added only to the folder's children, not to files.
                        node_new.parent.children.Add(node_new);
                    }

                    // Each decoy set uses the next number, and the count carries over to the next
                    // protected set.
                    suffix_id++;
                }
            }
            // Only the folder's children are re-sorted by name so that the decoys fall in place.
            // The files list keeps its insertion order.
            List<UDF_NODE> nodes_video = ProtectVTS[0].parent.children;
            nodes_video.Sort(delegate (UDF_NODE cd1, UDF_NODE cd2)
            {
                return String.Compare(cd1.strName, cd2.strName);
            });
        }
    }
}
