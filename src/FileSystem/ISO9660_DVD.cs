using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Text;
using DVD_Protection;

namespace FileSystem
{
    /// <summary>
    /// The ISO 9660 view of a DVD image: the primary volume descriptor and the directory tree below
    /// its root record. directories[0] is the root, which is its own parent.
    /// </summary>
    internal class ISO9660_DVD : ISO9660
    {
        internal Stream myInStream;
        internal Form1 myForm;
        internal List<String> LogList;
        internal UInt64 ISOStart;
        internal String volumeID = "";
        internal UInt64 volumeSpaceSize;
        internal List<ISO_NODE> directories = new List<ISO_NODE>();
        internal List<ISO_NODE> files = new List<ISO_NODE>();

        void log(String format, params object[] args)
        {
            LogList.Add(DateTime.Now.ToString("HH:mm:ss ") + "[ISO] " + (args.Length == 0 ? format : String.Format(format, args)));
        }

        // Reads count bytes at image sector lsn; a read past the end of the stream fails without
        // asking the stream, so no retry dialog is raised.
        bool readSectors(UInt64 lsn, byte[] buf, int count)
        {
            long pos = (long)((lsn + ISOStart) << (int)ISO_SEC_SIZEBIT);
            if (pos + count > myInStream.Length)
                return false;
            myInStream.Position = pos;
            return myForm.Read_Stream(myInStream, buf, 0, count);
        }

        /// <summary>
        /// Reads the volume descriptors from sector 16 and the tree below the root directory.
        /// </summary>
        public unsafe ErrorCode mount(Stream stream, Form1 form, List<String> logList, UInt64 isoStart)
        {
            myInStream = stream;
            myForm = form;
            LogList = logList;
            ISOStart = isoStart;
            directories.Clear();
            files.Clear();

            byte[] buf = new byte[ISO_SEC_SIZE];
            for (UInt64 sec = 16; ; sec++)
            {
                if (!readSectors(sec, buf, (int)ISO_SEC_SIZE))
                {
                    log("no primary volume descriptor");
                    return ErrorCode.ERR_ISO_NO_VALID_VOLUME;
                }
                if (Encoding.ASCII.GetString(buf, 1, 5) != ISO_STD_ID || buf[0] == (byte)VOLUME_DESCRIPTOR_TYPE.VOLUME_DESCRIPTOR_TYPE_TERMINATOR)
                {
                    log("no primary volume descriptor");
                    return ErrorCode.ERR_ISO_NO_VALID_VOLUME;
                }
                if (buf[0] == (byte)VOLUME_DESCRIPTOR_TYPE.VOLUME_DESCRIPTOR_TYPE_PRIMARY_VOL_DESC)
                    break;
            }

            ISO_NODE root = new ISO_NODE();
            fixed (byte* p = buf)
            {
                PrimaryVolumeDescriptor* pvd = (PrimaryVolumeDescriptor*)p;
                volumeID = Encoding.ASCII.GetString(buf, 40, 32).TrimEnd(' ', '\0');
                volumeSpaceSize = pvd->volumeSpaceSize.LB32;
                root.locData = pvd->rootDirecoryRecord.extent.LB32;
                root.lenData = pvd->rootDirecoryRecord.dataLength.LB32;
            }
            root.isDirectory = true;
            root.strName = "/";
            root.parent = root;
            directories.Add(root);
            return parseDirectory(root);
        }

        unsafe ErrorCode parseDirectory(ISO_NODE dir)
        {
            byte[] buf = new byte[(dir.lenData + ISO_SEC_SIZE - 1) / ISO_SEC_SIZE * ISO_SEC_SIZE];
            if (!readSectors(dir.locData, buf, buf.Length))
            {
                log("fail to read directory {0} at {1}", dir.strName, dir.locData);
                return ErrorCode.ERR_ISO_READ_STREAM_FAIL;
            }
            ISO_NODE last = null;
            bool continues = false;
            fixed (byte* p = buf)
            {
                for (int pos = 0; pos < (int)dir.lenData; )
                {
                    DirectoryRecord* rec = (DirectoryRecord*)(p + pos);
                    // A zero length ends the records of this sector; the next one starts on the
                    // following sector.
                    if (rec->length == 0)
                    {
                        pos = (pos / (int)ISO_SEC_SIZE + 1) * (int)ISO_SEC_SIZE;
                        continue;
                    }
                    bool isSelfOrParent = rec->fileIdentifierLength == 1 && rec->fileIdentifier[0] <= 1;
                    if (!isSelfOrParent)
                    {
                        String name = Encoding.ASCII.GetString(buf, pos + 33, rec->fileIdentifierLength);
                        // Further extents of a multi-extent file add to the node of its first extent.
                        if (continues && last.strName == name)
                        {
                            last.lenData += rec->dataLength.LB32;
                        }
                        else
                        {
                            ISO_NODE node = new ISO_NODE();
                            node.strName = name;
                            node.isDirectory = (rec->fileFlags & FILE_FLAG_DIRECTORY) != 0;
                            node.locData = rec->extent.LB32;
                            node.lenData = rec->dataLength.LB32;
                            node.parent = dir;
                            dir.children.Add(node);
                            last = node;
                        }
                        continues = (rec->fileFlags & FILE_FLAG_MULTIEXTENT) != 0;
                    }
                    pos += rec->length;
                }
            }
            for (int i = 0; i < dir.children.Count; i++)
            {
                ISO_NODE child = dir.children[i];
                if (child.isDirectory)
                {
                    child.dirNum = (byte)directories.Count;
                    directories.Add(child);
                    ErrorCode ret = parseDirectory(child);
                    if (ret != ErrorCode.ERR_OK)
                        return ret;
                }
                else
                {
                    files.Add(child);
                }
            }
            return ErrorCode.ERR_OK;
        }

