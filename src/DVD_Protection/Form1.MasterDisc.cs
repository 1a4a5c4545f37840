/*
 * Burns the selected build files to a blank disc through ImgBurn, after checking that ImgBurn is
 * found, the drive opens, a usable blank disc is loaded and the data fits on it.
 * BuildMasetDisc_ImgBurn runs the whole sequence through DriveInfoEjectLoadExtensions calls on one
 * DriveInfo, reusing a single 4096-byte response buffer between commands, and every return after
 * the drive opens calls close_drive. It reads and changes form state shared with the rest of
 * Form1, such as SelectedDrive, drivelist, MaxDriveItems, rIsoPos and the Selected*WriteSpeed
 * fields. Two timer handlers forward image-building progress to the bwConvert worker, and
 * changeBadSize shrinks two bad-sector size fields by random amounts rounded to multiples of 256.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Management;
using Microsoft.Win32;
using System.Timers;

namespace DVD_Protection
{
    public partial class Form1 : Form
    {
 #region BuildMasetDisc_ImgBurn

        /// <summary>
        /// Returns false when any check before the burn fails, and true once ImgBurn has been run,
        /// whatever result code it gave; that code reaches the user only through the message boxes
        /// at the end. The steps run in a fixed order: tool check, drive open, first media probe,
        /// optional eject-and-reload wait, profile and blank checks, capacity check, write speed
        /// choice, then the burn.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool BuildMasetDisc_ImgBurn()
        {

            
            // This check runs before any drive state is touched, so no drive needs closing on this
            // exit.
            if (detectImgBurn() == null)
            {
                Console.WriteLine(Support.StringTable.GetString(17676));
                MessageBox.Show(LanguageString.Message_ErrorCode_010, LanguageString.MessageBoxTitle_Error);
                return false;
            }
            

            // Both shared fields are cleared on each call; rIsoPos then holds the drive path used
            // for DriveInfo and passed to callImgBurn as the target.
            rIsoPos = null;
            rMDSPos = null;
            // These defaults come from the string table; the four per-media speeds may be replaced
            // by the user's selections further down, and WriteSpeed is overwritten before it is
            // used.
            String CDRWIN_LogPath = Support.StringTable.GetString(17756);
            String ImageOutPut = Support.StringTable.GetString(17780);
            String VolumeLabel = Support.StringTable.GetString(17792);
            String DVDWriteSpeed = Support.StringTable.GetString(17802);
            String DVDDLWriteSpeed = Support.StringTable.GetString(17810);
            String BDWriteSpeed = Support.StringTable.GetString(17818);
            String BDDLWriteSpeed = Support.StringTable.GetString(17826);
            String WriteSpeed = Support.StringTable.GetString(17834);
            rIsoPos = Support.StringTable.GetString(17842);

            // An empty SelectedDrive ends the call before any drive is opened.
            if (SelectedDrive != "")
            {
                rIsoPos = SelectedDrive;
            }
            else
            {
                MessageBox.Show(Support.StringTable.GetString(17850));
                return false;
            }


            DriveInfo di = new DriveInfo(rIsoPos);


            try
            {
                DriveInfoEjectLoadExtensions.open_drive(di);
            }
            catch (Exception ex)
            {
                // When the drive cannot be opened, it is dropped from drivelist and MaxDriveItems
                // is lowered, never below zero. At zero the burn action is disabled; otherwise the
                // first remaining entry becomes the selected drive for the next attempt.
                MessageBox.Show(LanguageString.Message_ErrorCode_012.Replace(Support.StringTable.GetString(17924), rIsoPos) + Support.StringTable.GetString(17934) + ex.Message, LanguageString.MessageBoxTitle_Error);
                drivelist.Remove(SelectedDrive);
                if (MaxDriveItems > 0)
                {
                    MaxDriveItems--;
                }
                if (MaxDriveItems == 0)
                {
                    
                     disable_BurnCPIMaster();
                     
                }
                else
                {
                    SelectedDrive = drivelist[0];
                }
                return false;
            }



            // One 4096-byte buffer holds the response of every drive command below, so each read
            // of it must follow the command whose data it expects. vcode starts at 255, a non-zero
            // value, and 0 is treated as success throughout.
            Byte[] Buffer4096 = new Byte[4096];
            Byte vcode = 255;
            Byte[] senseBuffer = new byte[3];

            // DiscIsNone decides whether the user is asked to swap discs. It stays false when the
            // drive is not ready at first, so a missing or unreadable disc also leads to the
            // eject-and-insert prompt.
            bool DiscIsNone = false;

            int dtpf0 = 0, dtpf1 = 0, dtpf2 = 0, dtpf3 = 0, dtpf4 = 0;

            //Initial status
            DriveInfoEjectLoadExtensions.TEST_UNIT_READY(di, ref vcode, ref senseBuffer);

            if (vcode == 0)
            {
                // Disc information is read only when the drive answered ready; a failed read ends
                // the burn with the drive closed.
                DriveInfoEjectLoadExtensions.Read_Disc_Information(di, ref vcode, ref senseBuffer, ref Buffer4096);
                if (vcode != 0)
                {
                    Console.WriteLine(Support.StringTable.GetString(17940));
                    MessageBox.Show(LanguageString.Message_ErrorCode_014, LanguageString.MessageBoxTitle_Error);
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }

                // Bits 0–1 and bits 2–3 of byte 2 are taken as two small fields; for example a
                // byte of 0x0E gives DiscStatus 2 and BGF_Code 3.
                Byte DiscStatus = (Byte)(Buffer4096[2] & 0x03);
                Byte BGF_Code = (Byte)((Buffer4096[2] & 0x0C) >> 2);

                // If both fields are zero (a blank disc), the disc counts as "none", and the
                // eject-and-insert prompt below is skipped.
                if ((DiscStatus == 0) && (BGF_Code == 0))
                {
                    DiscIsNone = true;
                }
                else
                {
                    // The profile is read only when a status field is non-zero. It can still
                    // set DiscIsNone when the dtpf2 flag is raised on a disc where dtpf0 or dtpf1
                    // is set.
                    DriveInfoEjectLoadExtensions.Get_Configuration_Type(di, ref vcode, ref senseBuffer, ref Buffer4096);

                    if (vcode != 0)
                    {
                        Console.WriteLine(Support.StringTable.GetString(18054));
                        MessageBox.Show(LanguageString.Message_ErrorCode_014, LanguageString.MessageBoxTitle_Error);
                        DriveInfoEjectLoadExtensions.close_drive(di);
                        return false;
                    }

                    // check_disc_profile fills the five dtpf flags from byte 7 of the
                    // configuration response; a false return ends the burn.
                    if (DriveInfoEjectLoadExtensions.check_disc_profile(di, Buffer4096[7], ref dtpf0, ref dtpf1, ref dtpf2, ref dtpf3, ref dtpf4) == false)
                    {
                        Console.WriteLine(Support.StringTable.GetString(18168));
                        MessageBox.Show(LanguageString.Message_ErrorCode_014, LanguageString.MessageBoxTitle_Error);
                        DriveInfoEjectLoadExtensions.close_drive(di);
                        return false;
                    }

                    if ((dtpf0 == 1) || (dtpf1 == 1))
                    {
                        if ((dtpf2 == 1))
                        {
                            DiscIsNone = true;
                        }
                    }
                }


            }

            // Any disc not judged empty above is ejected with the tray locked, and the user must
            // load a blank disc before the process goes on.
            if (DiscIsNone == false)
            {
                //Lock tray
                DriveInfoEjectLoadExtensions.Prevent_Allow_Medium_Removal(di, false);

                //Eject tray
                DriveInfoEjectLoadExtensions.START_STOP_UNIT(di, false, true);

                DialogResult dialog = MessageBox.Show(LanguageString.Message_Insert_Blank_Disc, LanguageString.MessageBoxTitle_Message, MessageBoxButtons.OKCancel);

                // Cancelling leaves the tray open and closes the drive.
                if (dialog == DialogResult.Cancel)
                {
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }

                // The tray is reloaded and readiness is polled once a second for up to 60 tries,
                // so the wait lasts about a minute plus the one-second pauses before and after the
                // loop.
                DriveInfoEjectLoadExtensions.START_STOP_UNIT(di, true, true);

                System.Threading.Thread.Sleep(1000);

                bool ready = false;
                bool DriveError = false;
                for (int i = 0; i < 60; i++)
                {
                    DriveInfoEjectLoadExtensions.TEST_UNIT_READY(di, ref vcode, ref senseBuffer);
                    if (vcode == 0)
                    {
                        ready = true;
                        break;
                    }
                    else
                    {

                        // A first sense byte of 0x02 with a second byte of 0x3A or 0x30 stops the
                        // wait at once as a drive error; any other not-ready answer keeps polling
                        // until the 60 tries run out.
                        if (senseBuffer[0] == 0x02)
                        {
                            if ((senseBuffer[1] == 0x3A) || (senseBuffer[1] == 0x30))
                            {
                                DriveError = true;
                                break;
                            }

                        }
                    }

                    System.Threading.Thread.Sleep(1000);
                }

                System.Threading.Thread.Sleep(1000);

                // An early drive error and a timeout end with the same message and a closed drive.
                if ((DriveError) || (ready == false))
                {
                    Console.WriteLine(Support.StringTable.GetString(18282));
                    MessageBox.Show(LanguageString.Message_ErrorCode_011, LanguageString.MessageBoxTitle_Error);
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }

            }



            // The flags are reset before the second profile read so values from the first read,
            // taken before a possible disc swap, cannot carry into the media checks below.
            dtpf0 = 0;
            dtpf1 = 0;
            dtpf2 = 0;
            dtpf3 = 0;
            dtpf4 = 0;

            DriveInfoEjectLoadExtensions.Get_Configuration_Type(di, ref vcode, ref senseBuffer, ref Buffer4096);
            if (vcode != 0)
            {
                Console.WriteLine(Support.StringTable.GetString(18384));
                MessageBox.Show(LanguageString.Message_ErrorCode_014, LanguageString.MessageBoxTitle_Error);
                DriveInfoEjectLoadExtensions.close_drive(di);
                return false;
            }

            if (DriveInfoEjectLoadExtensions.check_disc_profile(di, Buffer4096[7], ref dtpf0, ref dtpf1, ref dtpf2, ref dtpf3, ref dtpf4) == false)
            {
                Console.WriteLine(Support.StringTable.GetString(18498));
                MessageBox.Show(LanguageString.Message_ErrorCode_014, LanguageString.MessageBoxTitle_Error);
                DriveInfoEjectLoadExtensions.close_drive(di);
                return false;
            }

            // The blank check is skipped when dtpf2 is set. Otherwise the disc information is read
            // again and any non-zero status field rejects the disc, even after the user confirmed
            // a swap.
            if (dtpf2 == 0)
            {
                DriveInfoEjectLoadExtensions.Read_Disc_Information(di, ref vcode, ref senseBuffer, ref Buffer4096);

                if (vcode != 0)
                {
                    Console.WriteLine(Support.StringTable.GetString(18612));
                    MessageBox.Show(LanguageString.Message_ErrorCode_014, LanguageString.MessageBoxTitle_Error);
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }

                Byte DiscStatus = (Byte)(Buffer4096[2] & 0x03);
                Byte BGF_Code = (Byte)((Buffer4096[2] & 0x0C) >> 2);

                //not blank
                if ((DiscStatus != 0) || (BGF_Code != 0))
                {
                    Console.WriteLine(Support.StringTable.GetString(18726));
                    MessageBox.Show(LanguageString.Message_ErrorCode_011, LanguageString.MessageBoxTitle_Error);
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }
            }



            // requireSize is the total of all build files in whole mebibytes, rounded down, plus
            // 2; for example files totalling 3,500,000,000 bytes give 3337 + 2 = 3339. An empty
            // BuildFilePath gives 2.
            long TotalRemainingSize = 0;
            for (int i = 0; i < BuildFilePath.Count; i++)
            {
                FileInfo info = new FileInfo(BuildFilePath[i]);
                TotalRemainingSize = TotalRemainingSize + info.Length;
            }

            long requireSize = (TotalRemainingSize / 1024 / 1024) + 2;
            Console.WriteLine(Support.StringTable.GetString(18828), TotalRemainingSize, (TotalRemainingSize / 1024 / 1024), requireSize);



            // Each non-empty user selection replaces its string-table default; an empty one keeps
            // the default.
            if (SelectedDVDWriteSpeed != "")
            {
                DVDWriteSpeed = SelectedDVDWriteSpeed;
            }

            if (SelectedDVDDLWriteSpeed != "")
            {
                DVDDLWriteSpeed = SelectedDVDDLWriteSpeed;
            }

            if (SelectedBDWriteSpeed != "")
            {
                BDWriteSpeed = SelectedBDWriteSpeed;
            }

            if (SelectedBDDLWriteSpeed != "")
            {
                BDDLWriteSpeed = SelectedBDDLWriteSpeed;
            }



            // DVD speed is the fallback, so a disc with neither dtpf0 nor dtpf1 set gets it and
            // skips both capacity checks below.
            WriteSpeed = DVDWriteSpeed;

            //BD-RE
            if (dtpf0 == 1)
            {
                WriteSpeed = BDWriteSpeed;

                // In this branch the free space comes from the format capacity data through
                // getBDFreeSize, which also takes dtpf2; zero or a negative value counts as an
                // error.
                DriveInfoEjectLoadExtensions.Read_Format_Capacity(di, ref vcode, ref senseBuffer, ref Buffer4096);

                if (vcode != 0)
                {
                    Console.WriteLine(Support.StringTable.GetString(18940));
                    MessageBox.Show(LanguageString.Message_ErrorCode_014, LanguageString.MessageBoxTitle_Error);
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }

                long FreeSize = DriveInfoEjectLoadExtensions.getBDFreeSize(di, Buffer4096, dtpf2);
                if (FreeSize <= 0)
                {
                    Console.WriteLine(Support.StringTable.GetString(19054));
                    MessageBox.Show(LanguageString.Message_ErrorCode_014, LanguageString.MessageBoxTitle_Error);
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }

                // Above 23866 the dual-layer BD speed is used. The fit test uses >=, so a
                // requirement equal to the free size is rejected too.
                if (FreeSize > 23866)
                {
                    WriteSpeed = BDDLWriteSpeed;
                }

                if (requireSize >= FreeSize)
                {
                    Console.WriteLine(Support.StringTable.GetString(19168) + requireSize + Support.StringTable.GetString(19316) + FreeSize + Support.StringTable.GetString(19362));
                    MessageBox.Show(LanguageString.Message_ErrorCode_013 + Support.StringTable.GetString(19370) + LanguageString.Message_Required_Space + Support.StringTable.GetString(19376) + requireSize + Support.StringTable.GetString(19384) + LanguageString.Message_Available_Space + Support.StringTable.GetString(19394) + FreeSize + Support.StringTable.GetString(19402), LanguageString.MessageBoxTitle_Error);
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }

            }
            //DVD-RW,DVD-R,DVD+RW,DVD+R
            else if (dtpf1 == 1)
            {
                WriteSpeed = DVDWriteSpeed;

                if (dtpf3 == 1)
                {
                    WriteSpeed = DVDDLWriteSpeed;
                }

                // The limit is a fixed constant picked by dtpf4 and then dtpf3 or dtpf2. In both
                // halves the dtpf2 case and the default case give the same value, so only dtpf3
                // and dtpf4 change it. As in the other branch, requireSize equal to the limit
                // fails.
                long TotalSize = 0;
                if (dtpf4 == 1)
                {

                    if (dtpf3 == 1)
                    {
                        Console.WriteLine(Support.StringTable.GetString(19410));
                        TotalSize = 8152;
                    }
                    else if (dtpf2 == 1)
                    {
                        Console.WriteLine(Support.StringTable.GetString(19430));
                        TotalSize = 4482;

                    }
                    else
                    {
                        Console.WriteLine(Support.StringTable.GetString(19452));
                        TotalSize = 4482;
                    }


                }
                else
                {
                    if (dtpf3 == 1)
                    {
                        Console.WriteLine(Support.StringTable.GetString(19472));
                        TotalSize = 8147;
                    }
                    else if (dtpf2 == 1)
                    {
                        Console.WriteLine(Support.StringTable.GetString(19492));
                        TotalSize = 4489;
                    }
                    else
                    {
                        Console.WriteLine(Support.StringTable.GetString(19514));
                        TotalSize = 4489;
                    }

                }

                if (requireSize >= TotalSize)
                {
                    Console.WriteLine(Support.StringTable.GetString(19534) + requireSize + Support.StringTable.GetString(19682) + TotalSize + Support.StringTable.GetString(19728));
                    MessageBox.Show(LanguageString.Message_ErrorCode_013 + Support.StringTable.GetString(19736) + LanguageString.Message_Required_Space + Support.StringTable.GetString(19742) + requireSize + Support.StringTable.GetString(19750) + LanguageString.Message_Available_Space + Support.StringTable.GetString(19760) + TotalSize + Support.StringTable.GetString(19768), LanguageString.MessageBoxTitle_Error);
                    DriveInfoEjectLoadExtensions.close_drive(di);
                    return false;
                }

            }

            // callImgBurn is tried up to five times, but only an exception causes another try,
            // after a pause of ReadDisc_TimeOutCount milliseconds. Any returned code, failure
            // codes included, ends the loop. If all five tries throw, result stays -1 and the last
            // branch below reports it.
            int result = -1;
            for (int i = 0; i < 5; i++)
            {

                try
                {
                    result = callImgBurn(true, Support.StringTable.GetString(19776), "", "", BuildFilePath, rIsoPos, VolumeLabel, ImageOutPut, CDRWIN_LogPath, WriteSpeed, isVerifyDisc, isEjectDisc);
                }
                catch
                {
                    System.Threading.Thread.Sleep(ReadDisc_TimeOutCount); // retry
                    continue;
                }

                break;
            }

            // Codes 0 to 5 each map to their own message; any other code, -1 included, is written
            // into Message_ErrorCode_020 by replacing a string-table placeholder.
            if (result == 0)
            {
                Console.WriteLine(Support.StringTable.GetString(19790));
                MessageBox.Show(LanguageString.Message_ImgBurn_Finished, LanguageString.MessageBoxTitle_Finish);
            }
            else if (result == 1)
            {
                Console.WriteLine(Support.StringTable.GetString(19844));
                MessageBox.Show(LanguageString.Message_ErrorCode_015, LanguageString.MessageBoxTitle_Error);
            }
            else if (result == 2)
            {
                Console.WriteLine(Support.StringTable.GetString(19960));
                MessageBox.Show(LanguageString.Message_ErrorCode_016, LanguageString.MessageBoxTitle_Error);
            }
            else if (result == 3)
            {
                Console.WriteLine(Support.StringTable.GetString(20096));
                MessageBox.Show(LanguageString.Message_ErrorCode_017, LanguageString.MessageBoxTitle_Error);
            }
            else if (result == 4)
            {
                Console.WriteLine(Support.StringTable.GetString(20216));
                MessageBox.Show(LanguageString.Message_ErrorCode_018, LanguageString.MessageBoxTitle_Error);
            }
            else if (result == 5)
            {
                Console.WriteLine(Support.StringTable.GetString(20354));
                MessageBox.Show(LanguageString.Message_ErrorCode_019, LanguageString.MessageBoxTitle_Error);
            }
            else
            {
                Console.WriteLine(Support.StringTable.GetString(20480), result);
                MessageBox.Show(LanguageString.Message_ErrorCode_020.Replace(Support.StringTable.GetString(20604), result.ToString()), LanguageString.MessageBoxTitle_Error);
            }

            DriveInfoEjectLoadExtensions.close_drive(di);
            return true;
        }

 #endregion BuildMasetDisc_ImgBurn

        #region parse args

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parse_reEntryInit()
        {
        }

        #endregion

        #region debugShowProgress


        /// <summary>
        /// Runs on each elapsed event of a System.Timers timer. Only while currStage is 1 or 2 does
        /// it pass bdUDFImage's progress to bwConvert.ReportProgress; at other stages each tick
        /// does nothing.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void debugShowProgress(Object sender, ElapsedEventArgs e)
        {
            if ((currStage == 1) || (currStage == 2))
            {

                bwConvert.ReportProgress(bdUDFImage.getProgress());

            }

        }

        /// <summary>
        /// Follows the same stage rule as debugShowProgress, but reads progress from dvdUDFImage
        /// instead of bdUDFImage.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void debugShowProgressDVD(Object sender, ElapsedEventArgs e)
        {
            if ((currStage == 1) || (currStage == 2))
            {

                bwConvert.ReportProgress(dvdUDFImage.getProgress());

            }

        }

        #endregion debugShowProgress


        #region changeBadSize

        /// <summary>
        /// Lowers BDBadSectorSize and BDBadSectorSize_Rear by separate random amounts, unless
        /// StringTable.CheckState(100) is true, in which case both stay unchanged.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void changeBadSize()
        {
            if (Support.StringTable.CheckState(100) == true)
            {
                return;
            }

            // Each random byte (0–255) gives a multiplier of byte/5 + 1, so 1 to 52. It is applied
            // to the size divided by 1024 with integer division.
            byte[] randomBytes = new byte[2];
            rand.NextBytes(randomBytes);

            UInt32 cut;
            UInt32 remainder;

            cut = (BDBadSectorSize / (1024)) * ((UInt32)randomBytes[0] / 5 + 1);
            // The cut is rounded up to the next multiple of 256. For example, a size of 1,000,000
            // and a byte of 0 give 976 × 1 = 976. Since 976 % 256 is 208, the cut becomes 976 −
            // 208 + 256 = 1024 and the size drops to 998,976.
            remainder = (cut % 256);
            if (remainder > 0)
            {
                cut = cut - remainder + 256;
            }
            BDBadSectorSize = BDBadSectorSize - cut;

            // The rear size follows the same rule with the second random byte, so the two cuts are
            // independent; a byte of 12, for example, gives a multiplier of 12/5 + 1 = 3.
            cut = (BDBadSectorSize_Rear / (1024)) * ((UInt32)randomBytes[1] / 5 + 1);
            remainder = (cut % 256);
            if (remainder > 0)
            {
                cut = cut - remainder + 256;
            }
            BDBadSectorSize_Rear = BDBadSectorSize_Rear - cut;

        }

        #endregion changeBadSize
    }
}
