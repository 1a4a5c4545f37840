/*
 * Holds the Form1 steps that use outside tools: a summary log for a multi-source job, mounting and
 * detaching disc images with ImagXTract, finding and running ImgBurn, and checking Blu-ray sizes
 * before a rebuild. mountBuildButton_Click drives the rebuild. It asks the user to confirm, calls
 * CheckBDSize for BD sources and picks a destination. It then mounts an image source or reads a
 * physical disc directly, gathers the folders to build and runs ImgBurn. Finally it loads the
 * rebuilt ISO as the new source and starts goBtn_Go. Every tool runs synchronously, so the calling
 * thread waits until each process exits.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Management;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Linq;
using FileSystem;
using Ionic.Zip;
using System.Windows.Forms;
using System.Security;

namespace DVD_Protection
{
    public partial class Form1 : Form
    {
        #region External Output Methods

        /// <summary>
        /// Appends a report to LogPath. MultiSourceResult, ts and MultiSourceJobErrorCode are read
        /// at the same index as the FilePath list, so all of them must be at least as long as
        /// MultiSourceResult.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        private void OutputExtraLog(int[] MultiSourceResult, string LogPath, DateTime StartTime, TimeSpan[] ts, ErrorCode[] MultiSourceJobErrorCode)
        {
            // Result codes are 0 for skip, 1 for success and 2 for failure. Any other value is
            // neither counted nor listed in the detail sections below.
            int cnt_success = 0;
            int cnt_skip = 0;
            int cnt_fail = 0;
            string iD_DateTime_format = "yyyy/MM/dd HH:mm:ss";
            for (int i = 0; i < MultiSourceResult.Length; i++)
            {
                switch (MultiSourceResult[i])
                {
                    case 0:
                        cnt_skip++;
                        break;
                    case 1:
                        cnt_success++;
                        break;
                    case 2:
                        cnt_fail++;
                        break;
                }
            }


            // Any I/O failure, including a short ts or error-code array, is caught and only
            // written to the console. The log may then be left partly written.
            try
            {
                using (StreamWriter w = System.IO.File.AppendText(LogPath))
                {
                    // Measured at write time, so the total also includes any work done between the
                    // end of the job and this call.
                    TimeSpan elapseTime = DateTime.Now.Subtract(StartTime);
                    w.WriteLine(LanguageString.Message_BuildLog_Title_AppVersion + ProgramVersionDotted);
                    w.WriteLine(LanguageString.Message_BuildLog_Title_VolumeName + DateTime.Now.ToString(iD_DateTime_format));
                    w.WriteLine("");

                    w.WriteLine(LanguageString.Message_BuildLog_Title_Summary);
                    // The total comes from FilePath.Count, not from the result array. It can
                    // therefore differ from the sum of success, failure and skip if the two
                    // lengths differ.
                    w.WriteLine(LanguageString.Message_BuildLog_Title_SummaryTotalProcess + FilePath.Count);
                    w.WriteLine(LanguageString.Message_BuildLog_Title_SummarySuccess + cnt_success);
                    w.WriteLine(LanguageString.Message_BuildLog_Title_SummaryFailure + cnt_fail);
                    w.WriteLine(LanguageString.Message_BuildLog_Title_SummarySkip + cnt_skip);
                    w.WriteLine("");

                    //総処理時間 00時間00分00秒
                    w.WriteLine(LanguageString.Message_BuildLog_Title_TotalElapseTime + string.Format(LanguageString.Message_BuildLog_Title_Hours, (int)elapseTime.TotalHours)
                        + string.Format(LanguageString.Message_BuildLog_Title_Minutes, elapseTime.Minutes)
                        + string.Format(LanguageString.Message_BuildLog_Title_Seconds, elapseTime.Seconds));


                    w.WriteLine(LanguageString.Message_BuildLog_Title_Detail);

                    w.WriteLine(LanguageString.Message_BuildLog_Title_DetailSuccess);
                    // j numbers entries from 1 within each section. It restarts for the failure
                    // and skip sections, so numbers are not file indexes.
                    int j = 1;
                    for (int i = 0; i < MultiSourceResult.Length; i++)
                    {
                        if (MultiSourceResult[i] == 1)
                        {
                            // PadRight(50) lines up the time columns. Longer names are not cut,
                            // and they push their own times to the right.
                            w.WriteLine(j +"　"+ Path.GetFileName(FilePath[i]).PadRight(50)
								+ string.Format(LanguageString.Message_BuildLog_Title_Hours, (int)ts[i].TotalHours) + "　"
								+ string.Format(LanguageString.Message_BuildLog_Title_Minutes, ts[i].Minutes) + "　"
								+ string.Format(LanguageString.Message_BuildLog_Title_Seconds, ts[i].Seconds));
                            j++;
                        }
                    }
                    w.WriteLine("");

                    w.WriteLine(LanguageString.Message_BuildLog_Title_DetailFailure);
                    j = 1;
                    for (int i = 0; i < MultiSourceResult.Length; i++)
                    {
                        if (MultiSourceResult[i] == 2)
                        {
                            w.WriteLine(j + "　" + Path.GetFileName(FilePath[i]).PadRight(50)
								+ string.Format(LanguageString.Message_BuildLog_Title_Hours, (int)ts[i].TotalHours) + "　"
								+ string.Format(LanguageString.Message_BuildLog_Title_Minutes, ts[i].Minutes) + "　"
								+ string.Format(LanguageString.Message_BuildLog_Title_Seconds, ts[i].Seconds));

                            // A failure with NoError gets only the timing line. Otherwise a second
                            // line repeats the name and adds the error code through the
                            // composite-format overload of WriteLine.
                            if (MultiSourceJobErrorCode[i] != ErrorCode.NoError)
                            {
                                w.WriteLine(j + "　" + Path.GetFileName(FilePath[i]).PadRight(50) + "　ErrorCode = {0}",MultiSourceJobErrorCode[i]);
                            }

                            j++;
                        }
                    }
                    w.WriteLine("");

                    w.WriteLine(LanguageString.Message_BuildLog_Title_DetailSkip);
                    j = 1;
                    for (int i = 0; i < MultiSourceResult.Length; i++)
                    {
                        if (MultiSourceResult[i] == 0)
                        {
                            // Skipped files were not timed, so only the name is written.
                            w.WriteLine(j + "　" + Path.GetFileName(FilePath[i]));
                            j++;
                        }
                    }
                }
            }
            catch (Exception err)
            {
                Console.WriteLine("Output Extra LOG Error" + err.Message);
            }
        }
        #endregion

        #region External Interactive Methods - IMGBURN, ASET

        /// <summary>
        /// Returns the code of the first letter from D up to Y (68 to 89 as passed to
        /// char.ConvertFromUtf32) that no current drive uses. It returns -1 when all of them are
        /// taken. Z is never tried because the loop stops below 90.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        private int getNextAvailDriveIndex()
        {
            DriveInfo[] driveInfoCollection = System.IO.DriveInfo.GetDrives();

            for (int firstAvailDriveIndex = 68; firstAvailDriveIndex < 90; firstAvailDriveIndex++)
            {
                // checkDriveMount queries the drives again on each call, so each letter is checked
                // against the system's current state.
                if (!checkDriveMount(firstAvailDriveIndex))
                {
                    return firstAvailDriveIndex;
                }
            }

            return -1;
        }

        /// <summary>
        /// A letter counts as in use when any drive name, such as "E:\", contains it. The match is
        /// case-sensitive, which works because drive names use upper-case letters.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        bool checkDriveMount(int index)
        {
            DriveInfo[] driveInfoCollection = System.IO.DriveInfo.GetDrives();
            bool driveExist = false;

            foreach (DriveInfo driveInfo in driveInfoCollection)
            {
                if (driveInfo.Name.Contains(char.ConvertFromUtf32(index)))
                {
                    driveExist = true;
                    break;
                }
            }

            return driveExist;
        }

        /// <summary>
        /// Runs ImagXTract with "detach all". It blocks until the tool exits and does not check its
        /// result. The relative tool path is resolved against the current working directory.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        void callUnMountISO()
        {
            string imagXPath = @"imagXtract\ImagXTract.exe";

            // If the tool is missing, the user is told and nothing is detached.
            if (!File.Exists(imagXPath))
            {
                MessageBox.Show(LanguageString.Message_Error_imgextract_notfound);
                //结束处理
                return;
            }
            Console.WriteLine("Detach ISO by imagXtract");
            //开始设置进程调用参数
            ProcessStartInfo si = new ProcessStartInfo();
            si.FileName = imagXPath;
            si.Arguments = "detach all";

            //创建进程
            Process process = new Process();
            process.StartInfo = si;

            //开始调用进程
            process.Start();
            process.WaitForExit();
            process.Close();
        }
        
        /// <summary>
        /// Mounts ISOPath on the next free letter and writes "X:" into mountLabel once Windows
        /// shows the drive. If the tool is missing or the drive never appears, mountLabel keeps the
        /// value the caller passed in.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        void callMountISO(string ISOPath, ref string mountLabel)
        {
            string imagXPath = @"imagXtract\ImagXTract.exe";

            if (!File.Exists(imagXPath))
            {
                MessageBox.Show(LanguageString.Message_Error_imgextract_notfound);
                //结束处理
                return;
            }

            Console.WriteLine("Detach ISO by imagXtract : " + ISOPath);
            Application.DoEvents();

            // Waits one second before choosing a letter, which gives any earlier detach time to
            // free its drive letter.
            System.Threading.Thread.Sleep(1000);
            // If no letter is free this is -1, and char.ConvertFromUtf32 then throws. The retry
            // loop in mountBuildButton_Click catches that exception.
            int driveIndex = getNextAvailDriveIndex();


            //開始設置进程调用参数
            ProcessStartInfo si = new ProcessStartInfo();
            si.FileName = imagXPath;
            // Example: ISOPath C:\a b.iso with a free E gives: mount "C:\a b.iso" E:
            si.Arguments = "mount " + "\"" + ISOPath + "\" " + char.ConvertFromUtf32(driveIndex) + ":";

            //重定向标准输出
            Process process = new Process();
            si.UseShellExecute = false;
            si.RedirectStandardOutput = true;


            //創建進程
            process.StartInfo = si;

            //開始調用進程
            process.Start();

            // The output is read to the end before WaitForExit, so the tool cannot stall on a full
            // redirected pipe.
            process.StandardOutput.ReadToEnd();
            process.WaitForExit();
            process.Close();

            Application.DoEvents();

            // times++ < 10 allows 10 polls one second apart, so the drive has about ten seconds to
            // appear after the tool exits.
            for (int times = 0; times++ < 10; )
            {
                if (checkDriveMount(driveIndex))
                {
                    mountLabel = char.ConvertFromUtf32(driveIndex) + ":";
                    Console.WriteLine("mount Label is " + mountLabel);
                    return;
                }

                Application.DoEvents();
                System.Threading.Thread.Sleep(1000);
            }

        }



        /// <summary>
        /// Looks for ImgBurn first under the working directory, then under the ProgramFiles folder,
        /// then under ProgramFiles(x86). It returns the first path that exists, or null if none do.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        string detectImgBurn()
        {
            string imgBurnPath = @"ImgBurn\ImgBurn.exe";

            //如果没有找到ImgBurn.exe，启动自带的
            if (File.Exists(imgBurnPath))
            {
                return imgBurnPath;
            }
            else//没有找到ImgBurn.exe
            {
                //32bitOS
                imgBurnPath = System.Environment.GetEnvironmentVariable("ProgramFiles") + "\\ImgBurn\\ImgBurn.exe";

                if (!File.Exists(imgBurnPath))//没有找到
                {
                    //64bitOS
                    imgBurnPath = System.Environment.GetEnvironmentVariable("ProgramFiles(x86)") + "\\ImgBurn\\ImgBurn.exe";
                    
                    if (!File.Exists(imgBurnPath))//没有找到
                    {
                        //結束處理
                        return null;
                    }
                }
            }

            return imgBurnPath;
        }

        //imgburn的參數规则https://forum.imgburn.com/index.php?/topic/10814-syntax-and-options-for-imgburncom/
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        int callImgBurn(bool byDrive, string mode, string src, string srcListPath, List<string> srcList, string dst, string isoFileSystem, string udfVision, string volumeLabel, string speed, bool verify, bool eject)
        {
            // Returns -1 without running anything when ImgBurn cannot be found. Otherwise it
            // returns ImgBurn's own exit code.
            string imgBurnPath = detectImgBurn();
            if (imgBurnPath == null)
            {
                MessageBox.Show(LanguageString.Message_Error_imgburn_notfound);
                return -1;
            }

            // Each argument given as an empty string leaves its switch out. Callers pass "" rather
            // than null to omit a switch.
            string methodParams = "";
            if (mode != "") methodParams += " /MODE " + mode;
            if (src != "") methodParams += " /SRC \"" + src + "\"";
            if (srcListPath != "") methodParams += " /FILELIST \"" + srcListPath + "\"";

            // srcList is an alternative to src. A null list is ignored, but an empty list is
            // treated as an error and returns -1.
            if (srcList != null)
            {
                if (srcList.Count > 0)
                {
                    // The items are quoted and separated by spaces. For example, {E:\VIDEO_TS,
                    // E:\AUDIO_TS} gives: /SRC "E:\VIDEO_TS" "E:\AUDIO_TS"
                    methodParams += " /SRC \"" + srcList[0];
                    for (int i = 1; i < srcList.Count; i++)
                    {
                        methodParams += "\" \"";
                        methodParams += srcList[i];
                    }
                    methodParams += "\"";
                }
                else
                {
                    MessageBox.Show(LanguageString.Message_Error_imgburn_NoItem);
                    return -1;
                }
            }
            // byDrive picks the target kind. File mode adds /NOIMGDETAILS and sends dst as /DEST,
            // while drive mode adds /TARGETDPS 5 and sends dst unquoted as /DEVICE.
            if (byDrive == false)
            {
                methodParams += " /NOIMGDETAILS";
            }
            else
            {
                methodParams += " /TARGETDPS 5";//BD-R SL
            }
            if (dst != "")
            {
                if (byDrive == false)
                {
                    methodParams += " /DEST \"" + dst + "\"";
                }
                else//by Drive mode
                {
                    methodParams += " /DEVICE " + dst;
                }
            }

            if (isoFileSystem != "")
            {
                methodParams += " /FILESYSTEM \"" + isoFileSystem + "\"";
            }
            //UDF not 2/3
            if (udfVision != "")
            {
                methodParams += " /UDFREVISION " + udfVision + "";
            }
            if (volumeLabel != "")
            {
                methodParams += " /VOLUMELABEL \"" + volumeLabel + "\"";
            }

            if (speed != "")
            {
                methodParams += " /WRITESPEED " + speed;
            }

            methodParams += " /HIDEDISCINFORMATIONGROUP YES";
            methodParams += " /GROUPSTATS=DISPLAYMODE:DETAILED";
            methodParams += " /NOIFOVERWRITE"; //target事前チェックで上書きはさせない。

            if (eject)
            {
                methodParams += " /EJECT YES";
            }
            else
            {
                methodParams += " /EJECT NO";
            }
            if (verify)
            {
                methodParams += " /VERIFY YES";
            }
            else
            {
                methodParams += " /VERIFY NO";
            }

            methodParams += " /PREGAP READ";
            methodParams += " /HIDDENDATA NO";
            methodParams += " /CHECKFILEFRAGMENTATION NO";
            methodParams += " /MAXDVDR YES";

            // This fixed label is given only when no volumeLabel argument was.
            if (volumeLabel == "") methodParams += " /VOLUMELABEL \"XF_DISC\"";


            //開始設置进程调用参数
            Process process = new Process();
            ProcessStartInfo si = new ProcessStartInfo();
            si.FileName = imgBurnPath;
            si.Arguments = methodParams;
            //重定向标准输出
            si.UseShellExecute = false;
            si.RedirectStandardOutput = true;

            //創建進程
            process.StartInfo = si;

            //開始調用進程
            process.Start();

            // Output is drained before waiting for the same pipe reason as in callMountISO.
            // ExitCode is read before Close because it is not available after the process is
            // closed.
            process.StandardOutput.ReadToEnd();
            process.WaitForExit();

            int exitCode = process.ExitCode;
            process.Close();
            return exitCode;
        }

        #endregion

        #region UI Interactive Methods
        /// <summary>
        /// Checks the BD source size in MiB against the limits below. The user is asked to approve
        /// a half-filled or larger target, or to refuse it. Returning false sets parseError and
        /// clears the size label, and a "use DL" answer sets parseRebuildUseDL.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        private bool CheckBDSize()
        {
            const int BD_SL_32GB_Limite = 23866;
            const int MQ_Dummy = 300;
            if (sourceIso.format == (int)ISOType.Format.BD_ComboCD)
            {
                int OverWriteLimit = 47732;
                int UHD_BD_OverWriteLimit = 95466;

                // The byte size is divided by 1048576, so the limits and margins below are in MiB.
                long remainSize = sourceIso.size / 1048576L;
                //Style BD-ROM Readonly
                if (bdUDFImage.isUHD_BD())
                {

                    // Example: a UHD source of 95200 MiB is above 47732, and 95200 + 300 reaches
                    // 95466, so it is rejected even though it is below the limit itself.
                    if (remainSize > UHD_BD_OverWriteLimit || (remainSize > OverWriteLimit && remainSize + MQ_Dummy >= UHD_BD_OverWriteLimit))
                    {
                        Console.WriteLine("UHD INPUT DETECT OVERSIZE");
                        MessageBox.Show(LanguageString.Message_ErrorCode_021, LanguageString.MessageBoxTitle_Error);
                        destinationSizeLabel.Text = "";
                        parseError = true;
                        return false;
                    }
                }
                else
                {
                    if (remainSize > OverWriteLimit || (remainSize > BD_SL_32GB_Limite && remainSize + MQ_Dummy >= OverWriteLimit))
                    {
                        Console.WriteLine("BD INPUT DETECT OVERSIZE");
                        MessageBox.Show(LanguageString.Message_ErrorCode_005, LanguageString.MessageBoxTitle_Error);
                        destinationSizeLabel.Text = "";
                        parseError = true;
                        return false;
                    }
                }

                DialogResult buildBDYesNoChoice = DialogResult.Yes;
                // The UHD warning uses the non-UHD limits. A UHD source of 23866 MiB or less that
                // fails this test falls through to the SL/DL prompts below.
                if (bdUDFImage.isUHD_BD() && (remainSize > OverWriteLimit || (remainSize > BD_SL_32GB_Limite && remainSize + MQ_Dummy >= OverWriteLimit)))
                {
                    buildBDYesNoChoice = MessageBox.Show(LanguageString.Message_Alert_useXL, LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                    if (buildBDYesNoChoice == DialogResult.No)
                    {
                        destinationSizeLabel.Text = "";
                        parseError = true;
                        return false;
                    }
                }
                else
                {
                    // Above the SL limit, a warning is shown only when the size is within 1024 MiB
                    // of the DL limit. Otherwise it is accepted silently.
                    if (remainSize > BD_SL_32GB_Limite)
                    {
                        if (remainSize + 1024 >= OverWriteLimit)
                        {
                            buildBDYesNoChoice = MessageBox.Show(LanguageString.Message_DL_half, LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                            if (buildBDYesNoChoice == DialogResult.No)
                            {
                                destinationSizeLabel.Text = "";
                                parseError = true;
                                return false;
                            }
                        }
                    }
                    else if (remainSize + 1024 > BD_SL_32GB_Limite)
                    {
                        if (remainSize + MQ_Dummy <= BD_SL_32GB_Limite)
                        {
                            buildBDYesNoChoice = MessageBox.Show(LanguageString.Message_SL_half, LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                            if (buildBDYesNoChoice == DialogResult.Yes)
                            {
                                return true;
                            }

                        }

                        // This is reached when the user declined SL or the size plus the margin
                        // does not fit SL. Only an explicit No here ends the rebuild.
                        if (buildBDYesNoChoice == DialogResult.No || remainSize + MQ_Dummy > BD_SL_32GB_Limite)
                        {
                            buildBDYesNoChoice = MessageBox.Show(LanguageString.Message_Alert_useDL, LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                            if (buildBDYesNoChoice == DialogResult.No)
                            {
                                destinationSizeLabel.Text = "";
                                parseError = true;
                                return false;
                            }
                            else
                            {
                                parseRebuildUseDL = true;
                            }
                        }
                    }
                }


                return true;
            }


            // Any format other than BD_ComboCD returns false here. The caller only invokes this method
            // for BD_ComboCD.
            return false;
        }

        /// <summary>
        /// Rebuilds the current source into a new ISO and then runs the normal job on it. It
        /// returns true only when the rebuilt ISO exists and goBtn_Go has been started.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        private bool mountBuildButton_Click()
        {
            // IndexOf returns -1 when sIsoPos is absent, so only a source found after the first
            // FilePath entry is refused.
            if (FilePath.IndexOf(sIsoPos) > 0)
            {
                return false;
            }

            DialogResult buildYesNoChoice = MessageBox.Show(LanguageString.Message_Need_Rebuild, LanguageString.MessageBoxTitle_Error, MessageBoxButtons.YesNo);
            if (buildYesNoChoice == DialogResult.No)
            {
                return false;
            }

            // CheckBDSize is called only for BD_ComboCD sources, which is why its closing "return
            // false" branch is never reached from here.
            if (sourceIso.format == (int)ISOType.Format.BD_ComboCD && !CheckBDSize())
            {
                return false;
            }

            parse_reEntryInit();

            browseDestination();

            // goBtn.Enabled is used as the sign that browseDestination accepted a destination file
            // name.
            if (!goBtn.Enabled)//not rebuild here
            {
                MessageBox.Show(LanguageString.Message_Rebuild_NoDestFileName, LanguageString.MessageBoxTitle_Error);
                return false;
            }

            DriveInfo destinationDrive = new DriveInfo(dIsoPos);
            // The destination drive must hold more than twice the source size plus Twogigabyte.
            // For example, an 8 GiB source needs more than 16 GiB plus Twogigabyte free.
            if (sourceIso.size * 2 + Twogigabyte < destinationDrive.TotalFreeSpace)
            {
                rIsoPos = null;
                rMDSPos = null;
                sourceLabel.Text = System.IO.Path.GetFileName(sIsoPos);

                string sourceRoot = "";
                string volumeLabel = "";
                string FS = "UDF";
                string UDFversion = "2.50";

                // DVD sources are built as ISO9660+UDF 1.02, while BD sources keep UDF 2.50.
                if (sourceIso.format != (int)ISOType.Format.BD_ComboCD)//not BD
                {
                    FS = "ISO9660+UDF";
                    UDFversion = "1.02";
                }

                // A physical disc is read from its own root, and the output files are named after
                // its volume label. An image file must first be mounted to get a root.
                if (new DriveInfo(sIsoPos).DriveType == DriveType.CDRom)
                {
                    volumeLabel = new DriveInfo(sIsoPos).VolumeLabel;
                    sourceRoot = System.IO.Path.GetPathRoot(sIsoPos);
                    rIsoPos = Path.Combine(Path.GetDirectoryName(dIsoPos), volumeLabel + ".iso");
                    rMDSPos = Path.Combine(Path.GetDirectoryName(dIsoPos), volumeLabel + ".mds");
                }
                else
                {
                    rIsoPos = Path.Combine(Path.GetDirectoryName(dIsoPos), Path.GetFileNameWithoutExtension(sIsoPos) + "_REBUILD.iso");
                    rMDSPos = Path.Combine(Path.GetDirectoryName(dIsoPos), Path.GetFileNameWithoutExtension(sIsoPos) + "_REBUILD.mds");

                    //启用重试机制
                    for (int attempt = 0; attempt < 5; attempt++)
                    {

                        // Up to five attempts are made. Any exception, such as no free letter or
                        // an empty sourceRoot given to DriveInfo, moves on to the next attempt.
                        // After five failures sourceRoot can still be empty.
                        try
                        {
                            callUnMountISO();
                            // Detaching everything first frees letters held by earlier mounts
                            // before the new mount picks one.
                            System.Threading.Thread.Sleep(ReadDisc_TimeOutCount);

                            callMountISO(sIsoPos, ref sourceRoot);
                            System.Threading.Thread.Sleep(3000);
                            volumeLabel = new DriveInfo(sourceRoot).VolumeLabel;
                        }
                        catch
                        {
                            Console.WriteLine("DirveCheck Fail " + sIsoPos + sourceRoot);
                            continue;
                        }
                        break;
                    }
                }


                BuildFilePath.Clear();
                // For BD_ComboCD, the whole drive root is the build source. Otherwise only the
                // VIDEO_TS and AUDIO_TS folders that exist are added, so a root with neither
                // leaves the list empty and skips the build.
                if (sourceIso.format == (int)ISOType.Format.BD_ComboCD)
                {
                    BuildFilePath.Add(sourceRoot);
                }
                else
                {
                    // sourceRoot is expected to end with a separator, as in "E:\" or "E:", so the
                    // folder name is appended directly.
                    string dirVideoTsPath = sourceRoot + "VIDEO_TS";
                    if (Directory.Exists(dirVideoTsPath))
                    {
                        BuildFilePath.Add(dirVideoTsPath);
                    }

                    dirVideoTsPath = sourceRoot + "AUDIO_TS";
                    if (Directory.Exists(dirVideoTsPath))
                    {
                        BuildFilePath.Add(dirVideoTsPath);
                    }

                }

                // Nothing is built when no drive was mounted (sourceRoot is still empty).
                if (BuildFilePath.Count > 0 && sourceRoot != "")
                {
                    // Up to five attempts are made, but only an exception triggers a retry. A
                    // non-zero ImgBurn exit code is ignored, and success is judged later by
                    // whether rIsoPos exists.
                    for (int attempt = 0; attempt < 5; attempt++)
                    {
                        try
                        {
                            callImgBurn(false, "build", "", "", BuildFilePath, rIsoPos, FS, UDFversion, volumeLabel, "", false, false);

                        }
                        catch
                        {
                            System.Threading.Thread.Sleep(ReadDisc_TimeOutCount);
                            continue;
                        }
                        break;
                    }


                    // Only images mounted here are detached again. A physical source drive is left
                    // as it is.
                    if (new DriveInfo(sIsoPos).DriveType != DriveType.CDRom)
                    {
                        this.callUnMountISO();
                    }
                }
                // rIsoPos is null when there was too little space, but then this branch is not
                // reached. Here it always holds the path ImgBurn was told to write.
                if (File.Exists(rIsoPos))
                {
                    // The rebuilt ISO becomes the new source, and the job starts at once against
                    // the same destination.
                    browseSource(rIsoPos, dIsoPos);
                    goBtn_Go();
                    return true;
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show(LanguageString.Message_RebuildFail, LanguageString.MessageBoxTitle_Error);
                }
            }
            else
            {
                // The figures are converted from bytes to MiB for the console line and the error
                // dialog.
                Console.WriteLine("檔案需要" + ((sourceIso.size * 2 + Twogigabyte) / 1048576L) + "MB。 目的地可用空間：" + new DriveInfo(dIsoPos).TotalFreeSpace / 1048576L + "MB");
                MessageBox.Show(LanguageString.Message_ErrorCode_009 +
                   Environment.NewLine + LanguageString.Message_Required_Space + ((sourceIso.size * 2L + Twogigabyte) / 1048576L) + "MB" +
                   Environment.NewLine + LanguageString.Message_Available_Space + new DriveInfo(dIsoPos).TotalFreeSpace / 1048576L + "MB", LanguageString.MessageBoxTitle_Error);
            }


            // Clearing the destination and disabling goBtn makes the user choose a destination
            // again before the next run. Early returns above skip this reset.
            dIsoPos = null;
            destinationLabel.Text = LanguageString.Message_Rebuild_Hint;
            goBtn.Enabled = false;
            return false;
        }

        #endregion
    }
}