        /// <summary>
        /// Writes the tree to f, or to the console when f is null.
        /// </summary>
        public void display(FileStream f)
        {
            List<String> lines = new List<String>();
            lines.Add("<data_structure_from_iso_parser>");
            lines.Add(String.Format("Volume: [{0}] size: {1}", volumeID, volumeSpaceSize));
            for (int i = 0; i < directories.Count; i++)
            {
                lines.Add(String.Format(@"{0}     Children: {1} \", directories[i].strName, directories[i].children.Count));
                foreach (ISO_NODE child in directories[i].children)
                    lines.Add(String.Format("    {0} {1} loc: {2} len: {3}", child.isDirectory ? @"<directory>\" : "<file>", child.strName, child.locData, child.lenData));
            }
            lines.Add("</data_structure_from_iso_parser>");
            foreach (String line in lines)
            {
                if (f == null)
                {
                    Console.WriteLine(line);
                }
                else
                {
                    byte[] bytes = Encoding.UTF8.GetBytes(line + "\r\n");
                    f.Write(bytes, 0, bytes.Length);
                }
            }
        }

        /// <summary>
        /// Compares this tree with target's: the same children in the same order, names equal
        /// without regard to case, the same file sizes and, with verifyFileData, the same bytes.
        /// A source without an ISO 9660 tree has nothing to compare.
        /// </summary>
        public ErrorCode verify(ISO9660_DVD target, bool verifyFileData, BackgroundWorker bwConvert)
        {
            if (directories.Count == 0)
                return ErrorCode.ERR_OK;
            if (target.directories.Count == 0)
                return ErrorCode.ERR_ISO_VERIFY_FAIL_DIRECTORY;
            return verifyDirectory(directories[0], target, target.directories[0], verifyFileData, bwConvert);
        }

        ErrorCode verifyDirectory(ISO_NODE dir1, ISO9660_DVD target, ISO_NODE dir2, bool verifyFileData, BackgroundWorker bwConvert)
        {
            if (dir1.children.Count != dir2.children.Count)
            {
                log("child count of directory does not equal [{0}] [{1}]", dir1.strName, dir2.strName);
                return ErrorCode.ERR_ISO_VERIFY_FAIL_DIRECTORY;
            }
            for (int i = 0; i < dir1.children.Count; i++)
            {
                ISO_NODE n1 = dir1.children[i], n2 = dir2.children[i];
                if (!String.Equals(n1.strName, n2.strName, StringComparison.OrdinalIgnoreCase) || n1.isDirectory != n2.isDirectory ||
                    (!n1.isDirectory && n1.lenData != n2.lenData))
                {
                    log("fail to compare, [{0}]/[{1}] mismatch", n1.strName, n2.strName);
                    return ErrorCode.ERR_ISO_VERIFY_FAIL_DIRECTORY;
                }
                ErrorCode ret = ErrorCode.ERR_OK;
                if (n1.isDirectory)
                    ret = verifyDirectory(n1, target, n2, verifyFileData, bwConvert);
                else if (verifyFileData)
                    ret = verifyFile(n1, target, n2, bwConvert);
                if (ret != ErrorCode.ERR_OK)
                    return ret;
            }
            return ErrorCode.ERR_OK;
        }

        ErrorCode verifyFile(ISO_NODE file1, ISO9660_DVD target, ISO_NODE file2, BackgroundWorker bwConvert)
        {
            byte[] buf1 = new byte[ISO_SEC_SIZE * ISO_SEC_IN_BLOCK];
            byte[] buf2 = new byte[ISO_SEC_SIZE * ISO_SEC_IN_BLOCK];
            for (UInt64 done = 0; done < file1.lenData; done += (UInt64)buf1.Length)
            {
                if (bwConvert != null && bwConvert.CancellationPending)
                    return ErrorCode.ERR_UDF_DVD_USER_ABORT;
                UInt64 len = Math.Min((UInt64)buf1.Length, file1.lenData - done);
                int lenRead = (int)((len + ISO_SEC_SIZE - 1) / ISO_SEC_SIZE * ISO_SEC_SIZE);
                if (!readSectors(file1.locData + done / ISO_SEC_SIZE, buf1, lenRead))
                    return ErrorCode.ERR_ISO_READ_STREAM_FAIL;
                if (!target.readSectors(file2.locData + done / ISO_SEC_SIZE, buf2, lenRead))
                    return ErrorCode.ERR_ISO_READ_DSTREAM_FAIL;
                if (!UTILITY.compareBuffer(buf1, buf2, 0, (int)len))
                {
                    log("file data differ {0}", file1.strName);
                    return ErrorCode.ERR_ISO_VERIFY_FAIL_FILEDATA;
                }
            }
            return ErrorCode.ERR_OK;
        }
    }
}
