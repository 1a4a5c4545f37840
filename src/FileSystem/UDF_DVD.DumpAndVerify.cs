/*
 * Writes diagnostic dumps of a parsed UDF disc image, extracts its file tree to a folder, and
 * checks a target image against this source. display and outputLog write the parsed tree and the
 * log list to text files. outputDebugFiles creates the debug folder, calls them, and copies the
 * head and tail of the raw source and target streams. dump walks the tree through dumpDirectory
 * and dumpFile, reading extents from myInStream through myForm. verify mounts the output stream
 * into a new UDF_DVD kept in target, then checks header, directory tree and ISO view in that
 * order, stopping at the first error code.
 */
using System;
using System.IO;
using System.Linq;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using DVD_Protection;
using DVD_Protection.Properties;

namespace FileSystem
{
   internal partial class UDF_DVD : UDF
   {
      //
      // output UDF structure in file
      // 
      [MethodImpl(MethodImplOptions.NoInlining)]
      void display(string outputPath)
      {
          // f stays null for an empty path, and output() ignores a null stream, so only the lines
          // also sent to Console.WriteLine appear at all in that case.
          FileStream f = null;

         if (outputPath != "")
         {
            try
            {
               f = File.Open(outputPath, FileMode.Create, FileAccess.Write);
            }
            catch (Exception e)
            {
               Console.WriteLine("fail to open file : \r\n " + e.Message);
               return;
            }
         }

         Console.WriteLine("<data_structure_from_udf_parser>");
         output(f, "<data_structure_from_udf_parser>", new object[] { });

         Console.WriteLine("Version: [{0}]", mySrcVersion);
         output(f, "Version: [{0}]", new object[] { mySrcVersion });

         // Metadata extents are listed only for UDF 2.50 (0x250) and later: index, start sector
         // and sector count of each extent of the metadata file.
         if (mySrcVersion >= 0x250)
         {
            for (int i = 0; i < metadataAllocations.Count; i++)
            {
               Console.WriteLine("{0}, {1}, {2}", i, metadataAllocations [i].start, metadataAllocations [i].lenSec);
               output(f, "{0}, {1}, {2}", new object[] { i, metadataAllocations [i].start, metadataAllocations [i].lenSec });
            }
         }

         //
         // display directory
         //
         for (int i = 0; i < directories.Count; i++)
         {
            // Directory and file listings go only to the file, never to the console.
            output(f, @"{0}     Children: {1} \", new object[]{directories [i].strName, directories [i].children.Count});
            
            for (int n = 0; n < directories [i].children.Count; n++)
            {
               output(f, "    {0} {1}", new object[]{directories [i].children[n].isDirectory?@"<directory>\":"<file>", directories [i].children[n].strName});
            }
         }

         //
         // display files
         //
         for (int i = 0; i < files.Count; i++)
         {
            output(f, "{0}     lenData: {1}", new object[]{files [i].strName, files [i].lenData});
            
            for (int j=0; j<files [i].allocations.Count; j++)
            {
               output(f, @"    <allocation> {0},start: {1}, lenSec: {2}, lenByte: {3}    \", new object[]{j, files [i].allocations[j].start, files [i].allocations[j].lenSec, files [i].allocations[j].lenByte});
            }
         }

         // The printed directory count leaves out one entry, index 0, the root that dump and
         // verify start from.
         Console.WriteLine("directories.Count - 1: [{0}]   files.Count: [{1}]", directories.Count - 1, files.Count);
         output(f, "directories.Count - 1: [{0}]   files.Count: [{1}]", new object[]{directories.Count - 1, files.Count});

         Console.WriteLine("</data_structure_from_udf_parser>\r\n\r\n");
         output(f, "</data_structure_from_udf_parser>", new object[]{});

         // The ISO 9660 view appends its own dump to the same open stream before it is closed
         // below.
         if (iso != null)
         {
            iso.display(f);
         }
         if (f != null)
         {
            f.Close();
         }
      }
      
      /// <summary>
      /// Output Log to File
      /// No check to outputLog flag, because old version does not support
      /// </summary>
      [MethodImpl(MethodImplOptions.NoInlining)]
      void outputLog(string outputPath)
      {
         try
         {
            // Each LogList entry already carries the "HH:mm:ss " prefix added by log(), and is
            // written as one line.
            FileStream f = File.Open(outputPath, FileMode.Create, FileAccess.Write);
            for (int i=0; i<LogList.Count; i++)
            {
               output(f, LogList[i], new object[]{});
            }
            if (f != null)
            {
               f.Close();
            }
         }
         catch ( Exception e )
         {
            Console.WriteLine("fail to open file : \r\n " + e.Message);
         }
      }

      //
      // dump source disc to file
      //
      [MethodImpl(MethodImplOptions.NoInlining)]
      public void outputDebugFiles(string debug_file_dir,
                                   bool output_log,
                                   bool output_data_structure,
                                   bool output_src_raw_data,
                                   bool output_dst_raw_data)
      {
          // One 64 KiB buffer, 32 sectors of 2048 bytes, reused by every raw-dump loop; each loop
          // writes the whole buffer per read.
          byte []    byteData = new byte [65536];
          FileStream file = null;
          string     outputPath;

         try
         {  
               // If the debug folder cannot be created, none of the requested outputs is written.
               System.IO.Directory.CreateDirectory(debug_file_dir);
         }
         catch (Exception e)
         {
            Console.WriteLine("faile to access file : \r\n " + e.Message);
            return;
         }

         if (output_log)
         {
            outputPath = debug_file_dir + @"\debug-log.txt";
            outputLog(outputPath);
         }
         if (output_data_structure)
         {
            outputPath = debug_file_dir + "\\data_structure_from_udf_parser.txt";
            display(outputPath);

            // target is set only by verify, so the destination structure file appears only after a
            // verify call.
            if (target != null)
            {
               outputPath = debug_file_dir + "\\data_structure_from_udf_parser_dst.txt";
               target.display(outputPath);
            }
         }
         if (output_src_raw_data && myInStream != null )
         {  
            try
            {
               outputPath = debug_file_dir + "\\raw_data_from_original_disc.txt";
               file       = File.Open(outputPath, FileMode.Create, FileAccess.Write);
               // The head dump reads 64 KiB chunks from position 0 until 0xA00000 (10,485,760
               // bytes), at most 160 chunks. If a read leaves Position unchanged, the loop stops
               // instead of spinning forever.
               myInStream.Position = 0;
               long lastPosition = myInStream.Position;
               bool srcReadFailed = false;
               while ( myInStream.Position < 0xA00000 )
               {
                  if (! myForm.Read_Stream(myInStream, byteData, 0, 65536))
                  {
                     file.Close();
                     srcReadFailed = true;
                     break;
                  }
                  if( lastPosition == myInStream.Position){
                      Console.WriteLine("not longer change!");
                      break;
                  }
                  lastPosition = myInStream.Position;
                  file.Write(byteData, 0, 65536);
               }
               file.Close();

               // The tail is dumped only if the head read did not fail and the image is larger
               // than 10 MiB. Head and tail overlap for images under 20 MiB.
               if (!srcReadFailed && mySize > 0xA00000)
               {
                  outputPath = debug_file_dir + "\\raw_data_from_original_disc_tail.txt";
                  file       = File.Open(outputPath, FileMode.Create, FileAccess.Write);
                  // The tail start is rounded up to a sector boundary. For example, with 2048-byte
                  // sectors and mySize 12,000,000: 12,000,000 − 10,485,760 = 1,514,240, rounded up
                  // gives 1,515,520.
                  myInStream.Position = (mySize - 0xA00000 + (long)UDF_SEC_SIZE - 1) / (long)UDF_SEC_SIZE * (long)UDF_SEC_SIZE;
                  lastPosition = myInStream.Position;
                  while ( myInStream.Position < mySize )
                  {
                     if (! myForm.Read_Stream(myInStream, byteData, 0, 65536))
                     {
                        file.Close();
                        break;
                     }
                     if( lastPosition == myInStream.Position){
                         Console.WriteLine("not longer change!");
                         break;
                     }
                     lastPosition = myInStream.Position;
                     file.Write(byteData, 0, 65536);
                  }
                  file.Close();
               }
            }
            catch (Exception e)
            {
               Console.WriteLine("fail to write file, err = {0}", e.Message);
               if (file != null)
                  file.Close();
            }
         }
         
         if (output_dst_raw_data && myOutStream != null)
         {  
            try
            {
               outputPath = debug_file_dir + "\\raw_data_from_target_disc.txt";
               file = File.Open(outputPath, FileMode.Create, FileAccess.Write);
               myOutStream.Position = 0;
               long lastPosition = myOutStream.Position;
               // The target head runs lenHeader sectors past 10 MiB, because the target image
               // starts lenHeader sectors into its stream (verify requires lenHeader to equal
               // target.ISOStart).
               while ( myOutStream.Position < (long)(0xA00000 + lenHeader * UDF_SEC_SIZE))
               {
                  // Unlike the source dump, a failed target read returns from the whole method, so
                  // no tail file is written.
                  if (!myForm.Read_DStream(myOutStream, byteData, 0, 65536))
                  {
                     file.Close();
                     return;
                  }
                  if (lastPosition == myOutStream.Position)
                  {
                      Console.WriteLine("not longer change!");
                      break;
                  }
                  lastPosition = myOutStream.Position;
                  file.Write(byteData, 0, 65536);
               }
               file.Close();

               // A targetSize of 0 skips the tail. Otherwise the same sector rounding as for the
               // source tail is used.
               if (targetSize !=0 && targetSize > (long)(0xA00000 + lenHeader * UDF_SEC_SIZE))
               {
                  outputPath = debug_file_dir + "\\raw_data_from_target_disc_tail.txt";
                  file = File.Open(outputPath, FileMode.Create, FileAccess.Write);
                  myOutStream.Position = (targetSize - 0xA00000 + (long)UDF_SEC_SIZE - 1) / (long)UDF_SEC_SIZE * (long)UDF_SEC_SIZE;
                  lastPosition = myOutStream.Position;
                  while ( myOutStream.Position < targetSize)
                  {
                     if (!myForm.Read_DStream(myOutStream, byteData, 0, 65536))
                     {
                        file.Close();
                        return;
                     }
                     if (lastPosition == myOutStream.Position)
                     {
                         Console.WriteLine("not longer change!");
                         break;
                     }
                     lastPosition = myOutStream.Position;
                     file.Write(byteData, 0, 65536);
                  }
                  file.Close();
               }
            }
            catch (Exception e)
            {
               Console.WriteLine("fail to write file, err = {0}", e.Message);
               if (file != null)
                  file.Close();
            }
         }
      }

      //
      // dump source disc to file
      //
      [MethodImpl(MethodImplOptions.NoInlining)]
      public void dump ( string dirName)
      { 
         string dest;

         // The folder name is "from_" plus dirName, or the volume ID when dirName is empty. A
         // non-empty DestinationIniDir setting is prefixed to that whole string.
         if ( Settings.Default.DestinationIniDir == "" )
         {
            dest = @"C:\from_" + (dirName =="" ? myVolumeID : dirName );
         }
         else
         {
            dest = Settings.Default.DestinationIniDir + @"C:\from_" + (dirName =="" ? myVolumeID : dirName );
         }

         // Extraction starts at directories[0], the root node.
         dumpDirectory(directories [0], dest);
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      void dumpDirectory(UDF_NODE          dir,
                         string            path)
      {
          // CreateDirectory also succeeds when the folder already exists, so a repeated dump
          // overwrites files in place.
          Directory.CreateDirectory(path);

         for (int i=0; i<dir.children.Count; i++)
         {
            // Child names come from the disc. Any name whose full path does not resolve strictly
            // below path is logged and skipped, for example ".." or a name with separators.
            string childPath = path + @"\" + dir.children[i].strName;
            if (!isInsideFolder(path, childPath))
            {
               log("skip entry outside of dump folder [{0}]", new object[]{dir.children[i].strName});
               continue;
            }
            if (dir.children [i].isDirectory)
            {
               dumpDirectory(dir.children [i], childPath);
            }
            else
            {
               dumpFile(dir.children [i], childPath);
            }
         }
      }

      /// <summary>
      /// A trailing backslash is forced so that "C:\from_A" does not accept "C:\from_AB\x". The
      /// comparison ignores case. For example, "C:\from_A\..\B" resolves to "C:\B" and is rejected.
      /// </summary>
      private static bool isInsideFolder(string folder, string child)
      {
         string baseDir = Path.GetFullPath(folder).TrimEnd('\\') + @"\";
         string full = Path.GetFullPath(child);
         // The strict length test also rejects a child equal to the folder itself, which comes
         // from an empty name.
         return full.Length > baseDir.Length &&
                full.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      void dumpFile(UDF_NODE           file,
                    string             path)
      {
          // A 64 KiB buffer, one UDF_ALLOCATION_BASIC block of sectors per read.
          byte[] byteData = new byte[UDF_SEC_SIZE * UDF_ALLOCATION_BASIC];

          FileStream outFile = new FileStream(path, FileMode.Create, FileAccess.Write);
          int n;

          if (file.allocations.Count > 0)
          {
              // A non-zero offset marks data embedded in the file entry. parseICB then sets start
              // to the entry's own sector and offset to where the data begins in it.
              if (file.allocations[0].offset != 0)
              {
                  // random access file data
                  myInStream.Position = (long)(file.allocations[0].start + ISOStart) * (long)UDF_SEC_SIZE;
                  if (!myForm.Read_Stream(myInStream, byteData, 0, (int)UDF_SEC_SIZE))
                      return;
                  // Only lenByte bytes from offset are written. They lie within the single sector
                  // just read, because parseICB rejects entries whose descriptors pass the sector
                  // end.
                  outFile.Write(byteData, (int)file.allocations[0].offset, (int)file.allocations[0].lenByte);
              }
              else
              {
                  for (int i = 0; i < file.allocations.Count; i++)
                  {
                      // Each extent is copied in 64 KiB chunks: len is the chunk count and
                      // lenRemainder the byte count of a short last chunk. For example, lenByte
                      // 100,000 with lenSec 49 gives len 2 and remainder 34,464.
                      ulong lenRemainder = file.allocations[i].lenByte % 65536;
                      ulong len = (file.allocations[i].lenSec + UDF_ALLOCATION_BASIC - 1) / UDF_ALLOCATION_BASIC;

                      for (n = 0; n < (int)len; n++)
                      {
                          myInStream.Position = ((long)file.allocations[i].start + n * (long)UDF_ALLOCATION_BASIC + (long)ISOStart) * (long)UDF_SEC_SIZE;
                          // The short last chunk is read rounded up to whole sectors (34,464
                          // becomes 17 sectors, 34,816 bytes), but only lenRemainder bytes are
                          // written. A remainder of 0 means the last chunk is full.
                          if (n + 1 == (int)len && lenRemainder != 0)
                          {
                              if (!myForm.Read_Stream(myInStream, byteData, 0, (int)((lenRemainder + UDF_SEC_SIZE - 1) / UDF_SEC_SIZE * UDF_SEC_SIZE)))
                                  return;
                              outFile.Write(byteData, 0, (int)lenRemainder);
                          }
                          else
                          {
                              if (!myForm.Read_Stream(myInStream, byteData, 0, (int)(UDF_SEC_SIZE * UDF_ALLOCATION_BASIC)))
                                  return;
                              outFile.Write(byteData, 0, (int)(UDF_SEC_SIZE * UDF_ALLOCATION_BASIC));
                          }

                      }
                  }
              }
          }

          outFile.Close();

      }

      //
      // verify source disc to target disc
      // a new UDF_DVD object has been created, use it to call the non-static function
      //
      [MethodImpl(MethodImplOptions.NoInlining)]
      public ErrorCode verify (Stream                      instream,
                               Stream                      outstream,
                               bool                        verifyFileData,
                               BackgroundWorker            bwConvert)
      {
         try
         {
            log("verify file: {0}", new object[]{verifyFileData});
            // The streams are stored on this source object. The raw dump in outputDebugFiles later
            // reads them from here.
            myInStream  = instream;
            myOutStream = outstream;

            //
            // start calculate process
            //
            lenProcessedFileData = 0;
            ErrorCode result = ErrorCode.ERR_OK;

            // The target shares this object's myForm and LogList, so its mount messages land in
            // the same log.
            target = new UDF_DVD();
            result = target.mount(myOutStream, myForm, LogList);
            if (result != ErrorCode.ERR_OK)
            {
               log("mount() fail");
               // Mount reads outstream, so generic read-stream failures are renamed to their
               // destination-stream codes before returning.
               if (result == ErrorCode.ERR_UDF_DVD_READ_STREAM_FAIL)
               result = ErrorCode.ERR_UDF_DVD_READ_DSTREAM_FAIL;
                  
               if (result == ErrorCode.ERR_ISO_READ_STREAM_FAIL)
               result = ErrorCode.ERR_ISO_READ_DSTREAM_FAIL;
                  
               return result;
            }
            
            // The target's detected header (its first byte and the sectors before its recognition
            // sequence) must match this object's HeaderType and lenHeader.
            if (HeaderType != target.ISOHeaderType)
            {
               log("header type mismatch");
               return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_HEADER;
            }
            if (lenHeader != target.ISOStart)
            {
               log("header length mismatch");
               return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_HEADER;
            }

            // The order matters: header, then directory tree with file data, then the ISO 9660
            // view. The first non-OK code is returned.
            result = verifyHeader();
            if (result != ErrorCode.ERR_OK)
            {
               return result;
            }

            log("verify target directory ....");
            result = verifyDirectory(directories [0],
                                     target.directories [0],
                                     verifyFileData,
                                     bwConvert);
            if (result != ErrorCode.ERR_OK)
            {
               return result;
            }
            log("verify iso inside of udf ....");
            result = iso.verify( target.iso,
                                 false,
                                 bwConvert);
            if (result != ErrorCode.ERR_OK)
            {
               return result;
            }

            // lenProcessedFileData is zeroed at the start and set only when every check passes.
            lenProcessedFileData = lenFiledataNew;
         }
         catch (Exception e)
         {
            // Any exception is logged and reduced to a single unhandled-exception code.
            this.log("err = {0}", new object[]{e.Message});

            return ErrorCode.ERR_UDF_DVD_VERIFY_UNHANDLED_EXCEPTION;
         }

         return ErrorCode.ERR_OK;
      }

      //
      // verify header
      //
      [MethodImpl(MethodImplOptions.NoInlining)]
      ErrorCode verifyHeader()
      { 
          // A lenHeader of 0 means the target has no header, so there is nothing to check.
          if (lenHeader == 0) // no header
              return ErrorCode.ERR_OK;

         // The header is read as one 32-sector block, or four blocks (128 sectors) for header type
         // 2, from the start of the target stream.
         ulong         headerBlks = UDF_ALLOCATION_BASIC * (HeaderType == 2 ? 4u : 1u);
         byte [] byteData = new byte [UDF_SEC_SIZE * headerBlks];
         
         myOutStream.Position = 0;
         if (! myForm.Read_DStream(myOutStream, byteData, 0, (int)(UDF_SEC_SIZE * headerBlks)))
         {
            log("fail to read out stream!");
            return ErrorCode.ERR_UDF_DVD_READ_DSTREAM_FAIL;
         }

         if ( HeaderType == 2)
         {  
            byte[] blk = new byte[UDF_SEC_SIZE];

            // For type 2, target image sector 16 (where the recognition sequence starts) is read
            // past the header. Its checksum must equal the little-endian UInt16 at byte 1499 of
            // the header.
            myOutStream.Position = (long)((16 + lenHeader) * UDF_SEC_SIZE);
            if (! myForm.Read_DStream(myOutStream, blk, 0, (int)UDF_SEC_SIZE))
            {
               log("fail to ready out stream! pos = {0}", new object[]{16 + lenHeader});
               return ErrorCode.ERR_UDF_DVD_READ_DSTREAM_FAIL;
            }
            if (Crc16_ITU_T_V41.ComputeChecksum(blk, 0, (int)UDF_SEC_SIZE) != BitConverter.ToUInt16(byteData, 1499))
            {
               log("checksum error!");
               return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_HEADER;
            }
         }

         // n is the header length in blocks and shifts the byte position inside each record. For
         // example, lenHeader 64 with type 1 gives n = 2.
         int n          = (int)(lenHeader / headerBlks);
         // The bad-area count is stored as a 64-bit value at byte 2040, the last eight bytes of
         // the first sector, and must equal the number of entries in BadAreaList.
         int numBadAreas = (int)BitConverter.ToUInt64(byteData, 2040);

         if ( numBadAreas != BadAreaList.Count)
         {
            log("number of sectors inmatch!");
            return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_HEADER;
         }
            
         int idx;
         // Each 32-bit value is stored as four single bytes, low byte first, spaced interval bytes
         // apart: 9 with fewer than five bad areas, otherwise 25.
         int interval = BadAreaList.Count < 5 ? 9 : 25;
         uint val = 0;
         
         for (int i = 0; i < BadAreaList.Count; i++)
         {
            //
            // sector
            //
            idx = 2048 + 200 * i + n;
            // Records are 200 bytes each, starting at byte 2048. For example, with i = 1, n = 2
            // and interval 9, sec is built from bytes 2250, 2259, 2268 and 2277.
            val = byteData[idx];
            val += ((uint)byteData[idx + interval] << 8);
            val += ((uint)byteData[idx + interval * 2] << 16);
            val += ((uint)byteData[idx + interval * 3] << 24);

            if (val != BadAreaList[i].sec)
            {
               log("error null sector [{0}] {1} {2}", new object[]{i, val, BadAreaList[i].sec});
               return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_HEADER;
            }

            //
            // lsn
            //
            idx += 100;
            // lsn sits 100 bytes after sec in the same record, so in the example it comes from
            // bytes 2350, 2359, 2368 and 2377.
            val =  byteData[idx];
            val += ((uint)byteData[idx + interval] << 8);
            val += ((uint)byteData[idx + interval * 2] << 16);
            val += ((uint)byteData[idx + interval * 3] << 24);

            if (val != BadAreaList[i].lsn)
            {
               log("error lsn[{0}]  {1} {2}", new object[]{i, val, BadAreaList[i].lsn});
               return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_HEADER;
            }
         }
         return ErrorCode.ERR_OK;
      }

      //
      // verify 2 directory
      //
      [MethodImpl(MethodImplOptions.NoInlining)]
      ErrorCode verifyDirectory(UDF_NODE           dir1,
                                UDF_NODE           dir2,
                                bool               verifyFileData,
                                BackgroundWorker   bwConvert)
      {
          // Both trees must list children in the same order. Children are compared pairwise by
          // index, not looked up by name.
          if (dir1.children.Count != dir2.children.Count)
         {
            log("child count of directory does not equal [{0}] [{1}]", new object[]{dir1.strName, dir2.strName});
            return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_DIRECTORY;
         }

         for (int i=0; i<dir1.children.Count; i++)
         {
            // Names match without regard to case, and both entries must agree on being a
            // directory.
            if (!string.Equals(dir1.children[i].strName,dir2.children[i].strName,StringComparison.OrdinalIgnoreCase) ||
                dir1.children [i].isDirectory != dir2.children [i].isDirectory)
            {
               log("fail to compare, [{0}]/[{1}] mismatch", new object[]{dir1.strName, dir2.strName});
               return ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_DIRECTORY;
            }
            ErrorCode result = ErrorCode.ERR_OK;
            // Subdirectories recurse and files go to verifyFile with the same verifyFileData flag
            // and worker. The first failure ends the whole walk.
            if (dir1.children [i].isDirectory)
            {
               result = verifyDirectory(dir1.children [i],
                                        dir2.children [i],
                                        verifyFileData,
                                        bwConvert);
            }
            else
            {
               result = verifyFile(dir1.children [i],
                                   dir2.children [i],
                                   verifyFileData,
                                   bwConvert);
            }
            if (result != ErrorCode.ERR_OK)
            {
               return result;
            }
         }
         return ErrorCode.ERR_OK;
      }
   };
}
