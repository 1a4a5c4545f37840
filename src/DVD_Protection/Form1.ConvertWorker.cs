/*
 * Runs the conversion job on a BackgroundWorker and reports it to the form. DoWork runs on the
 * worker thread and converts the starting source, which is either a CD-ROM drive read as a raw
 * volume or an image file. It then converts each further entry of FilePath, making up to three
 * attempts per file and calling dongleMinus between jobs. ProgressChanged and RunWorkerCompleted
 * run on the UI thread; they share sIsoPos, isfromDisc, ErrorFileName, parseError, sourceIso,
 * destinationIso and convertState with DoWork. convertState is 0 while a job runs, 1 or 2 when
 * DoWork ends (success or failure/cancel) and -1 after completion, which also clears FilePath and
 * the source fields for the next run.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace DVD_Protection {
    public partial class Form1 {
        #region bwConvert

        /// <summary>
        /// Job 0 is whatever sIsoPos names on entry; jobs 1 and up take FilePath[1], FilePath[2]
        /// and so on, so the three arrays below are indexed by that job number.
        /// </summary>
        private unsafe void bwConvert_DoWork(object sender, DoWorkEventArgs e) {
            System.GC.Collect();
            System.GC.WaitForPendingFinalizers();

            // The batch loop writes 1 (success), 2 (failure) or 0 (cancelled or exit by user) into
            // entries from 1 on; entry 0 is only handed to RecordSuccessAndFail, and the disc path
            // leaves it untouched.
            Int32[] JobInfo = new Int32[FilePath.Count];
            FileSystem.ErrorCode[] JobErrorCodes = new FileSystem.ErrorCode[FilePath.Count];
            TimeSpan[] SpentTimes = new TimeSpan[FilePath.Count];

            // The name has minute precision and File.AppendText appends, so two batches started in
            // the same minute share one extra log file.
            String extraLogPath = getAppDataPath_LogDir(null) + @"\ExtraLog_" + DateTime.Now.ToString("yyyyMMdd_HHmm") + ".txt";
            String TimeFormat = "yyyy/MM/dd HH:mm:ss";
            DateTime JobTime = DateTime.Now;
            // This empty placeholder has Length 0, so the file branch below is skipped when the
            // source is a disc or File.Open failed; it also keeps the final Dispose valid on every
            // path.
            System.IO.Stream srcIso = new MemoryStream();

            JobErrorCode = FileSystem.ErrorCode.ERR_OK;
            // A CD-ROM source is read straight from the drive with no retries; any other path is
            // opened as an image file.
            if (new DriveInfo(sIsoPos).DriveType == DriveType.CDRom) {
                isfromDisc = true;
                try {
                    // The handle is passed to the FileStream below, which then owns it.
                    Microsoft.Win32.SafeHandles.SafeFileHandle disc =
                        DiskLib.DeviceIO.CreateFile(@"\\.\" + sIsoPos,
                        DiskLib.DeviceIO.GENERIC_READ,
                        DiskLib.DeviceIO.FILE_SHARE_READ,
                        IntPtr.Zero, DiskLib.DeviceIO.OPEN_EXISTING,
                        0x80,
                        IntPtr.Zero);

                    // Only ReadSpeed is set, to 0xFFFF; WriteSpeed and RotationControl stay zero.
                    // The DeviceIoControl result is not checked, so reading continues whether or
                    // not the drive accepts the speed.
                    DeviceControl._CDROM_SET_SPEED readSpeed = new DeviceControl._CDROM_SET_SPEED();
                    readSpeed.RequestType = DeviceControl._CDROM_SPEED_REQUEST.CdromSetSpeed;
                    readSpeed.ReadSpeed = UInt16.MaxValue;

                    UInt32 bytesReturned = 8;
                    DeviceControl.DeviceIoControl(disc, DeviceControl.IOCTL_CDROM_SET_SPEED, &readSpeed, (UInt32)sizeof(DeviceControl._CDROM_SET_SPEED), null, 0, &bytesReturned, null);

                    System.IO.Stream input = new System.IO.FileStream(disc, System.IO.FileAccess.Read);
                    try {
                        using (System.IO.Stream output = System.IO.File.Open(dIsoPos, System.IO.FileMode.Create)) {
                            // FileMode.Create has already created or truncated the target before
                            // this cancellation check runs.
                            if (!bwConvert.CancellationPending) {
                                // BD_ComboCD takes the BD path and gives a .cpr result; every other
                                // format goes through convert and gives .vcp, matching the labels
                                // set in ProgressChanged.
                                if (sourceIso.format == (int)ISOType.Format.BD_ComboCD) {
                                    JobErrorCode = convertBD(input, output);
                                } else {
                                    JobErrorCode = convert(input, output);
                                }
                            } else {
                                e.Cancel = true;
                            }
                            output.Close();
                            output.Dispose();
                            input.Close();
                            input.Dispose();
                        }
                    } catch (Exception ex) {
                        input.Dispose();
                        this.parseError = true;
                        this.ErrorFileName = Language.Label_prepare;
                        Console.WriteLine(dIsoPos + "失败: " + ex.Message);
                        Delete_Rebuild_and_Target(true);
                    }
                } catch (Exception ex) {
                    this.parseError = true;
                    this.ErrorFileName = Language.Label_prepare;
                    Console.WriteLine(dIsoPos + "失败: " + ex.Message);
                    Delete_Rebuild_and_Target(true);
                }
            } else {
                try {
                    srcIso = File.Open(sIsoPos, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                    // The batch header is written only for multi-file runs, which is the same
                    // condition that later triggers OutputExtraLog.
                    if (FilePath.Count > 1) {
                        using (StreamWriter sw = File.AppendText(extraLogPath)) {
                            sw.WriteLine("Build CPI Output");
                            sw.WriteLine("Version:" + ProgramVersionDotted);
                            sw.WriteLine("");
                            sw.WriteLine("<Job Info>");
                            sw.WriteLine("DateTime:" + DateTime.Now.ToString(TimeFormat));
                        }
                    }
                } catch (Exception ex) {
                    this.parseError = true;
                    this.ErrorFileName = Language.Label_open_src;
                    Console.WriteLine(sIsoPos + "失败: " + ex.Message);
                    MessageBox.Show(ex.Message);
                }
            }


            // Each of up to three attempts recreates the output. A success breaks out of the loop,
            // and only the third failure sets parseError and ErrorFileName.
            if (srcIso.Length > 0 && !isfromDisc) {
                for (int i = 0; i < 3; i++) {
                    try {
                        using (System.IO.Stream output = System.IO.File.Open(dIsoPos, System.IO.FileMode.Create)) {
                            if (!bwConvert.CancellationPending) {
                                if (sourceIso.format == (int)ISOType.Format.BD_ComboCD) {
                                    JobErrorCode = convertBD(srcIso, output);
                                } else {
                                    JobErrorCode = convert(srcIso, output);
                                }

                            } else {
                                e.Cancel = true;
                            }
                            if ((!bwConvert.CancellationPending && ErrorFileName == "") || (bwConvert.CancellationPending && ErrorFileName != "")) {
                                output.Close();
                            }
                            output.Dispose();
                            if (!isfromDisc) {
                                srcIso.Close();
                                srcIso.Dispose();
                            }
                        }
                        break;
                    } catch (Exception ex) {
                        if (i == 2) {
                            this.parseError = true;
                            this.ErrorFileName = Language.Label_prepare;
                        }
                        Console.WriteLine(dIsoPos + "失敗: " + ex.Message);
                        Delete_Rebuild_and_Target(true);
                    }
                }
                // The codes match JobInfo: 1 when no error file and no cancellation, 2 when an
                // error file is set even if cancelled, otherwise 0 for a clean cancel.
                if (!isfromDisc) {
                    if (ErrorFileName == "" && !bwConvert.CancellationPending) {
                        RecordSuccessAndFail(JobInfo, extraLogPath, TimeFormat, 1);
                    } else if (ErrorFileName != "") {
                        RecordSuccessAndFail(JobInfo, extraLogPath, TimeFormat, 2);
                    } else {
                        RecordSuccessAndFail(JobInfo, extraLogPath, TimeFormat, 0);
                    }
                    // JobTime was taken before the source was opened, so job 0's time includes
                    // opening, the header write and every attempt.
                    SpentTimes[0] = DateTime.Now.Subtract(JobTime);
                    JobErrorCodes[0] = JobErrorCode;
                }
            }

            #region Build
            // Each pass resets JobErrorCode so JobErrorCodes[i] holds only this job's code.
            for (int i = 1; i < FilePath.Count; i++) {
                JobErrorCode = FileSystem.ErrorCode.ERR_OK;
                // dongleMinus(1) is called once before each further job while the run is still
                // error-free. RunWorkerCompleted calls it once more when the whole run succeeds,
                // so a clean three-file batch makes three calls.
                if (!OCP_CheckBox.Checked && !bwConvert.CancellationPending && !parseError && ErrorFileName == "") {
                    bool tmp = false;
                    try {
                        dongleMinus(1, ref tmp);
                    } catch (Exception ex) {
                        Console.WriteLine("Get number failed, failed message {0}", ex.Message);
                    }
                    // dongleMinus left tmp false, either by failing or by throwing, so the batch
                    // stops here.
                    if (tmp == false) {
                        Console.WriteLine("Dongle is unable to use");
                        convertState = 2;
                        break;
                    }
                }
                // The batch also stops when sIsoPos is already the last FilePath entry; IndexOf
                // returns -1 for a path not in the list, which does not stop it.
                if (bwConvert.CancellationPending || FilePath.Count <= 1 || FilePath.IndexOf(sIsoPos) >= FilePath.Count - 1) {
                    break;
                }
                // sIsoPos and convertState are set before the "prepare" report because
                // ProgressChanged ignores reports unless convertState is 0 and reads sIsoPos for
                // the labels.
                DateTime JobStartTime = DateTime.Now;
                sIsoPos = FilePath[i];
                convertState = 0;

                bwConvert.ReportProgress(0, "prepare");

                ParseSourceISO();
                // Sizes are compared in bytes and shown in MB; for example, 5,000,000,000 bytes
                // required shows as 4768MB. Failing this check ends the batch with this job marked
                // 2.
                if (destinationIso.size > new DriveInfo(dIsoPos).TotalFreeSpace) {
                    this.parseError = true;
                    JobInfo[i] = 2;
                    Console.WriteLine("Not enough disk space, Required Space: " + destinationIso.size / 1048576 + "MB  > Available Space: " + new DriveInfo(dIsoPos).TotalFreeSpace / 1048576 + "MB");
                    MessageBox.Show(LanguageString.Message_ErrorCode_001 + "\n" + LanguageString.Message_Required_Space + ": " + destinationIso.size / 1048576 + "MB \n" + LanguageString.Message_Available_Space + ": " + new DriveInfo(dIsoPos).TotalFreeSpace / 1048576 + "MB", LanguageString.MessageBoxTitle_Error);
                    break;
                }

                // parseError is never cleared inside this loop, so after one failure each later
                // job skips conversion and is recorded as 2.
                if (!this.parseError) {
                    System.Threading.Thread monitor = new System.Threading.Thread(new System.Threading.ParameterizedThreadStart(Monitor));
                    monitor.Name = "Monitor";
                    // The error label is cleared so that an earlier job's error file does not
                    // count against this one.
                    ErrorFileName = "";
                    try {
                        srcIso = File.Open(sIsoPos, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                    } catch (Exception ex) {
                        ErrorFileName = Language.Label_open_src;
                        this.parseError = true;
                        Console.WriteLine(sIsoPos + " Failed " + ex.Message);
                    }
                    if (!this.parseError) {
                        // This works like job 0's retry loop, but the source is closed inside the
                        // using block and the third failure is labelled as a crypto build error.
                        for (int tryCount = 0; tryCount < 3; tryCount++) {
                            try {
                                using (System.IO.Stream output = System.IO.File.Open(dIsoPos, System.IO.FileMode.Create)) {
                                    if (!bwConvert.CancellationPending) {
                                        // Thread.Sleep takes milliseconds, so each attempt waits
                                        // ReadDisc_TimeOutCount ms before converting.
                                        System.Threading.Thread.Sleep(ReadDisc_TimeOutCount);
                                        if (sourceIso.format == (int)ISOType.Format.BD_ComboCD) {
                                            JobErrorCode = convertBD(srcIso, output);
                                        } else {
                                            JobErrorCode = convert(srcIso, output);
                                        }
                                    }
                                    srcIso.Close();
                                    srcIso.Dispose();

                                    output.Close();
                                    output.Dispose();
                                }
                                // ErrorFileName becoming non-empty during the attempt means the
                                // conversion failed, so the partial output is removed.
                                if (ErrorFileName != "") {
                                    Delete_Rebuild_and_Target(true);
                                }
                            } catch (Exception ex) {
                                if (tryCount == 2) {
                                    this.parseError = true;
                                    this.ErrorFileName = Language.Label_build_crypto;
                                }
                                Console.WriteLine(dIsoPos + "失敗: " + ex.Message);
                                Delete_Rebuild_and_Target(true);
                                continue;
                            }
                            break;
                        }
                    }
                }
                // When cancellation is pending, JobInfo[i] keeps its default of 0.
                if (!bwConvert.CancellationPending) {
                    if (ErrorFileName == "" && !parseError) {
                        JobInfo[i] = 1;
                    } else if (ErrorFileName == Language.Label_Exit_by_User) {
                        JobInfo[i] = 0;
                    } else {
                        JobInfo[i] = 2;
                    }
                }
                JobErrorCodes[i] = JobErrorCode;
                SpentTimes[i] = DateTime.Now.Subtract(JobStartTime);
            }

            // This is the same multi-file condition that wrote the header, so the extra log is
            // only produced for batches.
            if (FilePath.Count > 1) {
                OutputExtraLog(JobInfo, extraLogPath, JobTime, SpentTimes, JobErrorCodes);
            }

            #endregion Build

            // RunWorkerCompleted branches on this value: 2 for cancellation or parseError,
            // otherwise 1.
            if (bwConvert.CancellationPending) {
                convertState = 2;
            } else {
                convertState = 1;
                if (parseError) {
                    convertState = 2;
                }
            }
            // Stream.Dispose may be called again on a stream that is already disposed, which
            // covers both the file stream and the MemoryStream placeholder.
            srcIso.Dispose();
        }

        /// <summary>
        /// Reports are handled only while convertState is 0. The "prepare" state resets the labels
        /// and progress bar for a new job; any other report moves the bar.
        /// </summary>
        private void bwConvert_ProgressChanged(object sender, ProgressChangedEventArgs e) {
            try {
                if (convertState == 0) {
                    if ((e.UserState == null) || (e.UserState.ToString() != "prepare")) {
                        // ProgressPercentage carries a position on the bar's own scale, not a
                        // percent. The bar only moves forward, and a value at or past Maximum is
                        // logged and ignored.
                        if (progressBar.Value < e.ProgressPercentage) {
                            if (e.ProgressPercentage >= progressBar.Maximum) {
                                Console.WriteLine("算錯了: {0}", e.ProgressPercentage);
                            } else {
                                progressBar.Value = e.ProgressPercentage;
                                Int64 progressPercentageNumber;
                                // The 100L keeps the product in Int64, because Value times 100 can
                                // exceed Int32. For example, Value 2,350,000 of Maximum 4,700,000
                                // gives 50; Value 10,000 gives 0.21, which truncates to 0 and is
                                // shown as 1%.
                                progressPercentageNumber = 100L * progressBar.Value / progressBar.Maximum;
                                if (progressPercentageNumber == 0) {
                                    progressPercentageNumber = 1;
                                }
                                progressLabel.Text = progressPercentageNumber.ToString() + "%";
                            }
                        }
                    } else {
                        // File sources get a position suffix such as "(2/5)", taken from sIsoPos's
                        // index in FilePath plus one; disc sources show only the name.
                        sourceLabel.Text = Path.GetFileName(sIsoPos);
                        if (!isfromDisc) {
                            sourceLabel.Text += (" (" + (FilePath.IndexOf(sIsoPos) + 1) + "/" + FilePath.Count + ")");
                        }
                        destinationLabel.Text = Path.GetFileNameWithoutExtension(dIsoPos) + ".vcp";
                        if (sourceIso.format == (int)ISOType.Format.BD_ComboCD) {
                            destinationLabel.Text = Path.GetFileNameWithoutExtension(dIsoPos) + ".cpr";
                        }
                        sourceSizeLabel.Text = (sourceIso.size / (1024 * 1024)).ToString() + " MB";
                        progressLabel.Text = "0%";
                        if (destinationIso.size != 0) {
                            destinationSizeLabel.Text = (destinationIso.size / (1024 * 1024)).ToString() + " MB";
                        }
                        // The bar counts thousands of bytes of output plus the header. For
                        // example, 4,700,000,000 bytes plus a 20,480-byte header gives Maximum
                        // 4,700,020.
                        progressBar.Maximum = (int)((destinationIso.size + (additionDirVCPHeader * sectorSize)) / 1000);
                        progressBar.Minimum = 0;
                        progressBar.Value = 0;
                        changeDiscTypeLabel(true);
                    }
                }
            } catch (Exception ex) {
                Console.WriteLine("蛤?: {0}", ex.Message);
            }
        }

        /// <summary>
        /// convertState arrives as 1 or 2 from DoWork. A failed final dongleMinus turns 1 into 2,
        /// which sends control to the failure branch further down.
        /// </summary>
        private void bwConvert_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e) {
            if (convertState == 1) {
                if (!OCP_CheckBox.Checked) {
                    bool tmp = false;
                    try {
                        dongleMinus(1, ref tmp);
                    } catch (Exception ex) {
                        Console.WriteLine("Get Number failed, message {0}", ex.Message);
                    }
                    if (tmp == false) {
                        Console.WriteLine("****Job status abnormal");
                        convertState = 2;
                    }
                }
            }

            if (convertState == 1) {
                //Output Log
                for (int i = 0; i < 10; i++) {
                    try {
                        using (TextWriter tw = File.AppendText(getAppDataPath("system.log"))) {
                            DateTime Now = System.DateTime.Now;
                            String TimeFormat = "yyyy/MM/dd HH:mm:ss";
                            tw.WriteLine("Timestamp : {0}", Now.ToString(TimeFormat));
                            tw.Write("<Job Info>");
                            tw.WriteLine("Build CPI Success.");
                            if (JobErrorCode != FileSystem.ErrorCode.ERR_OK) {
                                tw.WriteLine("ErrorCode=0x{0:x8}", (int)JobErrorCode);
                            }
                            for (int j = 0; j < JobBadFiles.Count; j++) {
                                tw.WriteLine("BadFile[{0}]:{1}", (j + 1), JobBadFiles[j]);
                            }
                            for (int j = 0; j < JobReadErrorFiles.Count; j++) {
                                tw.WriteLine("ReadErrorFile[{0}]:{1}", (j + 1), JobReadErrorFiles[j]);
                            }

                            tw.Write("Build CPI");
                            tw.WriteLine(" Dongle Info");
                            tw.WriteLine("Dongle Status");
                            tw.WriteLine("Status Now :{0}", createDongle.Dongle.NumProcessesDone);
                            tw.WriteLine("ErrorCount :{0}", createDongle.Dongle.NumProcessesFailed);
                            tw.Write("--End--\r\n");
                            tw.Write("\r\n");
                            tw.Close();
                            break;
                        }
                    } catch {
                        Console.WriteLine("錯誤 at bwConvert_RunWorkerCompleted()");
                        System.Threading.Thread.Sleep(1000);
                    }
                }//for

                // For a drive source, the dongle log entry also carries the disc's volume label.
                if (!OCP_CheckBox.Checked) { //not OCP, record use info
                    if (new DriveInfo(sIsoPos).DriveType != DriveType.CDRom) {
                        writeDongleLog(sIsoPos, "build dvdcpp");
                    } else {
                        writeDongleLog(sIsoPos + " " + new DriveInfo(sIsoPos).VolumeLabel + " ", " build dvdcpp");
                    }
                }

                progressLabel.Text = Language.Label_finish;
                progressBar.Value = progressBar.Maximum;
                Delete_Rebuild_and_Target(false);
                // With Build_Master_Disc checked, the single output path is passed to
                // createCPIDisc_Form in place of the finish message.
                if (Build_Master_Disc.Checked) {
                    BuildFilePath.Clear();
                    BuildFilePath.Add(dIsoPos);
                    createCPIDisc_Form(true, BuildFilePath);
                } else {
                    MessageBox.Show(LanguageString.Message_finished, LanguageString.MessageBoxTitle_Finish);
                }
                convertState = -1;
                // The start buttons and options are re-enabled only when the dongle's done count
                // has reached its allowed count; otherwise the finish buttons are shown.
                if (!this.OCP_CheckBox.Checked && createDongle.Dongle.NumProcessesDone >= createDongle.Dongle.NumProcessesAllowed) {
                    buttonEnableStart();
                    OCP_CheckBox.Enabled = true;
                    cPIOptionsToolStripMenuItem.Enabled = true;
                } else {
                    buttonEnableFinish();
                }
            } else if (convertState == 2) {
                // On failure, donglePlus(0) is called only for non-OCP runs that used a dongle.
                if (!OCP_CheckBox.Checked && useDongle) donglePlus(0);

                for (int i = 0; i < 10; i++) {
                    try {
                        using (TextWriter tw = File.AppendText(getAppDataPath("system.log"))) {
                            DateTime Now = System.DateTime.Now;
                            String TimeFormat = "yyyy/MM/dd HH:mm:ss";
                            tw.WriteLine("Timestamp : {0}", Now.ToString(TimeFormat));
                            tw.Write("<Job Info>");

                            if (ErrorFileName != "") {
                                tw.WriteLine("Error File:{0}", ErrorFileName);
                            } else {
                                tw.WriteLine("Build CPI Success.");
                            }
                            if (JobErrorCode != FileSystem.ErrorCode.ERR_OK) {
                                tw.WriteLine("ErrorCode=0x{0:x8}", (int)JobErrorCode);
                            }
                            for (int j = 0; j < JobBadFiles.Count; j++) {
                                tw.WriteLine("BadFile[{0}]:{1}", (j + 1), JobBadFiles[j]);
                            }
                            for (int j = 0; j < JobReadErrorFiles.Count; j++) {
                                tw.WriteLine("ReadErrorFile[{0}]:{1}", (j + 1), JobReadErrorFiles[j]);
                            }

                            tw.Write("Build CPI ==");
                            tw.WriteLine(" Dongle Info");
                            tw.WriteLine("Dongle Status");
                            tw.WriteLine("Status Now :{0}", createDongle.Dongle.NumProcessesDone);
                            tw.WriteLine("ErrorCount :{0}", createDongle.Dongle.NumProcessesFailed);
                            tw.Write("--End--\r\n");
                            tw.Write("\r\n");
                            tw.Close();
                            break;
                        }
                    } catch {
                        Console.WriteLine("錯誤 at bwConvert_RunWorkerCompleted()");
                        System.Threading.Thread.Sleep(1000);
                    }
                }//for
                // Without a usable dongle, the button state code is -3 when the dongle is not
                // found, -2 when expired and -1 otherwise.
                if (useDongle || OCP_CheckBox.Checked) {
                    buttonEnableFinish();
                } else {
                    if (DongleNotFound) UIchange_disableButton(-3);
                    else if (DongleExpired) UIchange_disableButton(-2);
                    else UIchange_disableButton(-1);
                }

                if (!OCP_CheckBox.Checked && useDongle) {    //not OCP, record use info
                    try {
                        if (new DriveInfo(sIsoPos).DriveType != DriveType.CDRom) {
                            writeDongleLog(sIsoPos, "build vcp");
                        } else {
                            writeDongleLog(sIsoPos + " " + new DriveInfo(sIsoPos).VolumeLabel + " ", " build vcp");
                        }
                    } catch (Exception ex) {
                        Console.WriteLine("錯誤 writeDonglelog : {0}", ex.Message);
                    }
                }
                progressLabel.Text = Language.Label_aborted;
                progressBar.Value = 0;
                Delete_Rebuild_and_Target(true);
                convertState = -1;
                // A non-empty ErrorFileName is named in the failure message. An empty one means a
                // plain cancel, which also resets the source and destination labels.
                if (ErrorFileName != "") {
                    MessageBox.Show(LanguageString.Message_ConvertFail + ErrorFileName, LanguageString.MessageBoxTitle_Warning);
                } else {
                    sourceLabel.Text = Language.Label_source + resourceManager.GetString("Label_Source");
                    destinationLabel.Text = Language.Label_Destination + resourceManager.GetString("Label_destination");
                    sourceSizeLabel.Text = "";
                    destinationSizeLabel.Text = "";
                    MessageBox.Show(LanguageString.Message_aborted, LanguageString.MessageBoxTitle_Abort);
                }
            }
            // The run's inputs are cleared here, so the next run must fill FilePath and sIsoPos
            // again.
            FilePath.Clear();
            this.ErrorFileName = "";
            sourceIso = destinationIso = null;
            this.isfromDisc = false;
            sIsoPos = null;
            CloseButton.EnableDisable(this, true);
        }

        #endregion

        #region Others
        /// <summary>
        /// OCP mode takes precedence. With bootup true and OCP off the label is left as it is, and
        /// it is also unchanged when none of the dongle conditions hold.
        /// </summary>
        private void updateLicenseText(bool bootup) {
            if (this.OCP_CheckBox.Checked) {
                label2.Text = LanguageString.Message_Free_For_OCP;
                label2.BackColor = System.Drawing.SystemColors.Info;
            } else if (bootup == true) {
            } else if (DongleExpired) {
                label2.Text = LanguageString.Message_dongle_expired;
                label2.BackColor = System.Drawing.Color.IndianRed;
            } else if (DongleNotFound) {
                label2.Text = LanguageString.Message_USB_Dongle_Not_Found;
                label2.BackColor = System.Drawing.Color.IndianRed;
            } else if (!useDongle) {
                label2.Text = LanguageString.Message_dongle_error;
                label2.BackColor = System.Drawing.Color.IndianRed;
            }

        }
        #endregion Others
    }
}
