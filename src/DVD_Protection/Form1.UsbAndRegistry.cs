/*
 * Copies disc data with a retrying stream writer and runs the Blu-ray create-then-verify pass with
 * debug logging. It also watches WMI for USB insert and removal to recheck the dongle, switches
 * form controls by license state, and keeps AES-encrypted counters in the current-user registry.
 * It also rewrites an encrypted record block on the dongle device. In convertBD, bdUDFImage.create
 * runs first and bdUDFImage.verify runs only if create succeeded; the bad-file lists are refreshed
 * after each, then UDF_BD_DVD_output_log builds a name with getLogName and writes the files.
 * registerMinus and registerPlus decrypt a stored number, write it back changed, then marshal the
 * remaining count to the UI thread through Invoke. State shared across these methods includes
 * bwConvert, currStage, JobBadFiles, JobReadErrorFiles, the two USB watcher fields and
 * createDongle.Dongle.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Management;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms.Design;
using System.Security.Cryptography;
using System.Security.Permissions;

using Microsoft.Win32;
using System.Security.Principal;

using FileSystem;
using DiskManagement;


namespace DVD_Protection {
    public partial class Form1 : System.Windows.Forms.Form {

        /// <summary>
        /// Writes count bytes and confirms the write by the change in Position, so dIsoStream must
        /// be seekable. A short write rewinds to the saved start, waits ReadDisc_TimeOutCount
        /// milliseconds and tries again, up to 5 attempts. An exception ends the method at once
        /// without a retry. Either failure cancels bwConvert and shows a message box. Example:
        /// Position 2048 and count 2048 give Position 4096 after the write, so lenWritten is 2048
        /// and the loop stops on the first pass.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool Write_Stream(Stream dIsoStream, byte[] buffer, Int32 offset, Int32 count) {
            bool isSuccess = false;
            Int32 lenWritten = -1;
            // Captured once before the loop so that every retry rewinds to the same start and
            // never appends after a partial write.
            long position_before_write = dIsoStream.Position;

            for (int k = 0; k < 5; k++) {
                try {
                    dIsoStream.Write(buffer, offset, count);
                }
                catch (System.Exception e) {
                    bwConvert.CancelAsync();
                    Console.WriteLine("[Form1][Write_Stream] Write data error : {0}", e.Message);
                    MessageBox.Show("Write data error : " + e.Message, LanguageString.MessageBoxTitle_Error);
                    return false;
                }
                lenWritten = (Int32)(dIsoStream.Position - position_before_write);
                if (lenWritten == count) {
                    isSuccess = true;
                    break;
                }
                else {
                    Console.WriteLine("[Form1][Write_Stream] Can't write stream! Try again after 2 sec... Position_now={0} before_pos={1}", dIsoStream.Position, position_before_write);
                    System.Threading.Thread.Sleep(ReadDisc_TimeOutCount);
                    // Rewinding matters: without it the next attempt would write after the partial
                    // data and the Position check would never match count.
                    dIsoStream.Position = position_before_write;
                    Console.WriteLine("[Form1][Write_Stream] Restore position into prev. Retried_Count= {0}", k + 1);
                }
            }
            if (isSuccess == false) {
                bwConvert.CancelAsync();
                Console.WriteLine("[Form1][Write_Stream] Abort...disc cann't be reduplicate!");
                MessageBox.Show("Unable to copy disc!\n\rPlease use a different disc or start at a different position.", LanguageString.MessageBoxTitle_Error);
            }
            return isSuccess;
        }

        /// <summary>
        /// Builds the log name from a local timestamp, ProgramVersion, "_" and a source name. When
        /// sIsoPos is on a CD-ROM drive, the source name is the drive's volume label; otherwise it
        /// is the file name without extension. Example: a non-CD source "movie.iso" gives stamp +
        /// ProgramVersion + "_movie". DVD names get one extra digit, tenths of a second, in the
        /// stamp.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string getLogName(bool isDVD) {
            string dateStamp = "yyyyMMddHHmmss";
            if (isDVD) {
                dateStamp = "yyyyMMddHHmmssf";
            }
            string logNameHead;
            if (new System.IO.DriveInfo(this.sIsoPos).DriveType == System.IO.DriveType.CDRom) {
                logNameHead = DateTime.Now.ToString(dateStamp) + this.ProgramVersion + "_" + Path.GetFileNameWithoutExtension(new System.IO.DriveInfo(this.sIsoPos).VolumeLabel);
            }
            else {
                logNameHead = DateTime.Now.ToString(dateStamp) + this.ProgramVersion + "_" + System.IO.Path.GetFileNameWithoutExtension(this.sIsoPos);
            }
            return logNameHead;
        }

        /// <summary>
        /// Runs only when Support.StringTable.e9hbgLJxU returns true for the given argument. Any
        /// exception is written to the console and swallowed, so a logging failure never reaches
        /// the conversion code. The isDVD flag picks whether dvdUDFImage or bdUDFImage writes the
        /// debug files.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void UDF_BD_DVD_output_log(bool isDVD, bool isMountFail, bool formatFail, bool createFail, bool verifyFail) {

            if (Support.StringTable.e9hbgLJxU(1323 - 1207)) {
                Console.WriteLine("[Form1][UDF_BD_output_log] Enter isDVD={0} isMountFail={1} formatFail={2} createFail={3} verifyFail={4}", new object[] { isDVD, isMountFail, formatFail, createFail, verifyFail });
                try {

                    //Make Log
                    string logNameHead = getLogName(isDVD);
                    bool isWriteLogAlways = false;
                    bool isWriteLog = false;
                    //Force write log
                    if (this.sourceIso.size > 10485760L) {
                        if (isMountFail || formatFail || createFail || verifyFail) {
                            isWriteLogAlways = true;
                        }
                        if (createFail || verifyFail) {
                            isWriteLog = true;
                        }
                    }
                    //Write Log
                    string path = getAppDataPath_LogDir(logNameHead);
                    if (isDVD) {
                        dvdUDFImage.outputDebugFiles(path, true, true, isWriteLogAlways, isWriteLog);
                    }
                    else {
                        bdUDFImage.outputDebugFiles(path, true, true, isWriteLogAlways, isWriteLog);
                    }
                }
                catch (System.Exception e) {
                    Console.WriteLine("[Form1][UDF_BD_output_log] Exception : " + e.Message);
                }
            }
        }
        /// <summary>
        /// Returns ERROR_SUCCESS without doing any work when Support.StringTable.e9hbgLJxU returns
        /// true for its argument. Otherwise a 500 ms repeating timer calls debugShowProgress while
        /// currStage moves from 1 (create) to 2 (verify) to 3 (finished). The returned code is
        /// verify's result when verify ran, otherwise create's failure code.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private FileSystem.ErrorCode convertBD(Stream sIsoStream, Stream dIsoStream) {
            if (Support.StringTable.e9hbgLJxU(1851 - 1731)) {
                return FileSystem.ErrorCode.ERROR_SUCCESS;
            }

            //debug
            System.Timers.Timer timer = new System.Timers.Timer(500);
            timer.AutoReset = true;
            timer.Elapsed += new System.Timers.ElapsedEventHandler(this.debugShowProgress);
            timer.Start();

            this.currStage = 1;

            bool isCreateFail = false;
            bool isVerifyFail = false;


            // Cleared before create so that lists left from an earlier job cannot show up if
            // create throws before they are replaced.
            JobBadFiles.Clear();
            JobReadErrorFiles.Clear();

            //Begin Create and Verify Dst BD
            FileSystem.ErrorCode createState = bdUDFImage.create(sIsoStream, dIsoStream, true, bwConvert);
            Console.WriteLine("[Form1][convertBD] Create BD Complete. error_code {0}", createState);
            // These lists are replaced again after verify, so the lists the job ends with come
            // from the last stage that ran.
            JobBadFiles = bdUDFImage.getBadFileList();
            for (int i = 0; i < JobBadFiles.Count; i++) {
                Console.WriteLine("[Form1][convertBD] Bad File {0}  {1}", i + 1, JobBadFiles[i]);
            }
            JobReadErrorFiles = bdUDFImage.getReadErrorFileList();
            for (int i = 0; i < JobReadErrorFiles.Count; i++) {
                Console.WriteLine("[Form1][convertBD] Read Error File {0}  {1}", i + 1, JobReadErrorFiles[i]);
            }

            if (createState != FileSystem.ErrorCode.ERROR_SUCCESS) {
                Console.WriteLine("[Form1][convertBD] Create BD Fail!!!");
                isCreateFail = true;
            }
            else {
                currStage = 2;
                FileSystem.ErrorCode verifyState = bdUDFImage.verify(sIsoStream, dIsoStream, false, bwConvert);
                Console.WriteLine("[Form1][convertBD] Verify BD Complete verifyState {0}", verifyState);
                JobBadFiles = bdUDFImage.getBadFileList();
                for (int i = 0; i < JobBadFiles.Count; i++) {
                    Console.WriteLine("[Form1][convertBD] Bad File {0}  {1}", i + 1, JobBadFiles[i]);
                }
                JobReadErrorFiles = bdUDFImage.getReadErrorFileList();
                for (int i = 0; i < JobReadErrorFiles.Count; i++) {
                    Console.WriteLine("[Form1][convertBD] Read Error File {0}  {1}", i + 1, JobReadErrorFiles[i]);
                }

                if (verifyState != FileSystem.ErrorCode.ERROR_SUCCESS) {
                    Console.WriteLine("[Form1][convertBD] Verify BD Fail!!!");
                    isVerifyFail = true;
                }
                // Overwriting createState makes the return value reflect verification, which is
                // the final word on a successful create.
                createState = verifyState;
            }

            // The timer is stopped before log output, so debugShowProgress does not fire during
            // logging. The mount and format flags are always false for this BD path.
            timer.Stop();
            //output Log
            UDF_BD_DVD_output_log(false, false, false, isCreateFail, isVerifyFail);

            currStage = 3;
            return createState;
        }
        /// <summary>
        /// Maps each byte to the char with the same code value, 0 to 255, and appends length bytes
        /// starting at pos. Reading past the end of buf throws IndexOutOfRangeException. A length
        /// of 0 returns an empty string.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string getString(int pos, byte[] buf, int length) {
            string retString = "";

            for (int i = 0; i < length; i++) {
                retString += Convert.ToChar(buf[pos + i]);
            }
            return retString;
        }

        // Dongle
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AddRemoveUSBHandler() {
            ManagementScope objScope = new ManagementScope(Support.StringTable.eh1msj65w(27280));
            try {
                objScope.Options.EnablePrivileges = true;
                WqlEventQuery objEventQuery = new WqlEventQuery();
                objEventQuery.EventClassName = Support.StringTable.eh1msj65w(27304);
                objEventQuery.WithinInterval = new TimeSpan(0, 0, 3);
                objEventQuery.Condition = Support.StringTable.eh1msj65w(27354);

                usbRemoveWatcher = new ManagementEventWatcher(objScope, objEventQuery);
                usbRemoveWatcher.EventArrived += new EventArrivedEventHandler(USBRemoved);
                usbRemoveWatcher.Start();
            }
            catch (System.Exception err) {
                Console.WriteLine(err.ToString());
                if (usbRemoveWatcher != null) {
                    usbRemoveWatcher.Stop();//Now Stop the EventWatcher
                    usbRemoveWatcher.Dispose();
                    usbRemoveWatcher = null;                  //Cleanup
                }
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AddInsertUSBHandler() {
            ManagementScope objScope = new ManagementScope(Support.StringTable.eh1msj65w(27450));
            try {
                objScope.Options.EnablePrivileges = true;
                WqlEventQuery objEventQuery = new WqlEventQuery();
                objEventQuery.EventClassName = Support.StringTable.eh1msj65w(27474);
                objEventQuery.WithinInterval = new TimeSpan(0, 0, 3);
                objEventQuery.Condition = Support.StringTable.eh1msj65w(27524);

                usbInsertWatcher = new ManagementEventWatcher(objScope, objEventQuery);
                usbInsertWatcher.EventArrived += new EventArrivedEventHandler(USBInserted);
                usbInsertWatcher.Start();
            }
            catch (System.Exception err) {
                Console.WriteLine(err.ToString());
                if (usbInsertWatcher != null) {
                    usbInsertWatcher.Stop();            //Now Stop the EventWatcher
                    usbInsertWatcher.Dispose();
                    usbInsertWatcher = null;                  //Cleanup
                }
            }
        }
        /// <summary>
        /// Does nothing while OCP_CheckBox is checked. Otherwise it rechecks the dongle with
        /// chkDongle2(false). If no dongle name was found after that, it calls chkDongle2(true) as
        /// a second attempt.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void USBInserted(object sender, System.EventArgs e) {
            if (OCP_CheckBox.Checked == false) {
                Console.WriteLine(Support.StringTable.eh1msj65w(27620));
                chkDongle2(false);
                if (createDongle.Dongle.DongleName.Equals("")) {
                    chkDongle2(true);
                }
            }
        }
        /// <summary>
        /// Removal runs only the chkDongle2(false) check, with no second attempt, and is skipped
        /// while OCP_CheckBox is checked.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void USBRemoved(object sender, System.EventArgs e) {
            if (OCP_CheckBox.Checked == false) {
                Console.WriteLine(Support.StringTable.eh1msj65w(27666));
                chkDongle2(false);
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void RemoveRUSBhandler() {
            if (usbRemoveWatcher != null) {
                usbRemoveWatcher.Stop();//Now Stop the EventWatcher
                usbRemoveWatcher.Dispose();
                usbRemoveWatcher = null;                  //Cleanup
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void RemoveIUSBhandler() {
            if (usbInsertWatcher != null) {
                usbInsertWatcher.Stop();//Now Stop the EventWatcher
                usbInsertWatcher.Dispose();
                usbInsertWatcher = null;                  //Cleanup
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void UIchange_abort_disableButton() {
            abortBtn.Enabled = false;
        }
        /// <summary>
        /// Called through Invoke from registerMinus and registerPlus with -1. It returns early when
        /// Support.StringTable.e9hbgLJxU returns true for its argument. States -1 and -2 cancel
        /// bwConvert only when convertState is 0 and cancellation is supported. -2 also sets
        /// DongleExpired. -3 sets DongleNotFound but does not cancel. Any other value leaves label2
        /// unchanged but still disables the controls below.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void UIchange_disableButton(int state) {
            if (Support.StringTable.e9hbgLJxU(124)) {
                return;
            }
            if (state.Equals(-1)) {
                label2.Text = LanguageString.Message_dongle_error;
                if (this.convertState == 0) {
                    if (bwConvert.WorkerSupportsCancellation == true) {
                        bwConvert.CancelAsync();
                    }
                }
                label2.BackColor = Color.IndianRed;
            }
            else if (state.Equals(-2)) {
                label2.Text = LanguageString.Message_dongle_expired;
                if (this.convertState == 0) {
                    if (bwConvert.WorkerSupportsCancellation == true) {
                        bwConvert.CancelAsync();
                    }
                }
                label2.BackColor = Color.IndianRed;
                DongleExpired = true;
            }
            else if (state.Equals(-3)) {
                label2.Text = LanguageString.Message_USB_Dongle_Not_Found;
                label2.BackColor = Color.IndianRed;
                DongleNotFound = true;
            }



            // Browse and Go controls are disabled for every state, while the OCP checkbox and the
            // CPI options menu stay enabled so those settings can still be changed.
            browseSourceBtn.Enabled = false;
            browseDestinationBtn.Enabled = false;
            browseDiscBtn.Enabled = false;
            goBtn.Enabled = false;

            browseSourceToolStripMenuItem.Enabled = false;
            browseDestinationToolStripMenuItem.Enabled = false;
            browseDiscToolStripMenuItem.Enabled = false;
            OCP_CheckBox.Enabled = true;
            cPIOptionsToolStripMenuItem.Enabled = true;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void UIchange_enableButton(string state) {
            label2.BackColor = SystemColors.Info;
            label2.Text = state;
            // enable button
            browseSourceBtn.Enabled = true;
            browseDiscBtn.Enabled = true;
            browseDestinationBtn.Enabled = false;

            browseDestinationToolStripMenuItem.Enabled = false;
            browseSourceToolStripMenuItem.Enabled = true;
            browseDiscToolStripMenuItem.Enabled = true;
            OCP_CheckBox.Enabled = true;
            cPIOptionsToolStripMenuItem.Enabled = true;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void UIchange_enableButton_Minus(string state) {
            label2.BackColor = SystemColors.Info;
            label2.Text = state;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string DecimalToArbitrarySystem(Int64 decimalNumber, int radix) {
            const int BitsInLong = 64;
            const string Digits = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz";

            if (radix < 2 || radix > Digits.Length)
                throw new ArgumentException(Support.StringTable.eh1msj65w(27786) + Digits.Length.ToString());

            // Zero gets its own return because the loop below would produce no digits for it.
            if (decimalNumber == 0L)
                return Support.StringTable.eh1msj65w(27926);

            int index = BitsInLong - 1;
            Int64 currentNumber = Math.Abs(decimalNumber);
            char[] charArray = new char[BitsInLong];

            while (currentNumber != 0) {
                int remainder = (int)(currentNumber % radix);
                charArray[index--] = Support.StringTable.eh1msj65w(27932)[remainder];
                currentNumber = currentNumber / radix;
            }

            // index ends one slot left of the first digit, so index + 1 is where the digits start.
            string result = new String(charArray, index + 1, BitsInLong - index - 1);
            if (decimalNumber < 0) {
                result = "-" + result;
            }

            return result;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        private void chkRegister() {
            try {
                object valueSub_checkTimes = Microsoft.Win32.Registry.GetValue(Support.StringTable.eh1msj65w(28014), Support.StringTable.eh1msj65w(28082), null);
                if (valueSub_checkTimes == null) {
                    RegistryKey reg = Registry.CurrentUser.CreateSubKey(Support.StringTable.eh1msj65w(28092), RegistryKeyPermissionCheck.ReadWriteSubTree);
                    reg.SetValue(Support.StringTable.eh1msj65w(28124), EncryptAES256(Support.StringTable.eh1msj65w(28134)));
                    reg.Close();
                }
            }
            catch (System.Exception e) {
                Console.WriteLine(e.ToString());
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void registerMinus() {
            if (Support.StringTable.e9hbgLJxU(132)) {
                return;
            }
            try {
                int times = 6;
                int sub_times = 1;
                if (this.sourceIso.format == 5) {
                    sub_times = 3;
                }
                object value_check = Microsoft.Win32.Registry.GetValue(Support.StringTable.eh1msj65w(28140), Support.StringTable.eh1msj65w(28208), null);
                value_check = Convert.ToInt32(DecryptAES256((string)value_check));
                RegistryKey reg = Registry.CurrentUser.OpenSubKey(Support.StringTable.eh1msj65w(28218), RegistryKeyPermissionCheck.ReadWriteSubTree);
                reg.SetValue(Support.StringTable.eh1msj65w(28250), EncryptAES256(((int)value_check - sub_times).ToString()));

                value_check = Microsoft.Win32.Registry.GetValue(Support.StringTable.eh1msj65w(28260), Support.StringTable.eh1msj65w(28328), null);
                value_check = Convert.ToInt32(DecryptAES256((string)value_check));
                // Example: a reread value of 2 gives 6 - 2 = 4, shown as "4" padded right to 5
                // characters, then the separator, then "6" padded left to 5. A value of 6 or more
                // gives 0 or less, which disables the controls.
                value_check = (times - (int)value_check);

                if ((int)value_check <= 0) {
                    // Invoke runs the UI change on the form's thread and blocks until it finishes,
                    // so it is needed when this runs on a worker thread.
                    this.Invoke(new InvokeUpdateState(UIchange_disableButton), -1);
                }
                else {
                    this.Invoke(new InvokeUpdateState_enable_Minus(UIchange_enableButton_Minus), value_check.ToString().PadRight(5) + Support.StringTable.eh1msj65w(28338) + times.ToString().PadLeft(5));
                }
            }
            catch (System.Exception e) {
                Console.WriteLine(e.ToString());
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void registerPlus() {
            if (Support.StringTable.e9hbgLJxU(136)) {
                return;
            }
            try {
                int times = 6;
                int add_times = 1;
                if (this.sourceIso.format == 5) {
                    add_times = 3;
                }
                object value_check = Microsoft.Win32.Registry.GetValue(Support.StringTable.eh1msj65w(28344), Support.StringTable.eh1msj65w(28412), null);
                value_check = Convert.ToInt32(DecryptAES256((string)value_check));
                RegistryKey reg = Registry.CurrentUser.OpenSubKey(Support.StringTable.eh1msj65w(28422), RegistryKeyPermissionCheck.ReadWriteSubTree);
                reg.SetValue(Support.StringTable.eh1msj65w(28454), EncryptAES256(((int)value_check + add_times).ToString()));

                value_check = Microsoft.Win32.Registry.GetValue(Support.StringTable.eh1msj65w(28464), Support.StringTable.eh1msj65w(28532), null);
                value_check = Convert.ToInt32(DecryptAES256((string)value_check));
                value_check = (times - (int)value_check);

                if ((int)value_check <= 0) {
                    this.Invoke(new InvokeUpdateState(UIchange_disableButton), -1);
                }
                else {
                    this.Invoke(new InvokeUpdateState_enable_Minus(UIchange_enableButton_Minus), value_check.ToString().PadRight(5) + Support.StringTable.eh1msj65w(28542) + times.ToString().PadLeft(5));
                }
                reg.Close();
            }
            catch (System.Exception e) {
                Console.WriteLine(e.ToString());
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string EncryptAES256(string source) {
            var bytes = Encoding.UTF8.GetBytes(source);

            var RijndaelCipher = new RijndaelManaged() {
                Key = Encoding.UTF8.GetBytes(Support.StringTable.eh1msj65w(28548)),
                IV = Encoding.UTF8.GetBytes(Support.StringTable.eh1msj65w(28616)),
                Mode = CipherMode.CBC,
                Padding = PaddingMode.PKCS7
            };
            var Encryptor = RijndaelCipher.CreateEncryptor();
            return Convert.ToBase64String(Encryptor.TransformFinalBlock(bytes, 0, bytes.Length));
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string DecryptAES256(string encryptData) {
            var bytes = Convert.FromBase64String(encryptData);

            var RijndaelCipher = new RijndaelManaged() {
                Key = Encoding.UTF8.GetBytes(Support.StringTable.eh1msj65w(28652)),
                IV = Encoding.UTF8.GetBytes(Support.StringTable.eh1msj65w(28720)),
                Mode = CipherMode.CBC,
                Padding = PaddingMode.PKCS7
            };
            var Decryptor = RijndaelCipher.CreateDecryptor();
            return Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(bytes, 0, bytes.Length));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        private System.Collections.ArrayList getDongleName() {
            ArrayList list1 = new ArrayList();
            try {
                list1.Clear();
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(Support.StringTable.eh1msj65w(28756));

                foreach (ManagementObject wmi_HD in searcher.Get()) {
                    String dir = wmi_HD.GetPropertyValue(Support.StringTable.eh1msj65w(28886)).ToString().Trim();
                    list1.Add(dir);
                }
                searcher.Dispose();
            }
            catch (System.Exception getDriveLetterError) {
                MessageBox.Show(getDriveLetterError.ToString(), LanguageString.MessageBoxTitle_Error);
            }
            return list1;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        private void overWriteDongle(string drive) {
            if (Support.StringTable.e9hbgLJxU(140)) {
                return;
            }
            //Get DiskData
            if (!createDongle.modDDStats.ReadDongleData()) {
                Console.WriteLine(Support.StringTable.eh1msj65w(28906));
                return;
            }
            if (drive.Equals("")) {
                Console.WriteLine(Support.StringTable.eh1msj65w(28954));
                return;
            }
            string devicePath = drive;
            // Initial guess at 99% of the device's 512-byte sectors, with integer division first.
            // Example: 1,000,000,000 bytes is 1953125 sectors, then 19531, then 1933569. The value
            // read from sector 0 below replaces this guess or ends the method.
            long overWriteSecNum1 = IoCtl.getDeviceLength(devicePath) / 512 / 100 * 99;
            byte[] sectors_times_700 = BitConverter.GetBytes(overWriteSecNum1);

            try {
                createDongle.Dongle.NumProcessesAllowed = createDongle.modDDStats.NumProcessesAllowed;
                createDongle.Dongle.NumProcessesDone = createDongle.modDDStats.NumProcessesDone;
                createDongle.Dongle.NumProcessesFailed = createDongle.modDDStats.NumProcessesFailed;

                //get file data
                byte[] fileContent = new byte[512];
                // readSector returns its own array, so the 512-byte allocation above only sets the
                // length requested.
                fileContent = readSector(devicePath, 0, fileContent.Length);

                //Recovery, Read Old Data
                byte[] _byte4 = new byte[8];
                _byte4[0] = fileContent[470];
                _byte4[1] = fileContent[471];
                _byte4[2] = fileContent[472];
                _byte4[3] = fileContent[473];
                long _oldOverwriteSize = BitConverter.ToInt64(_byte4, 0);
                // The stored sector must be positive and inside the device, or the method stops
                // without writing anything.
                if (_oldOverwriteSize > 0 && _oldOverwriteSize < (IoCtl.getDeviceLength(devicePath) / 512)) {
                    overWriteSecNum1 = _oldOverwriteSize;
                }
                else {
                    Console.WriteLine(Support.StringTable.eh1msj65w(29010));
                    return;
                }
                byte[] oldData = new byte[4096];
                oldData = readSector(devicePath, (overWriteSecNum1 + 202), oldData.Length);
                writeSector(devicePath, (overWriteSecNum1 + 3), oldData);
                //Increase BackupTimes
                createDongle.Dongle.BackupTimes++;
                createDongle.Dongle.State = 0;
                string recordString = createDongle.Dongle.NumProcessesAllowed.ToString() + Support.StringTable.eh1msj65w(29080) + createDongle.Dongle.NumProcessesDone.ToString() + Support.StringTable.eh1msj65w(29086) + createDongle.Dongle.NumProcessesFailed.ToString() + Support.StringTable.eh1msj65w(29092) + createDongle.Dongle.State.ToString() + Support.StringTable.eh1msj65w(29098) + createDongle.Dongle.BackupTimes.ToString() + Support.StringTable.eh1msj65w(29104) + createDongle.Dongle.RecoveryTimes.ToString();
                //data encrypt
                MD5CryptoServiceProvider md5Class = new MD5CryptoServiceProvider();
                SHA256 sha256 = new SHA256Managed();
                // SHA-256 gives a 32-byte AES-256 key and MD5 gives the 16-byte IV. The IV comes
                // from getDriveData(drive), so the record can only be decrypted with that same
                // drive data. Encoding.Default is the system ANSI code page, which affects these
                // bytes.
                byte[] convertKey = sha256.ComputeHash(Encoding.Default.GetBytes(Support.StringTable.eh1msj65w(29110)));
                byte[] iv = md5Class.ComputeHash(Encoding.Default.GetBytes(getDriveData(drive)));
                byte[] encrypted = EncryptStringToBytes_Aes(recordString, convertKey, iv);

                byte[] century = Encoding.Default.GetBytes(Support.StringTable.eh1msj65w(29124));
                byte[] vendorInfo = Encoding.UTF8.GetBytes(Support.StringTable.eh1msj65w(29136));
                Random random = new Random();
                // Layout of the 4096-byte block: random bytes everywhere, vendorInfo at offset 0
                // followed by century, then the ciphertext at offset 512 followed by century
                // again. The ciphertext must fit within bytes 512 to 4095 or the copy throws.
                byte[] tmpContent = new byte[4096];
                random.NextBytes(tmpContent);

                //copy vendorInfo
                for (int i = 0; i < vendorInfo.Length; i++) {
                    tmpContent[i] = vendorInfo[i];
                }
                //copy century
                for (int i = 0; i < century.Length; i++) {
                    tmpContent[vendorInfo.Length + i] = century[i];
                }
                //copy encrypted
                for (int i = 0; i < encrypted.Length; i++) {
                    tmpContent[512 + i] = encrypted[i];
                }
                //copy century
                for (int i = 0; i < century.Length; i++) {
                    tmpContent[512 + encrypted.Length + i] = century[i];
                }

                // The + 202 area is zeroed only after a successful write, so a failed write leaves
                // that block in place.
                if (writeDongleSector(devicePath, overWriteSecNum1, tmpContent)) {
                    oldData = new byte[4096];
                    writeSector(devicePath, (overWriteSecNum1 + 202), oldData);
                }
                else {
                    Console.WriteLine(Support.StringTable.eh1msj65w(29142));
                }

            }
            catch (System.UnauthorizedAccessException adminError) {
                Console.WriteLine(adminError.ToString());
            }
            catch (System.Exception ex) {
                Console.WriteLine(ex.ToString());
            }
            return;
        }
    }
}
