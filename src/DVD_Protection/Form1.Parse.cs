/*
 * Checks a source disc image and works out the size of its protected output, then builds and
 * verifies a protected DVD image, using retrying stream readers throughout. parse calls
 * detectSIsoFormat to classify the image from identifiers at fixed offsets. It then mounts the
 * image as DVD or BD UDF and applies protection parameters, several times for BD to fit layer
 * borders. It sets destinationIso.size and reports failure through parseError and JobErrorCode.
 * convert relies on the dvdUDFImage that parse creates, mounts and configures, running create then
 * verify while a timer polls progress and currStage moves from 1 to 3.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Management;
using System.Security.Permissions;
using System.Resources;
using System.Security.Cryptography;
using FileSystem;

namespace DVD_Protection
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Classifies and mounts the source, applies protection settings and stores the resulting
        /// output size in destinationIso.size. On success parseError stays false. On failure
        /// parseError is true and JobErrorCode holds the library error when one was returned. Every
        /// branch that fails clears destinationSizeLabel and shows a dialog only in read-only mode.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void parse(Stream sIsoStream)
        {
            // detectSIsoFormat moves the stream position while probing; mount is handed the same
            // stream afterwards.
            sourceIso.format = detectSIsoFormat(sIsoStream);
            // Both flags are reset on every call so a failure from an earlier parse does not carry
            // over; parseErrorToRebuild is not set anywhere else in this method.
            parseError = false;
            parseErrorToRebuild = false;
            // Read-only mode is true for the first path in FilePath or for a CD-ROM drive.
            // Error dialogs and the size label are touched only in this mode; otherwise failures
            // set only parseError and JobErrorCode.
            bool isReadOnlyMode = (FilePath.IndexOf(sIsoPos) == 0) || (new DriveInfo(sIsoPos).DriveType == DriveType.CDRom);
            Console.WriteLine(@"Source drive : {0}", sIsoPos);
            // Starts as ERR_OK. Branches that fail without calling the image library, such as an
            // unsupported format or OCP on a BD, leave it at ERR_OK, so parseError is the only
            // signal there.
            JobErrorCode = ErrorCode.ERR_OK;
            // Every format value from UDF to CDROM inclusive takes the DVD path, so this test
            // depends on the declared order of ISOType.Format.
            if ((sourceIso.format >= (int)ISOType.Format.UDF) && (sourceIso.format <= (int)ISOType.Format.CDROM))
            {
                // A fresh UDF_DVD is created on each parse. currStage is 0 while mounting.
                dvdUDFImage = new UDF_DVD();
                currStage = 0;
                JobErrorCode = dvdUDFImage.mount(sIsoStream, this, sourceIso);
                if (JobErrorCode == ErrorCode.ERR_OK)
                {
                    if (dvdUDFImage.isDVD_Video())
                    {
                        // Scramble starts at 2 and is lowered to 1 only when the first pass
                        // produces an image over the size limit below.
                        int scramble = 2;
                        int descramble = 0;
                        int numberOfVTS = dvdUDFImage.getVTSNo();
                        int numberOfTitles = dvdUDFImage.getTitleNo();
                        // The actual VTS count, the VTS number and the title count passed to the
                        // library are all seeded from the same dIsoNumberOfVTS value.
                        int dIsoActualNumberOfVTS = dIsoNumberOfVTS;
                        int dIsoVTSNo = dIsoNumberOfVTS;
                        bool fDummyProcess = false;
                        int dIsoNumberOfTitles = dIsoNumberOfVTS;
                        bool CCCD_Protection = true;
                        // With the OCP box checked descramble is 2, otherwise 1; both
                        // setProtectionParameters calls below use this same value.
                        if (OCP_CheckBox.Checked)
                        {
                            descramble = 2;
                        }
                        else
                        {
                            descramble = 1;
                        }
                        Console.WriteLine(@"DVD Protection start. CurrentDVD : {0}sectors, VTS:{1}, Title:{2}", dvdUDFImage.getCurrTotalLength(), numberOfVTS, numberOfTitles);
                        // Each call recomputes the layout, so getCurrTotalLength reflects these
                        // parameters when it is read afterwards.
                        JobErrorCode = dvdUDFImage.setProtectionParameters(scramble, 32, 2, 50, dIsoActualNumberOfVTS, dIsoVTSNo, false, 0x00000001, descramble, true, CCCD_Protection, dIsoVTSNo, true, true, true, true, fDummyProcess, 0, dIsoNumberOfTitles, true);
                        if (JobErrorCode != ErrorCode.ERR_OK)
                        {
                            parseError = true;
                            Console.WriteLine(@"Error code:{0}", JobErrorCode);
                            if (isReadOnlyMode)
                            {
                                destinationSizeLabel.Text = @"";
                                MessageBox.Show(LanguageString.Message_Failed_to_set + @", " + LanguageString.Message_Error_code + @" : " + JobErrorCode, LanguageString.MessageBoxTitle_Error);
                            }
                            return;
                        }
                        Console.WriteLine(@"DVD Protection end. TotalSectors:{0} sectors, VTSNo:{1}, TitleNo:{2}", dvdUDFImage.getCurrTotalLength(), dIsoActualNumberOfVTS, dIsoVTSNo);
                        // Sectors are converted to bytes at 2048 each, with the cast to long
                        // placed before the multiply so the product is computed in 64 bits.
                        destinationIso.size = ((long)dvdUDFImage.getCurrTotalLength())*2048;

                        // Size is compared in whole MiB. For example 2,300,000 sectors give
                        // 4,710,400,000 bytes, which is 4492 MiB after integer division, above
                        // 4488, so the second pass runs.
                        if ((destinationIso.size / 1024 / 1024) > 4488)
                        {
                            scramble = 1;
                            // Same call as the first pass with only scramble changed to 1.
                            JobErrorCode = dvdUDFImage.setProtectionParameters(scramble, 32, 2, 50, dIsoActualNumberOfVTS, dIsoVTSNo, false, 0x00000001, descramble, true, CCCD_Protection, dIsoVTSNo, true, true, true, true, fDummyProcess, 0, dIsoNumberOfTitles, true);
                            if (JobErrorCode != ErrorCode.ERR_OK)
                            {
                                parseError = true;
                                Console.WriteLine(@"Error code:{0}", JobErrorCode);
                                if (isReadOnlyMode)
                                {
                                    destinationSizeLabel.Text = @"";
                                    MessageBox.Show(LanguageString.Message_Failed_to_set + @", " + LanguageString.Message_Error_code + @" : " + JobErrorCode, LanguageString.MessageBoxTitle_Error);
                                }
                                return;
                            }
                        }
                        // With OCP checked, an image whose computed size exceeds 4488 MiB is
                        // rejected and the method returns.
                        if (OCP_CheckBox.Checked && (destinationIso.size / 1024 / 1024 > 4488))
                        {
                            parseError = true;
                            Console.WriteLine(@"OCO not support over 4.38GB.");
                            if (isReadOnlyMode)
                            {
                                destinationSizeLabel.Text = @"";
                                MessageBox.Show(LanguageString.Message_OCP_Error, LanguageString.MessageBoxTitle_Error);
                            }
                            return;
                        }
                    }
                    else
                    {
                        // Reached when the UDF mount worked but the content is not DVD-Video.
                        // Outside read-only mode this falls through to the end of the method with
                        // parseError set.
                        Console.WriteLine(@"Incorrect file system. {0}", dvdUDFImage.getUDFVersion());
                        parseError = true;
                        UDF_BD_DVD_output_log(true, false, true, false, false);
                        if (isReadOnlyMode)
                        {
                            destinationSizeLabel.Text = @"";
                            MessageBox.Show(LanguageString.Message_format_1, LanguageString.MessageBoxTitle_Error);
                            return;
                        }
                    }
                }
                else
                {
                    // Reached when mount returned an error; the code is logged before parseError
                    // is set.
                    Console.WriteLine(@"UDF not found.  {0}", dvdUDFImage.getUDFVersion());
                    if (JobErrorCode != ErrorCode.ERR_OK)
                    {
                        Console.WriteLine(@"{0}", JobErrorCode);
                    }
                    parseError = true;
                    UDF_BD_DVD_output_log(true, true, false, false, false);
                    if (isReadOnlyMode)
                    {
                        destinationSizeLabel.Text = @"";
                        MessageBox.Show(LanguageString.Message_format_1, LanguageString.MessageBoxTitle_Error);
                        return;
                    }
                }
            }
            else if (sourceIso.format == (int)ISOType.Format.BD_ComboCD)
            {
                // OCP is rejected outright for BD_ComboCD sources before anything is mounted.
                if (OCP_CheckBox.Checked)
                {
                    parseError = true;
                    Console.WriteLine(@"OCP does not support this type of disc.");
                    if (isReadOnlyMode)
                    {
                        destinationSizeLabel.Text = @"";
                        MessageBox.Show(LanguageString.Message_OCP_Error, LanguageString.MessageBoxTitle_Error);
                    }
                    return;
                }
                DialogResult answer = DialogResult.OK;
                // The BD notice appears only when no destination is set, the user has not opted
                // out, and the bad-sector size is the default. When it is not shown, answer stays
                // OK.
                if (dIsoPos == null && !Properties.Settings.Default.BDmessage_dontask && BDBadSectorSize == constBDBadSector)
                {
                    if (isReadOnlyMode)
                    {
                        BDmessage bdMessage = new BDmessage();
                        bdMessage.StartPosition = FormStartPosition.CenterScreen;
                        answer = bdMessage.ShowDialog();
                    }
                }

                // Any result other than OK from the BD notice goes to the else branch, which fails
                // without an error dialog.
                if (answer == DialogResult.OK)
                {
                    currStage = 0;
                    // Unlike the DVD path, no new image object is created here; the existing
                    // bdUDFImage is mounted.
                    JobErrorCode = bdUDFImage.mount(sIsoStream, this, sourceIso);
                    if (JobErrorCode == ErrorCode.ERR_OK)
                    {
                        // sSectors is the source length before any protection parameters are
                        // applied, and all border checks below compare against it.
                        ulong sSectors = bdUDFImage.getCurrTotalLength() / 512;
                        Console.WriteLine(@"Data sectors : {0}", sSectors);
                        Console.WriteLine(@"BD UDF Version : {0}", bdUDFImage.getUDFVersion());
                        if (bdUDFImage.isUHD_BD())
                        {
                            Console.WriteLine(@"This is UHD BD.");
                        }
                        // The three content checks are exclusive and in order, so only the first
                        // match is reported. None of them returns early; each sets parseError so
                        // the !parseError test below skips protection.
                        if (bdUDFImage.is3D_Video())
                        {
                            parseError = true;
                            UDF_BD_DVD_output_log(false, false, true, false, false);
                            Console.WriteLine(@"It seems to be 3D Video, which is not supported");
                            if (isReadOnlyMode)
                            {
                                destinationSizeLabel.Text = @"";
                                MessageBox.Show(LanguageString.Message_ErrorCode_004, LanguageString.MessageBoxTitle_Error);
                            }
                        }
                        else if (bdUDFImage.isAACS_Protected())
                        {
                            parseError = true;
                            UDF_BD_DVD_output_log(false, false, true, false, false);
                            Console.WriteLine(@"Detected AACS protection. Copy protection on this disc is unnecessary.");
                            if (isReadOnlyMode)
                            {
                                destinationSizeLabel.Text = @"";
                                MessageBox.Show(LanguageString.Message_ErrorCode_008, LanguageString.MessageBoxTitle_Error);
                            }
                        }
                        else if (!(bdUDFImage.isBD_Video()))
                        {
                            parseError = true;
                            UDF_BD_DVD_output_log(false, false, false, false, false);
                            Console.WriteLine(@"Not a BD-Video");
                            if (isReadOnlyMode)
                            {
                                destinationSizeLabel.Text = @"";
                                MessageBox.Show(LanguageString.Message_ErrorCode_003, LanguageString.MessageBoxTitle_Error);
                            }
                        }

                        if (!parseError)
                        {
                            // The byte sizes are turned into sector counts by dividing by 512.
                            bool gaps = true;
                            uint sector = BDBadSectorSize / 512;
                            uint sector_rear = BDBadSectorSize_Rear / 512;
                            uint dummyFiles = NumberOfDummyFile;
                            // First pass with fixed front and rear values of 240 and 16; its
                            // length becomes the baseline sTotalSectors.
                            JobErrorCode = bdUDFImage.setProtectionParameters(gaps, 240, 16, 4, 1, 128, 4, dummyFiles, 1, true);
                            if (JobErrorCode != ErrorCode.ERR_OK)
                            {
                                Console.WriteLine(@"Error code:{0}", JobErrorCode);
                                if (isReadOnlyMode)
                                {
                                    destinationSizeLabel.Text = @"";
                                    MessageBox.Show(LanguageString.Message_Failed_to_set + @", " + LanguageString.Message_Error_code + @" : " + JobErrorCode, LanguageString.MessageBoxTitle_Error);
                                }
                                parseError = true;
                                return;
                            }

                            ulong sTotalSectors = bdUDFImage.getCurrTotalLength() / 512;
                            // Second pass with half of the configured front and rear sizes; its
                            // length becomes sTotalSectorsOnesize.
                            JobErrorCode = bdUDFImage.setProtectionParameters(gaps, sector / 2, sector_rear / 2, 4, 1, 128, 4, dummyFiles, 1, true);
                            if (JobErrorCode != ErrorCode.ERR_OK)
                            {
                                Console.WriteLine(@"Error code:{0}", JobErrorCode);
                                if (isReadOnlyMode)
                                {
                                    destinationSizeLabel.Text = @"";
                                    MessageBox.Show(LanguageString.Message_Failed_to_set + @", " + LanguageString.Message_Error_code + @" : " + JobErrorCode, LanguageString.MessageBoxTitle_Error);
                                }
                                parseError = true;
                                return;
                            }

                            ulong sTotalSectorsOnesize = bdUDFImage.getCurrTotalLength() / 512;
                            // changeBadSize is called between passes and the sector counts are
                            // then read again from BDBadSectorSize and BDBadSectorSize_Rear, so
                            // the final pass uses whatever it leaves there.
                            changeBadSize();
                            sector = BDBadSectorSize / 512;
                            sector_rear = BDBadSectorSize_Rear / 512;

                            // Final pass with the full sizes; its length, dSectors, is what the
                            // shrink step below may reduce.
                            JobErrorCode = bdUDFImage.setProtectionParameters(gaps, sector, sector_rear, 4, 1, 128, 4, dummyFiles, 1, true);
                            if (JobErrorCode != ErrorCode.ERR_OK)
                            {
                                Console.WriteLine(@"Error code:{0}", JobErrorCode);
                                if (isReadOnlyMode)
                                {
                                    destinationSizeLabel.Text = @"";
                                    MessageBox.Show(LanguageString.Message_Failed_to_set + @", " + LanguageString.Message_Error_code + @" : " + JobErrorCode, LanguageString.MessageBoxTitle_Error);
                                }
                                parseError = true;
                                return;
                            }

                            ulong dSectors = bdUDFImage.getCurrTotalLength() / 512;
                            Console.WriteLine(@"dSectors:{0} / dSectors_original:{1} / dsSectors_o:{2} / sSectors_o:{3}", sSectors, dSectors, sTotalSectorsOnesize, sTotalSectors);




                            // The three borders are in the same unit as sSectors and the other
                            // getCurrTotalLength()/512 values they are compared with.
                            ulong border25to100 = 23866;
                            ulong border50to100 = 47732;
                            ulong border100to128 = 95466;


                            if (bdUDFImage.isUHD_BD())
                            {
                                // UHD images fail when the source itself exceeds border100to128,
                                // or when the source exceeds border50to100 and the baseline
                                // reaches border100to128.
                                if ((sSectors > border100to128) || (sSectors > border50to100 && sTotalSectors >= border100to128))
                                {
                                    Console.WriteLine(@"Sorry, it exceeds the limitation.");
                                    if (isReadOnlyMode)
                                    {
                                        destinationSizeLabel.Text = @"";
                                        MessageBox.Show(LanguageString.Message_ErrorCode_021, LanguageString.MessageBoxTitle_Error);
                                    }
                                    parseError = true;
                                }
                            }
                            else
                            {
                                // Non-UHD images fail only when both the source is above
                                // border25to100 and the baseline is above border50to100.
                                if (sSectors > border25to100 && sTotalSectors > border50to100)
                                {
                                    Console.WriteLine(@"Sorry,It is located overlapping a border of layer.");
                                    if (isReadOnlyMode)
                                    {
                                        destinationSizeLabel.Text = @"";
                                        MessageBox.Show(LanguageString.Message_ErrorCode_005, LanguageString.MessageBoxTitle_Error);
                                    }
                                    parseError = true;
                                }
                            }
                            // answer is reset here so that the earlier BDmessage result cannot
                            // affect the warnings below.
                            answer = DialogResult.OK;
                            if (bdUDFImage.isUHD_BD())
                            {
                                // This warning is for UHD images that need a higher-capacity tier.
                                // Answering No aborts the run. Without read-only mode no dialog is
                                // shown and answer stays OK.
                                if ((sSectors > border50to100) || (sSectors > border25to100 && sTotalSectors >= border50to100))
                                {
                                    if (isReadOnlyMode)
                                    {
                                        answer = MessageBox.Show(LanguageString.Message_Alert_useXL, LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                                    }
                                    if (answer == DialogResult.No)
                                    {
                                        destinationSizeLabel.Text = @"";
                                        parseError = true;
                                    }
                                }
                            }
                            // The size dialog appears when the half-size pass crosses a border
                            // that the source and the baseline stay within. Example: sSectors
                            // 20000, sTotalSectorsOnesize 24000 and sTotalSectors 23000 meet the
                            // first clause against border25to100 (23866).
                            if ((sSectors <= border25to100 && sTotalSectorsOnesize > border25to100 && sTotalSectors <= border25to100) || (sSectors > border25to100 && sTotalSectorsOnesize > border50to100 && sTotalSectors <= border50to100))
                            {
                                // The dialog is given the full-size result dSectors and the
                                // half-size result sTotalSectorsOnesize.
                                SizeMessage sizeMessage = new SizeMessage((long)dSectors, (long)sTotalSectorsOnesize);
                                sizeMessage.StartPosition = FormStartPosition.CenterScreen;
                                if (isReadOnlyMode)
                                {
                                    answer = sizeMessage.ShowDialog();
                                }
                                // Cancel aborts only when the source itself is above the first
                                // border. For smaller sources, Cancel just keeps answer from being
                                // OK, which skips the shrink step below.
                                if (answer == DialogResult.Cancel && sSectors > border25to100)
                                {
                                    if (isReadOnlyMode)
                                    {
                                        destinationSizeLabel.Text = @"";
                                    }
                                    parseError = true;
                                }
                            }

                            if (!parseError)
                            {
                                // The source must sit at least 256 sectors below a border for that
                                // tier. Tiers are tried from smallest to largest, and the third
                                // applies only to UHD.
                                if (sSectors <= (border25to100 - 256))
                                {
                                    // Shrinks only when the full-size result passes the border
                                    // minus 16, the baseline fits under the border, and answer is
                                    // still OK.
                                    if ((dSectors > (border25to100 - 16)) && (sTotalSectors <= border25to100) && (answer == DialogResult.OK))
                                    {
                                        // The excess over border minus 16 is split, one sixteenth
                                        // taken from the rear size and fifteen sixteenths from the
                                        // front. Example: dSectors 23914 against 23850 gives 64,
                                        // so sector_rear drops by 4 and sector by 60.
                                        uint sectorDivider = (uint)(dSectors - (border25to100 - 16));
                                        sector_rear = sector_rear - (sectorDivider / 16);
                                        sector = sector - ((sectorDivider * 15) / 16);
                                        JobErrorCode = bdUDFImage.setProtectionParameters(gaps, sector, sector_rear, 4, 1, 128, 4, dummyFiles, 1, true);
                                        if (JobErrorCode != ErrorCode.ERR_OK)
                                        {
                                            Console.WriteLine(@"Error code:{0}", JobErrorCode);
                                            if (isReadOnlyMode)
                                            {
                                                destinationSizeLabel.Text = @"";
                                                MessageBox.Show(LanguageString.Message_Failed_to_set + @", " + LanguageString.Message_Error_code + @" : " + JobErrorCode, LanguageString.MessageBoxTitle_Error);
                                            }
                                            parseError = true;
                                            return;
                                        }
                                        // dSectors is refreshed so the log and the final size
                                        // reflect the reduced parameters.
                                        dSectors = bdUDFImage.getCurrTotalLength() / 512;
                                    }
                                    Console.WriteLine(@"dSectors:{0}, removeDummy_rear:True", dSectors);
                                }
                                else if (sSectors <= border50to100 - 256)
                                {
                                    // Same shrink rule as the first tier, measured against
                                    // border50to100.
                                    if ((dSectors > (border50to100 - 16)) && (sTotalSectors <= border50to100) && (answer == DialogResult.OK))
                                    {
                                        uint sectorDivider = (uint)(dSectors - (border50to100 - 16));
                                        sector_rear = sector_rear - (sectorDivider / 16);
                                        sector = sector - ((sectorDivider * 15) / 16);
                                        JobErrorCode = bdUDFImage.setProtectionParameters(gaps, sector, sector_rear, 4, 1, 128, 4, dummyFiles, 1, true);
                                        if (JobErrorCode != ErrorCode.ERR_OK)
                                        {
                                            Console.WriteLine(@"Error code:{0}", JobErrorCode);
                                            if (isReadOnlyMode)
                                            {
                                                destinationSizeLabel.Text = @"";
                                                MessageBox.Show(LanguageString.Message_Failed_to_set + @", " + LanguageString.Message_Error_code + @" : " + JobErrorCode, LanguageString.MessageBoxTitle_Error);
                                            }
                                            parseError = true;
                                            return;
                                        }
                                        dSectors = bdUDFImage.getCurrTotalLength() / 512;
                                    }
                                    Console.WriteLine(@"dSectors:{0}, removeDummy_rear:True", dSectors);
                                }
                                else if(bdUDFImage.isUHD_BD() && sSectors <= (border100to128 - 256))
                                {
                                    // Same shrink rule again, against border100to128, for UHD
                                    // sources only.
                                    if ((dSectors > (border100to128 - 16)) && (sTotalSectors <= border100to128) && (answer == DialogResult.OK))
                                    {
                                        uint sectorDivider = (uint)(dSectors - (border100to128 - 16));
                                        sector_rear = sector_rear - (sectorDivider / 16);
                                        sector = sector - ((sectorDivider * 15) / 16);
                                        JobErrorCode = bdUDFImage.setProtectionParameters(gaps, sector, sector_rear, 4, 1, 128, 4, dummyFiles, 1, true);
                                        if (JobErrorCode != ErrorCode.ERR_OK)
                                        {
                                            Console.WriteLine(@"Error code:{0}", JobErrorCode);
                                            if (isReadOnlyMode)
                                            {
                                                destinationSizeLabel.Text = @"";
                                                MessageBox.Show(LanguageString.Message_Failed_to_set + @", " + LanguageString.Message_Error_code + @" : " + JobErrorCode, LanguageString.MessageBoxTitle_Error);
                                            }
                                            parseError = true;
                                            return;
                                        }
                                        dSectors = bdUDFImage.getCurrTotalLength() / 512;
                                    }
                                    Console.WriteLine(@"dSectors:{0}", dSectors);
                                }
                                else
                                {
                                    // The source is too close to or beyond every tier that applies
                                    // to it, so parsing fails without an error dialog.
                                    if (isReadOnlyMode)
                                    {
                                        destinationSizeLabel.Text = @"";
                                    }
                                    parseError = true;
                                }
                                if (!parseError)
                                {
                                    // The output size in bytes is taken from the library length
                                    // multiplied by 2048, and only after every check has passed.
                                    destinationIso.size = ((long)bdUDFImage.getCurrTotalLength()) * 2048;
                                }
                            }
                        }
                    }
                    else
                    {
                        // Reached when the BD mount returned an error.
                        Console.WriteLine(@"UDF not found.  {0}", bdUDFImage.getUDFVersion());
                        if (JobErrorCode != ErrorCode.ERR_OK)
                        {
                            Console.WriteLine(@"{0}", JobErrorCode);
                        }
                        parseError = true;
                        UDF_BD_DVD_output_log(false, true, false, false, false);
                        if (isReadOnlyMode)
                        {
                            destinationSizeLabel.Text = @"";
                            MessageBox.Show(LanguageString.Message_format_1, LanguageString.MessageBoxTitle_Error);
                            return;
                        }
                    }
                }
                else
                {
                    // The BD notice was dismissed without OK, which is treated as a silent cancel.
                    if (isReadOnlyMode)
                    {
                        destinationSizeLabel.Text = @"";
                    }
                    parseError = true;
                    return;
                }
            }
            else
            {
                // detectSIsoFormat returns -1 when no known identifier was found. Any other format
                // outside the two handled groups is reported as an unsupported disc instead.
                if (sourceIso.format == -1)
                {
                    Console.WriteLine(@"Unsupported ISO");
                    if (isReadOnlyMode)
                    {
                        MessageBox.Show(LanguageString.Message_format_1, LanguageString.MessageBoxTitle_Error);
                    }
                    parseError = true;
                    return;
                }
                Console.WriteLine(@"Unsupported Disc");
                if (isReadOnlyMode)
                {
                    MessageBox.Show(LanguageString.Message_format_not_support, LanguageString.MessageBoxTitle_Error);
                }
                parseError = true;
            }
        }

        /// <summary>
        /// Reads descriptor blocks through Read_Stream into the shared buffer and compares a
        /// 5-character identifier from each block. BEA01 leads to the UDF, DVD and BD checks, and
        /// CD001 leads to the CD-ROM and combo checks. Returns an ISOType.Format value as int, or
        /// -1 when neither matches.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private int detectSIsoFormat(Stream sIsoStream)
        {
            string sLabelName;

            // Byte 0x8000 is where ISO 9660 and ECMA-167 volume descriptors begin on a
            // 2048-byte-sector image.
            sIsoStream.Position = 0x8000;
            Read_Stream(sIsoStream, buffer, 0, buffer.Length);
            sLabelName = getString(1, buffer, 5);

            //BD-Data
            if (sLabelName == @"BEA01")
            {
                // A second identifier at this fixed offset separates BD layouts (BOOT2), DVD
                // (another BEA01) and generic UDF.
                sIsoStream.Position = 0x9000;
                Read_Stream(sIsoStream, buffer, 0, buffer.Length);
                sLabelName = getString(1, buffer, 5);

                //UDF ECC
                if (sLabelName == @"BOOT2")
                {
                    sIsoStream.Position = 0x9800;
                    Read_Stream(sIsoStream, buffer, 0, buffer.Length);
                    sLabelName = getString(1, buffer, 5);

                    // For BOOT2 images, a CD001 identifier at 0x9800 selects BD_v25; otherwise
                    // BD_v12 is returned.
                    if (sLabelName == @"CD001")
                    {
                        return (int)ISOType.Format.BD_v25;
                    }
                    return (int)ISOType.Format.BD_v12;
                }

                //DVD-Video
                if (sLabelName == @"BEA01")
                {
                    return (int)ISOType.Format.DVD;
                }
                return (int)ISOType.Format.UDF;
            }

            //CD-ROM format
            if (sLabelName == @"CD001")
            {
                //UDF bridge format
                Read_Stream(sIsoStream, buffer, 0, buffer.Length);
                sLabelName = getString(1, buffer, 5);
                if (sLabelName == @"CD001")
                {
                    Read_Stream(sIsoStream, buffer, 0, buffer.Length);
                    sLabelName = getString(1, buffer, 5);
                    if (sLabelName == @"CD001")
                    {
                        return (int)ISOType.Format.BD_ComboCD;
                    }
                }
                return (int)ISOType.Format.CDROM;
            }
            return -1;
        }

        /// <summary>
        /// Builds the destination image from the source with the DVD image set up by parse, then
        /// verifies it against the source. Returns create's error when create fails and verify's
        /// result otherwise. The log call at the end records which stage failed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private ErrorCode convert(Stream sIsoStream, Stream dIsoStream)
        {
            // The timer fires debugShowProgressDVD every 500 ms until it is stopped after verify,
            // and currStage tells that handler which stage is running.
            System.Timers.Timer progressTimer = new System.Timers.Timer(500);
            progressTimer.AutoReset = true;

            progressTimer.Elapsed += new System.Timers.ElapsedEventHandler(debugShowProgressDVD);
            progressTimer.Start();
            currStage = 1;
            bool createError = false;
            bool verifyError = false;


            ErrorCode ret;
            // Both lists are cleared, then replaced with the library's lists after each stage.
            // After a successful create they describe the verify pass, not the create pass.
            JobBadFiles.Clear();
            JobReadErrorFiles.Clear();
            ret = dvdUDFImage.create(sIsoStream, dIsoStream, true, true, bwConvert, false);
            Console.WriteLine(@"returned create:{0}", ret);
            JobBadFiles = dvdUDFImage.getBadFileList();
            for (int i = 0; i < JobBadFiles.Count; i++)
            {
                Console.WriteLine(@"Create BadFile No.{0} : {1}", i + 1, JobBadFiles[i]);
            }
            JobReadErrorFiles = dvdUDFImage.getReadErrorFileList();
            for (int i = 0; i < JobReadErrorFiles.Count; i++)
            {
                Console.WriteLine(@"Slow Response File No.{0} : {1}", i + 1, JobReadErrorFiles[i]);
            }
            if (ret == ErrorCode.ERR_OK)
            {
                currStage = 2;
                // Verify runs only when create returned ERR_OK.
                ret = dvdUDFImage.verify(sIsoStream, dIsoStream, false, bwConvert);
                Console.WriteLine(@"returned verify:{0}", ret);
                JobBadFiles = dvdUDFImage.getBadFileList();
                for (int i = 0; i < JobBadFiles.Count; i++)
                {
                    Console.WriteLine(@"Verify BadFile No.{0} : {1}", i + 1, JobBadFiles[i]);
                }
                JobReadErrorFiles = dvdUDFImage.getReadErrorFileList();
                for (int i = 0; i < JobReadErrorFiles.Count; i++)
                {
                    Console.WriteLine(@"Slow Response File No.{0} : {1}", i + 1, JobReadErrorFiles[i]);
                }
                if (ret != ErrorCode.ERR_OK)
                {
                    Console.WriteLine(@"DVD VERIFY ERROR.");
                    verifyError = true;
                }
            }
            else
            {
                Console.WriteLine(@"DVD CREATE ERROR.");
                createError = true;
            }
            // The timer is stopped before logging and before currStage is set to 3, so no progress
            // tick follows the final stage value.
            progressTimer.Stop();
            UDF_BD_DVD_output_log(true, false, false, createError, verifyError);
            currStage = 3;
            return ret;
        }

        /// <summary>
        /// Reads count bytes into buffer at offset from the current source position with up to five
        /// attempts. An attempt succeeds when Position has advanced by exactly count, since Read's
        /// return value is not used. Returns true on success or when a failing read lies in the
        /// tail of the source, and false otherwise. On false it cancels bwConvert and shows a
        /// dialog, except after short reads of a BD_ComboCD source.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool Read_Stream(Stream sIsoStream, [In,Out] byte[] buffer, int offset, int count)
        {
            bool success = false;
            int nBytesRead = -1;
            // The start position is kept so each retry can rewind to it and so the tail test has a
            // fixed point to check.
            long basicPosition = sIsoStream.Position;
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    sIsoStream.Read(buffer, offset, count);
                }
                catch (Exception exc)
                {
                    Console.WriteLine(@"Old data read Error:{0}", exc.Message);
                    //skip the tail if it cannot be read.
                    if ((sourceIso.format != (int)ISOType.Format.BD_ComboCD) && (sourceIso.size > 0) && basicPosition >= (sourceIso.size * 0.95))
                    {
                        Console.WriteLine(@"StreamPosition:{0}, ISO Size:{1}, Count:{2}", basicPosition, sourceIso.size, count);
                        // The whole buffer is zeroed, not only the requested range, and success is
                        // returned, so callers receive zeros for the unreadable tail.
                        Array.Clear(buffer, 0, buffer.Length);
                        return true;
                    }

                    // bwConvert is cancelled before the modal dialog is shown.
                    bwConvert.CancelAsync();
                    MessageBox.Show(@"Source file read Error (Last read position) :" + exc.Message, LanguageString.MessageBoxTitle_Error);
                    return false;
                }
                // Bytes read is measured from the change in Position, which assumes the stream
                // advances Position by what it returned.
                nBytesRead = (int)(sIsoStream.Position - basicPosition);

                //Success
                if (nBytesRead == count)
                {
                    success = true;
                    break;
                }
                Console.WriteLine(@"StreamPosition:{0} - {1} or count_error :{2} + {3}", sIsoStream.Position, basicPosition, offset, count);

                //skip the tail if it cannot be read.
                if ((sourceIso.format != (int)ISOType.Format.BD_ComboCD) && (sourceIso.size > 0) && basicPosition >= (sourceIso.size * 0.95))
                {
                    Console.WriteLine(@"StreamPosition:{0}, ISO Size:{1}, Count:{2}", basicPosition, sourceIso.size, count);
                    Array.Clear(buffer, 0, buffer.Length);
                    return true;
                }

                // Thread.Sleep blocks the calling thread for ReadDisc_TimeOutCount milliseconds
                // before the position is rewound and the read is tried again.
                System.Threading.Thread.Sleep(ReadDisc_TimeOutCount);
                sIsoStream.Position = basicPosition;
                Console.WriteLine(@"Try again {0}...", i + 1);
            }

            // After five short reads a BD_ComboCD source returns false without cancelling or
            // showing a dialog.
            if (!success && sourceIso.format != (int)ISOType.Format.BD_ComboCD)
            {
                Console.WriteLine(@"Read Error");
                bwConvert.CancelAsync();
                MessageBox.Show(@"Cannot read a source file. ( It seems that the disc is lost.)",LanguageString.MessageBoxTitle_Error);
            }
            return success;
        }

        /// <summary>
        /// Uses the same retry loop as Read_Stream, for the destination stream: up to five
        /// attempts, success when Position advances by exactly count, with a pause and rewind
        /// between tries. There is no tail rule, and any exception cancels bwConvert, shows a
        /// dialog and returns false at once.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool Read_DStream(Stream dIsoStream, [In, Out] byte[] buffer, int offset, int count)
        {
            bool success = false;
            int nBytesRead = -1;
            long basicPosition = dIsoStream.Position;
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    dIsoStream.Read(buffer, offset, count);
                }
                catch (Exception exc)
                {
                    bwConvert.CancelAsync();
                    Console.WriteLine(@"Destination isoe open Error: :{0}", exc.Message);
                    MessageBox.Show(@"Destination file open Error :" + exc.Message, LanguageString.MessageBoxTitle_Error);
                    return false;
                }
                // As in Read_Stream, the byte count comes from the movement of Position and not
                // from Read's return value.
                nBytesRead = (int)(dIsoStream.Position - basicPosition);

                //Success
                if (nBytesRead == count)
                {
                    success = true;
                    break;
                }
                Console.WriteLine(@"StreamPosition:{0} - {1}", dIsoStream.Position, basicPosition);

                System.Threading.Thread.Sleep(ReadDisc_TimeOutCount);
                dIsoStream.Position = basicPosition;
                Console.WriteLine(@"Try again {0}...", i + 1);
            }

            // Whether the final error dialog is shown depends on the source format, not the
            // destination, so for BD_ComboCD sources a failed destination read returns false
            // silently.
            if (!success && sourceIso.format != (int)ISOType.Format.BD_ComboCD)
            {
                bwConvert.CancelAsync();
                Console.WriteLine(@"Write Error");
                MessageBox.Show(@"Cannot write on a destination file. (There may be insufficient disk space.)", LanguageString.MessageBoxTitle_Error);
            }
            return success;
        }
    }
}
