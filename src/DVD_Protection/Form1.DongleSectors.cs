/*
 * Reads and writes raw sectors on a USB dongle to find it, keep two checked copies of its count
 * sector and record AES-encrypted usage log entries. It also handles the temporary DLL folder and
 * the burn-option dialogs. getDongleDrive scans candidate disks and picks one whose sector, at the
 * position recorded in sector 0, matches the expected mark. writeDongleLog then uses readSector,
 * writeDongleSector and writeSector at fixed offsets from
 * createDongle.Dongle.DataPartitionAddress. readSector and writeSector reuse the shared `dongle`
 * stream when the target is createDongle.Dongle.drive, open a stream per call otherwise, and retry
 * once after reopening. The log key is a hash of a fixed string and the IV an MD5 of the drive's
 * VID, PID and serial, so an entry decrypts only with that same drive's data.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Windows.Forms;

namespace DVD_Protection
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Encrypt the string with AES using the given key and IV
        /// Return the encrypted bytes
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static byte[] EncryptStringToBytes_Aes(string plainText, byte[] Key, byte[] IV)
        {
            // Check arguments.
            if (plainText == null || plainText.Length <= 0)
            {
                // Empty text is rejected with the same ArgumentNullException as null, so an empty
                // string can never be encrypted.
                throw new ArgumentNullException("plainText");
            }
            if (Key == null || Key.Length <= 0)
            {
                throw new ArgumentNullException("Key");
            }
            if (IV == null || IV.Length <= 0)
            {
                throw new ArgumentNullException("IV");
            }
            
            byte[] encrypted;

            // Create an Rijndael object
            // with the specified key and IV.
            using (RijndaelManaged rijAlg = new RijndaelManaged())
            {
                // RijndaelManaged defaults to a 128-bit block in CBC mode with PKCS7 padding, so
                // IV must be 16 bytes and Key 16, 24 or 32 bytes; writeDongleLog passes a 32-byte
                // SHA-256 digest and a 16-byte MD5 digest.
                rijAlg.Key = Key;
                rijAlg.IV = IV;

                // Create an encryptor to perform the stream transform.
                ICryptoTransform encryptor = rijAlg.CreateEncryptor(rijAlg.Key, rijAlg.IV);

                // Create the streams used for encryption.
                using (MemoryStream msEncrypt = new MemoryStream())
                {
                    using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
                    {
                        using (StreamWriter swEncrypt = new StreamWriter(csEncrypt))
                        {
                            //Write all data to the stream.
                            swEncrypt.Write(plainText);
                        }
                        // ToArray runs after the StreamWriter is disposed, which closes the
                        // CryptoStream and flushes the padded final block; reading earlier would
                        // drop that block. The result is always a multiple of 16 bytes, e.g. a
                        // 40-byte entry gives 48 bytes.
                        encrypted = msEncrypt.ToArray();
                    }
                }
            }


            // Return the encrypted bytes from the memory stream.
            return encrypted;
        }

        /// <summary>
        /// Decrypt the AES encrypted bytes with the given key and IV
        /// Return a string as destination
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string DecryptStringFromBytes_Aes(byte[] cipherText, byte[] Key, byte[] IV)
        {
            // Check arguments.
            if (cipherText == null || cipherText.Length <= 0)
            {
                // Empty arrays are rejected just like null ones.
                throw new ArgumentNullException("cipherText");
            }
            if (Key == null || Key.Length <= 0)
            {
                throw new ArgumentNullException("Key");
            }
            if (IV == null || IV.Length <= 0)
            {
                throw new ArgumentNullException("IV");
            }
                

            // Declare the string used to hold
            // the decrypted text.
            string plaintext = null;

            // Any failure here, such as a wrong key, wrong IV or bad padding, is only written to
            // the console and the method returns null, so callers must check for null.
            try
            {
                // Create an RijndaelManaged object
                // with the specified key and IV.
                using (RijndaelManaged rijAlg = new RijndaelManaged())
                {
                    rijAlg.Key = Key;
                    rijAlg.IV = IV;

                    // Create a decrytor to perform the stream transform.
                    ICryptoTransform decryptor = rijAlg.CreateDecryptor(rijAlg.Key, rijAlg.IV);

                    // Create the streams used for decryption.
                    using (MemoryStream msDecrypt = new MemoryStream(cipherText))
                    {
                        using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
                        {
                            using (StreamReader srDecrypt = new StreamReader(csDecrypt))
                            {
                                // Read the decrypted bytes from the decrypting stream
                                // and place them in a string.
                                plaintext = srDecrypt.ReadToEnd();
                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }

            return plaintext;
        
        }

        /// <summary>
        /// Get the identifying data (VID, PID and serial number) of a drive
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string getDriveData(string driveNumber)
        {
            // GetDriveVidPid fills the form's vid and pid fields through ref, so each call
            // overwrites that shared state. The result is VID, PID and serial joined with no
            // separator; writeDongleLog hashes it into the AES IV, so changing this format changes
            // the IV for all entries.
            USBDriveSerialNumber getdrive = new USBDriveSerialNumber();
            string driveLetter = getdrive.getDiskLetterFromDiskNumber(driveNumber);
            getdrive.GetDriveVidPid(driveLetter, ref vid, ref pid);
            string driveNames = vid.ToString() + pid.ToString() + getdrive.getSerialNumberFromDriveLetter(driveLetter);
            return driveNames;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string getDongleDrive(System.Collections.ArrayList arr, int skip = 0)
        {
            // Stays empty and is returned as "" when no disk in arr passes every check below.
            var diskNumber = "";
            // Array foreach selection
            foreach (string diskName in arr)
            {
                // Determine whether dongle exist
                // First set module to find dongle
                USBDriveSerialNumber dongleSerial = new USBDriveSerialNumber();
                // resqust DriveLetter;
                string DriveLetter = dongleSerial.getDiskLetterFromDiskNumber(diskName);

                // Disks whose letter cannot be resolved, or whose serial is shorter than four
                // characters, are skipped before any sector is read.
                if (DriveLetter == null)
                {
                    Console.WriteLine("cannot get correct drive letter");
                    continue;
                }
                if (dongleSerial.getSerialNumberFromDriveLetter(DriveLetter).Length < 4)
                {
                    Console.WriteLine("this driver seems like not a dongle, skip");
                    continue;
                }

                // First, we determine whether the dongle is in where exactly, two position have to judge
                // Read the first sector
                byte[] sectorData = new byte[512];
                // Sector 0 holds two 4-byte values at offsets 470–473 and 474–477. Each is copied
                // into the low half of an 8-byte buffer and read with BitConverter in machine byte
                // order, so the upper four bytes stay zero and each value ranges from 0 to
                // 4,294,967,295.
                sectorData = readSector(diskName, 0, sectorData.Length);
                byte[] dataPartitionInfoSize = new byte[8];
                dataPartitionInfoSize[0] = sectorData[470];
                dataPartitionInfoSize[1] = sectorData[471];
                dataPartitionInfoSize[2] = sectorData[472];
                dataPartitionInfoSize[3] = sectorData[473];
                long dataPartitionInfoSizeValue = BitConverter.ToInt64(dataPartitionInfoSize, 0);
                byte[] dataPartitionInfoValid = new byte[8];
                dataPartitionInfoValid[0] = sectorData[474];
                dataPartitionInfoValid[1] = sectorData[475];
                dataPartitionInfoValid[2] = sectorData[476];
                dataPartitionInfoValid[3] = sectorData[477];
                long dataPartitionInfoValidValue = BitConverter.ToInt64(dataPartitionInfoValid, 0);
                long normalPosition = DiskManagement.IoCtl.getDeviceLength(diskName) / 512 / 100 * 99;
                byte[] normalPositionValue = BitConverter.GetBytes(normalPosition);
                long diskTotalSector = DiskManagement.IoCtl.getDeviceLength(diskName) / 512;
                // One percent of the disk's sector count, using integer division.
                long partitionValue = diskTotalSector / 100;
                // Judge data partition info to determine which is data postion
                if (dataPartitionInfoSizeValue > 0 && dataPartitionInfoValidValue > 0)
                {
                    // Example: a disk of 1,000,000 sectors gives partitionValue 10,000, so the
                    // first value must be at least 950,000, the second at most 50,000 and their
                    // sum at most 1,000,000. Values of 960,000 and 40,000 pass, while 960,000 and
                    // 50,000 are rejected as bad position 2.
                    if ((dataPartitionInfoSizeValue >= partitionValue * 95) && (dataPartitionInfoValidValue <= partitionValue * 5) && (dataPartitionInfoSizeValue + dataPartitionInfoValidValue <= diskTotalSector))
                    {
                        // The first value from sector 0 becomes the sector number where the mark
                        // sector is read.
                        normalPosition = dataPartitionInfoSizeValue;
                    }
                    else
                    {
                        Console.WriteLine("bad position 2");
                        continue;
                    }
                }
                else
                {
                    // A zero in either value from sector 0 lands here and the disk is skipped.
                    Console.WriteLine("bad position 1");
                    continue;
                }

                // Get the mark data from and compare it. If it equals to the dongle mark, the drive is dongle
                byte[] tmpsectorData = new byte[512];
                // SequenceEqual also compares lengths, so createDongle.Dongle.firstSector must be
                // exactly as long as the 512 bytes read here.
                byte[] DriveInfo = readSector(diskName, normalPosition, tmpsectorData.Length);
                byte[] DongleMarkInfo = createDongle.Dongle.firstSector;
                if (!DriveInfo.SequenceEqual(DongleMarkInfo)) continue;
                // Matching disks are counted down by skip, so passing 1 returns the second
                // matching dongle, 2 the third, and so on.
                if (skip > 0)
                {
                    skip--;
                    continue;
                };
                diskNumber = diskName;
                break;
             }
            return diskNumber;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
        private bool writeDongleSector(string driveNumber, long sectorNumber, byte[] sectorData)
        {
            // Writes the same data to two copies at sectorNumber + 210 and sectorNumber + 2000,
            // reads both back and compares them byte by byte, over up to three attempts. It
            // returns true only when both copies match within one attempt; e.g. base 950,000 puts
            // the copies at 950,210 and 952,000.
            bool fail = true;
            for (int retrySimulation = 0; retrySimulation < 3; retrySimulation++)
            {
                fail = false;
                writeSector(driveNumber, sectorNumber + 0x000000D2, sectorData);
                writeSector(driveNumber, sectorNumber + 0x000007D0, sectorData);

                byte[] sectorDataBuffer210 = new byte[sectorData.Length];
                byte[] sectorDataBuffer2000 = new byte[sectorData.Length];
                // The comparison loop reads sectorData.Length bytes from each buffer, so it relies
                // on readSector returning at least that many.
                sectorDataBuffer210 = readSector(driveNumber, sectorNumber + 0x000000D2, sectorDataBuffer210.Length);
                sectorDataBuffer2000 = readSector(driveNumber, sectorNumber + 0x000007D0, sectorDataBuffer2000.Length);

                for (int i = 0; i < sectorData.Length; i++)
                {
                    // A mismatch in either copy at any index fails the whole attempt; the log
                    // shows the index and the three byte values.
                    if (sectorDataBuffer210[i] != sectorData[i] || sectorDataBuffer2000[i] != sectorData[i])
                    {
                        Console.WriteLine("writeDongleSector error at index {0}, {1} {2} {3}", i, sectorDataBuffer210[i], sectorDataBuffer2000[i], sectorData[i]);
                        fail = true;
                        break;
                    }
                }

                if (!fail)
                {
                    Console.WriteLine("Write dongle sector succeeded.");
                    break;
                }

                Console.WriteLine("Write dongle sector failed. Retry {0}", retrySimulation + 1);
                // The sleep also runs after the third failed attempt, before failure is reported.
                System.Threading.Thread.Sleep(WaitDisc_SleepTime);
            }
            if (fail)
            {
                Console.WriteLine("Write dongle sector failed 3 times. Fatal error.");
            }
            return !fail;
        }

        /// <summary>
        /// Write data to a sector. The sector data is cleared before the
        /// new data is written.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
        private void writeSector(string driveNumber, long sectorNumber, byte[] sectorData)
        {
            // The loop makes at most two passes: success breaks out, a first exception sets
            // failSimulation and continues, and a second exception is logged and then breaks.
            bool failSimulation = false;
            for (int retrySimulation = 0; retrySimulation >= 0; retrySimulation++)
            {
                try
                {
                    // When the shared dongle stream is open and the target is the dongle's drive,
                    // that stream is reused and left open; any other drive gets its own ReadWrite
                    // stream that is closed after the write.
                    if (dongle != null && driveNumber.Equals(createDongle.Dongle.drive))
                    {
                        // DiskSector takes a byte offset, so the sector number is multiplied by
                        // 512; e.g. sector 950,210 becomes offset 486,507,520.
                        DiskLib.DiskSector diskSector = new DiskLib.DiskSector(sectorNumber * 512);
                        diskSector.SectorSize = sectorData.Length;
                        byte[] blankSector = new byte[sectorData.Length];
                        // Data holds a zeroed buffer of the write length during the seek, and is
                        // swapped for sectorData only just before WriteSector.
                        diskSector.Data = blankSector;
                        dongle.SeekSector(diskSector);
                        diskSector.Data = sectorData;
                        dongle.WriteSector(diskSector);
                        break;
                    }
                    else
                    {
                        DiskLib.DiskStream dSectors = new DiskLib.DiskStream(driveNumber, FileAccess.ReadWrite);
                        DiskLib.DiskSector dongleSector = new DiskLib.DiskSector(sectorNumber * 512);
                        dongleSector.SectorSize = sectorData.Length;
                        byte[] blankSector = new byte[sectorData.Length];
                        dongleSector.Data = blankSector;
                        dSectors.SeekSector(dongleSector);
                        dongleSector.Data = sectorData;
                        dSectors.WriteSector(dongleSector);
                        dSectors.Close();
                    }
                }
                catch (Exception e)
                {
                    // A second exception is swallowed, so the caller gets no signal that the write
                    // failed; writeDongleSector notices only through its read-back.
                    if (failSimulation)
                    {
                        Console.WriteLine("writeSector failed because of exception: {0}", e.Message);
                        Console.WriteLine("Drive: {0} Dongle: {1}", driveNumber, dongle);
                    }
                    else
                    {
                        Console.WriteLine("writeSector failed because of exception: {0}. Retry it.", e.Message);
                        Console.WriteLine("Drive: {0} Dongle: {1}", driveNumber, dongle);
                        // Before the retry, the shared dongle stream is closed and reopened in
                        // ReadWrite mode on driveNumber. Every later call that takes the dongle
                        // path then uses this new stream.
                        if (dongle != null)
                        {
                            dongle.Close();
                            dongle = new DiskLib.DiskStream(driveNumber, FileAccess.ReadWrite);
                        }
                        failSimulation = true;
                        continue;
                    }
                }
                break;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
        private byte[] readSector(string driveNumber, long sectorNumber, int readLength)
        {
            // Uses the same two-pass retry as writeSector. After a second failure it does not
            // throw; it returns the Data of a newly built DiskSector that no read has filled.
            bool failSimulation = false;
            byte[] driveReadResult;
            for (int retrySimulation = 0; ; retrySimulation++)
            {
                try
                {
                    if (dongle != null && driveNumber.Equals(createDongle.Dongle.drive))
                    {
                        DiskLib.DiskSector diskSector = new DiskLib.DiskSector(sectorNumber * 512);
                        // readLength may exceed one sector; writeDongleLog reads its whole log
                        // area in one call of logCountLimit * logEntrySize bytes.
                        diskSector.SectorSize = readLength;
                        byte[] blankSector = new byte[readLength];
                        diskSector.Data = blankSector;
                        dongle.SeekSector(diskSector);
                        dongle.ReadSector(diskSector);
                        driveReadResult = diskSector.Data;
                        break;
                    }
                    else
                    {
                        // Other drives are opened read-only for each call and closed right after
                        // the read.
                        DiskLib.DiskStream dSectors = new DiskLib.DiskStream(driveNumber, FileAccess.Read);
                        DiskLib.DiskSector dongleSector = new DiskLib.DiskSector(sectorNumber * 512);
                        dongleSector.SectorSize = readLength;
                        byte[] blankSector = new byte[readLength]; //append data array
                        dongleSector.Data = blankSector;
                        dSectors.SeekSector(dongleSector);
                        dSectors.ReadSector(dongleSector);
                        dSectors.Close();
                        driveReadResult = dongleSector.Data;
                    }
                }
                catch (Exception e)
                {
                    if (failSimulation)
                    {
                        Console.WriteLine("readSector failed because of exception: {0}", e.Message);
                        Console.WriteLine("Drive: {0} Dongle: {1}", driveNumber, dongle);
                        DiskLib.DiskSector dongleSector = new DiskLib.DiskSector(sectorNumber * 512);
                        driveReadResult = dongleSector.Data;
                    }
                    else
                    {
                        Console.WriteLine("readSector failed because of exception: {0}. Retry it.", e.Message);
                        Console.WriteLine("Drive: {0} Dongle: {1}", driveNumber, dongle);
                        if (dongle != null)
                        {
                            dongle.Close();
                            dongle = new DiskLib.DiskStream(driveNumber, FileAccess.ReadWrite);
                        }
                        failSimulation = true;
                        continue;
                    }
                }
                break;
            }
            return driveReadResult;
        }

        /// <summary>
        /// Extra the dlltmp zip file and use in runtime
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void extraDll()
        {
            try
            {
                // Init at first time
                deleteDlltmp();

                // deleteDlltmp has just run, so extraction is skipped only when it could not
                // remove DiscUtils.Core.dll, e.g. while that file is locked.
                if (!File.Exists(@"dlltmp/DiscUtils.Core.dll"))
                {
                    string zipPath = @"dlltmp.zip";
                    using (Ionic.Zip.ZipFile zip = Ionic.Zip.ZipFile.Read(zipPath))
                    {
                        zip.Password = "ZIP_PASSWORD_PLACEHOLDER";
                        // Unpacks dlltmp.zip from the working directory into the dlltmp folder,
                        // overwriting existing files; a missing zip or wrong password ends up in
                        // the catch and is only logged.
                        zip.ExtractAll(@"dlltmp", Ionic.Zip.ExtractExistingFileAction.OverwriteSilently);
                    }
                }
            }
            catch (Exception se)
            {
                Console.WriteLine("Cannot extra dlltmp to modulized embeded: " + se.Message);
            }
        }

        /// <summary>
        /// Try to delete the dll if exist in the path
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
        private void deleteDlltmp()
        {
            // Makes up to three passes over the same five files. The first exception ends all
            // remaining passes and is discarded.
            try
            {
                // Try 3 times
                for (int i = 0; i < 3; i++)
                {
                    if (File.Exists(@"dlltmp/DiscUtils.Core.dll"))
                        File.Delete(@"dlltmp/DiscUtils.Core.dll");
                    if (File.Exists(@"dlltmp/DiscUtils.Iso9660.dll"))
                        File.Delete(@"dlltmp/DiscUtils.Iso9660.dll");
                    if (File.Exists(@"dlltmp/DiscUtils.Streams.dll"))
                        File.Delete(@"dlltmp/DiscUtils.Streams.dll");
                    if (File.Exists(@"dlltmp/DiscUtils.Udf.dll"))
                        File.Delete(@"dlltmp/DiscUtils.Udf.dll");
                    if (File.Exists(@"dlltmp/Ionic.Zip.dll"))
                        File.Delete(@"dlltmp/Ionic.Zip.dll");
                }
            }
            catch (Exception e)
            {
                // We won't care any dll if exist
                e.ToString();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
        private void deleteDll()
        {
            // stat -1 marks the first pass, which skips the sleep; every later pass sleeps
            // WaitDisc_SleepTime first. stat counts the files still present in a pass, and the
            // loop stops only after a pass finds none. E.g. pass 1 deletes five files, pass 2
            // finds none so stat is 0, and pass 3 breaks at once; there are at most 20 passes.
            int stat = -1;
            for (int i = 0; i < 20; i++)
            {
                if (stat == 0)
                    break;

                if (stat != -1) System.Threading.Thread.Sleep(WaitDisc_SleepTime);
                stat = 0;

                // An exception on a locked file ends the current pass with stat above zero, so the
                // next pass tries again after the sleep.
                try
                {
                    if (File.Exists(@"dlltmp/DiscUtils.Core.dll"))
                    {
                        stat += 1;
                        File.Delete(@"dlltmp/DiscUtils.Core.dll");
                    }
                    if (File.Exists(@"dlltmp/DiscUtils.Iso9660.dll"))
                    {
                        stat += 1;
                        File.Delete(@"dlltmp/DiscUtils.Iso9660.dll");
                    }
                    if (File.Exists(@"dlltmp/DiscUtils.Streams.dll"))
                    {
                        stat += 1;
                        File.Delete(@"dlltmp/DiscUtils.Streams.dll");
                    }
                    if (File.Exists(@"dlltmp/DiscUtils.Udf.dll"))
                    {
                        stat += 1;
                        File.Delete(@"dlltmp/DiscUtils.Udf.dll");
                    }
                    if (File.Exists(@"dlltmp/Ionic.Zip.dll"))
                    {
                        stat += 1;
                        File.Delete(@"dlltmp/Ionic.Zip.dll");
                    }
                }
                catch (Exception e)
                {
                    // A file still locked is tried again on the next pass
                    e.ToString();
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
        private void writeDongleLog(string dIsoPos, string state)
        {
            try
            {
                // Increments the dongle's log counter, stores it in the count sector and records
                // one encrypted entry in a ring of logCountLimit slots. It does nothing when the
                // shared dongle stream is null.
                if (dongle == null)
                {
                    Console.WriteLine("dongle == null");
                    return;
                }

                string driveNumber = createDongle.Dongle.drive;
                long dataPartitionAddress = createDongle.Dongle.DataPartitionAddress;

                byte[] dongleFirstSector = new byte[512];
                // The count sector is read from its first copy at DataPartitionAddress + 210. Only
                // its leading bytes are changed below, so the rest of the sector is written back
                // as read.
                dongleFirstSector = readSector(driveNumber, dataPartitionAddress + 0x000000D2, dongleFirstSector.Length);

                int dongleLogSectorSize = logCountLimit * logEntrySize;
                byte[] dongleLogSectorData = new byte[dongleLogSectorSize];
                // The log area starts at DataPartitionAddress + 218 and is read and rewritten as
                // one block of logCountLimit * logEntrySize bytes.
                dongleLogSectorData = readSector(driveNumber, dataPartitionAddress + 0x000000da, dongleLogSectorData.Length);

                // logCount is raised in memory before any write, so it stays raised even when the
                // writes below fail.
                createDongle.Dongle.logCount++;
                string logCountValueString = createDongle.Dongle.logCount.ToString();
                byte[] logValueData;
                byte[] logCountValueData = System.Text.Encoding.UTF8.GetBytes(logCountValueString);
                byte[] logValueName = System.Text.Encoding.UTF8.GetBytes("LC");

                // The count is stored as decimal UTF-8 text followed by "LC", with no length
                // field; e.g. count 12 writes '1','2','L','C' into bytes 0 to 3.
                int k = 0;
                for (k = 0; k < logCountValueData.Length; k++)
                {
                    dongleFirstSector[k] = logCountValueData[k];
                }
                int kk;
                for (kk = 0; kk < logValueName.Length; kk++)
                {
                    dongleFirstSector[logCountValueData.Length + kk] = logValueName[kk];
                }

                // writeDongleSector gets the base address and adds 210 and 2000 itself, so both
                // copies receive the new count. A failure is only logged, and the log entry below
                // is still written.
                if (!writeDongleSector(driveNumber, dataPartitionAddress, dongleFirstSector))
                {
                    Console.WriteLine("writeDongleSector failed");
                }

                // calculate bytes after data encrypted

                DateTime systemTime = DateTime.Now;
                // Fields are joined by '!': count, date and time with no separator between them,
                // machine name, dIsoPos, the allowed, done and failed process counts, and state.
                string logEntryString = createDongle.Dongle.logCount + 
                    "!" + systemTime.ToShortDateString() +
                    systemTime.ToShortTimeString() + 
                    "!" + createDongle.Dongle.machineName + 
                    "!" + dIsoPos + 
                    "!" + createDongle.Dongle.NumProcessesAllowed + 
                    "!" + createDongle.Dongle.NumProcessesDone + 
                    "!" + createDongle.Dongle.NumProcessesFailed + 
                    "!" + state;

                MD5CryptoServiceProvider dongleMd5 = new MD5CryptoServiceProvider();
                SHA256 sha256 = new SHA256Managed();

                // The key is the 32-byte SHA-256 of a fixed string, giving AES-256. The IV is the
                // 16-byte MD5 of getDriveData for this drive, so an entry decrypts only with that
                // drive's VID, PID and serial.
                byte[] dongleSHA265 = sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes("DONGLE_LOG_KEY_PLACEHOLDER"));
                byte[] dongleMd5Data = dongleMd5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(getDriveData(driveNumber)));
                byte[] logData = EncryptStringToBytes_Aes(logEntryString, dongleSHA265, dongleMd5Data);

                int j;
                for (j = 0; j < logData.Length; j++)
                {
                    // The slot is (logCount - 1) % logCountLimit, so a full ring overwrites its
                    // oldest slot; e.g. with a limit of 10, count 12 writes slot 1 at offset
                    // logEntrySize. The ciphertext plus the two "LC" bytes must fit in
                    // logEntrySize; otherwise they run into the next slot, or past the buffer,
                    // where the exception is caught and logged.
                    dongleLogSectorData[((createDongle.Dongle.logCount - 1) % logCountLimit) * logEntrySize + j] = logData[j];
                }
                int jj;
                for (jj = 0; jj < logValueName.Length; jj++)
                {
                    dongleLogSectorData[((createDongle.Dongle.logCount - 1) % logCountLimit) * logEntrySize + logData.Length + jj] = logValueName[jj];
                }

                // The log area goes through writeSector alone, so it has a single copy and no
                // read-back check, unlike the count sector.
                writeSector(driveNumber, dataPartitionAddress + 0x000000da, dongleLogSectorData);

                string showLogError = "preparing logs for the ISO verification, verifying the iso file " + createDongle.Dongle.logCount.ToString();
                Console.WriteLine(showLogError);
                // Shows the 1-based slot number, e.g. "2 / 10" for count 12 with a limit of 10.
                Console.WriteLine("Log Count Number: {0} / limit {1}", ((createDongle.Dongle.logCount - 1) % logCountLimit) + 1, logCountLimit);
            }
            catch (UnauthorizedAccessException uae)
            {
                // Access denied while writing is shown to the user in a message box; every other
                // exception is only written to the console.
                uae.ToString();
                string message = "Get exception in writing dongle.Fail to run this app.Please contact to an administrator admin@support.example for more information.";
                string caption = "ERROR";
                MessageBoxButtons buttons = MessageBoxButtons.OK;
                MessageBox.Show(message, caption, buttons);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void UnloadModule(string moduleName)
        {
            // Use for clean
            foreach (System.Diagnostics.ProcessModule mod in System.Diagnostics.Process.GetCurrentProcess().Modules)
            {
                // Calls FreeLibrary with the base address, which is the module's handle, for every
                // module of this process whose name matches exactly and case-sensitively. Each
                // call drops one load reference, so a module loaded more than once can stay
                // mapped.
                if (mod.ModuleName != moduleName)
                    continue;
                createDongle.NativeMethods.FreeLibrary(mod.BaseAddress);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OCP_CheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // Checking enables the OCP buttons and unchecking disables them; both paths log the
            // same message.
            if (OCP_CheckBox.Checked)
            {
                Console.WriteLine("Optical Clone Protection starts to choose");
                buttonEnableOCP();
                return;
            }
            Console.WriteLine("Optical Clone Protection starts to choose");
            buttonDisableOCP();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void Build_Master_Disc_CheckedChanged(object sender, EventArgs e)
        {
            // Only logs; choosing this option has no other effect in this handler.
            Console.WriteLine("Build Master Disc start to choose");
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void createCPIDisc_Form(bool isAutoStart, List<string> buildpath)
        {
            // The dialog is seeded with the current selections after this load. On OK they are
            // copied back, BuildMasetDisc_ImgBurn runs, and the values are loaded again; any other
            // result changes nothing further.
            load_default_values(false);
            Console.WriteLine("createCPIDisc_Form(); SelectedDrive:{0}, SelectedDVDWriteSpeed:{1}, SelectedDVDDLWriteSpeed:{2}, SelectedBDWriteSpeed:{3}, SelectedBDDLWriteSpeed:{4}, isVerifyDisc:{5}, isEjectDisc:{6}", SelectedDrive, SelectedDVDWriteSpeed, SelectedDVDDLWriteSpeed, SelectedBDWriteSpeed, SelectedBDDLWriteSpeed, isVerifyDisc, isEjectDisc);

            Form3 F3 = new Form3(drivelist, SelectedDrive, SelectedDVDWriteSpeed, SelectedDVDDLWriteSpeed, SelectedBDWriteSpeed, SelectedBDDLWriteSpeed, isVerifyDisc, isEjectDisc, isAutoStart, buildpath);
            F3.StartPosition = FormStartPosition.CenterParent;
            var result = F3.ShowDialog();

            // if user pressed Ok Button
            if (result == DialogResult.OK)
            {
                // For an auto-start build the buildpath argument is kept and BuildFilePath is not
                // replaced; a manual build takes the list chosen in the dialog.
                if (!isAutoStart)
                {
                    BuildFilePath.Clear();
                    BuildFilePath = F3.returnBuildFilePath();
                }

                SelectedDrive = F3.returnSelectedDrive();
                SelectedDVDWriteSpeed = F3.returnSelectedDVDspeed();
                SelectedDVDDLWriteSpeed = F3.returnSelectedDVDDLspeed();
                SelectedBDWriteSpeed = F3.returnSelectedBDspeed();
                SelectedBDDLWriteSpeed = F3.returnSelectedBDDLspeed();
                isVerifyDisc = F3.returnVerifyDisc();
                isEjectDisc = F3.returnEjectDisc();
                BuildMasetDisc_ImgBurn();
                load_default_values(false);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void createCPIDiscToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // A manual build starts with BuildFilePath cleared, and that same list is passed in as
            // buildpath.
            BuildFilePath.Clear();
            createCPIDisc_Form(false, BuildFilePath);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void defaultBurningOptionsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Console.WriteLine("preference clicked(); SelectedDrive:{0}, SelectedDVDWriteSpeed:{1}, SelectedDVDDLWriteSpeed:{2}, SelectedBDWriteSpeed:{3}, SelectedBDDLWriteSpeed:{4}, isVerifyDisc:{5}, isEjectDisc:{6}", SelectedDrive, SelectedDVDWriteSpeed, SelectedDVDDLWriteSpeed, SelectedBDWriteSpeed, SelectedBDDLWriteSpeed, isVerifyDisc, isEjectDisc);

            Form2 F2 = new Form2(drivelist, SelectedDrive, SelectedDVDWriteSpeed, SelectedDVDDLWriteSpeed, SelectedBDWriteSpeed, SelectedBDDLWriteSpeed, isVerifyDisc, isEjectDisc);
            F2.StartPosition = FormStartPosition.CenterParent;
            var result = F2.ShowDialog();

            // if user pressed Ok Button
            if (result == DialogResult.OK)
            {
                // Unlike createCPIDisc_Form, OK here also stores the choices in user settings and
                // saves them, without starting a build.
                SelectedDrive = F2.returnSelectedDrive();
                SelectedDVDWriteSpeed = F2.returnSelectedDVDspeed();
                SelectedDVDDLWriteSpeed = F2.returnSelectedDVDDLspeed();
                SelectedBDWriteSpeed = F2.returnSelectedBDspeed();
                SelectedBDDLWriteSpeed = F2.returnSelectedBDDLspeed();
                isVerifyDisc = F2.returnVerifyDisc();
                isEjectDisc = F2.returnEjectDisc();

                Properties.Settings.Default.SelectedWriter = SelectedDrive;
                Properties.Settings.Default.DVDWriteSpeed = SelectedDVDWriteSpeed;
                Properties.Settings.Default.DVDDLWriteSpeed = SelectedDVDDLWriteSpeed;
                Properties.Settings.Default.BDWriteSpeed = SelectedBDWriteSpeed;
                Properties.Settings.Default.BDDLWriteSpeed = SelectedBDDLWriteSpeed;
                Properties.Settings.Default.isVerifyDisc = isVerifyDisc;
                Properties.Settings.Default.isEjectDisc = isEjectDisc;
                Properties.Settings.Default.Save();

                Console.WriteLine("defaultBurningOptionsToolStripMenuItem_Click(); SelectedDrive:{0}, SelectedDVDWriteSpeed:{1}, SelectedDVDDLWriteSpeed:{2}, SelectedBDWriteSpeed:{3}, SelectedBDDLWriteSpeed:{4}, isVerifyDisc:{5}, isEjectDisc:{6}", SelectedDrive, SelectedDVDWriteSpeed, SelectedDVDDLWriteSpeed, SelectedBDWriteSpeed, SelectedBDDLWriteSpeed, isVerifyDisc, isEjectDisc);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void Dispose(bool disposing)
        {
            // The USB event handlers are removed before the components and the base form are
            // disposed.
            RemoveRUSBhandler();
            RemoveIUSBhandler();
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
