/*
 * Lets the user pick a source disc in an optical drive and a destination file, then reads the disc
 * and sizes the result before conversion can start. browseSourceFromDisc resets the shared
 * sourceIso, destinationIso and file-list state and checks that the chosen folder is the root of a
 * ready optical drive. It then opens the raw device, asks the drive for a read speed and checks
 * the disc for an existing mark before handing the stream to parse. Once parsing succeeds, the
 * destination controls are enabled, and browseDestination uses the same sourceIso, destinationIso
 * and bdUDFImage state to suggest a name and filter. The go button is enabled only when both
 * sIsoPos and dIsoPos are set, so the source must be chosen before the destination; abort stops a
 * running background conversion.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using System.Resources;
using FileSystem;
using Microsoft.Win32.SafeHandles;
using System.Management;
using DiskLib;
using Ionic.Zip;

namespace DVD_Protection
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Suggests an output name and filter from the current source, shows a save dialog, and on
        /// OK stores the chosen path in dIsoPos with its extension set from the source format and
        /// the OCP checkbox.
        /// </summary>
        private void browseDestination()
        {
            // Create an instance of the save file dialog box.
            SaveFileDialog saveFileDialog1 = new SaveFileDialog();
            
            // A loaded file list takes precedence: its first entry's name, without extension, is
            // the suggestion; otherwise the name comes from sIsoPos.
            if (FilePath.Count >= 1)
            {
                saveFileDialog1.FileName = Path.GetFileNameWithoutExtension(FilePath[0]);

                // For UHD Blu-ray sources the suffix follows the destination size in whole MiB:
                // 50,000,000,000 bytes / 1048576 = 47683, which is not above 47732, so "_66G" is
                // added.
                if (sourceIso.format == (int)ISOType.Format.BD_ComboCD && bdUDFImage.isUHD_BD())
                {
                    if (destinationIso.size/1048576L > 47732L)
                    {
                        saveFileDialog1.FileName += "_100G";
                    }
                    else
                    {
                        saveFileDialog1.FileName += "_66G";
                    }
                }
            }
            else
            {
                // A drive source suggests its volume label, with the size suffix written in
                // parentheses rather than after an underscore.
                if (new DriveInfo(sIsoPos).DriveType == DriveType.CDRom)
                {
                    saveFileDialog1.FileName = new DriveInfo(sIsoPos).VolumeLabel;

                    if (sourceIso.format == (int)ISOType.Format.BD_ComboCD && bdUDFImage.isUHD_BD())
                    {
                        if (destinationIso.size / 1048576L > 47732L)
                        {
                            saveFileDialog1.FileName += " (100G)";
                        }
                        else
                        {
                            saveFileDialog1.FileName += " (66G)";
                        }
                    }
                }
                else if (sIsoPos != null)
                {
                    // A source image file suggests its own name without extension, with the same
                    // underscore suffix rule as the file-list case.
                    saveFileDialog1.FileName = Path.GetFileNameWithoutExtension(sIsoPos);

                    if (sourceIso.format == (int)ISOType.Format.BD_ComboCD && bdUDFImage.isUHD_BD())
                    {
                        if (destinationIso.size / 1048576L > 47732L)
                        {
                            saveFileDialog1.FileName += "_100G";
                        }
                        else
                        {
                            saveFileDialog1.FileName += "_66G";
                        }
                    }
                }
                else
                {
                    saveFileDialog1.FileName = "";
                }
            }

            // The last confirmed destination folder is remembered in settings; an empty setting
            // falls back to the user's documents folder.
            if (Properties.Settings.Default.DestinationIniDir == "")
            {
                saveFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            }
            else
            {
                saveFileDialog1.InitialDirectory = Properties.Settings.Default.DestinationIniDir;
            }
            saveFileDialog1.Filter =
                "DVD Image|*.iso|All Files (*.*)|*.*";
            // The filter assignments override each other in order, so a BD combo source shows the
            // BD filter even when the OCP box is checked.
            if (OCP_CheckBox.Checked)
            {
                saveFileDialog1.Filter =
                    "OCP File|*.ocp|All Files (*.*)|*.*";
            }
            if (sourceIso.format == (int)ISOType.Format.BD_ComboCD)
            {
                saveFileDialog1.Filter =
                    "BD File|*.iso|BD ALL File|*.zip|All Files (*.*)|*.*";
            }
            
            // Index 1 selects the first entry of whichever filter was assigned last.
            saveFileDialog1.FilterIndex = 1;
            saveFileDialog1.RestoreDirectory = true;

            if (saveFileDialog1.ShowDialog() == DialogResult.OK)
            {
                // The folder is saved before the extension is rewritten, which does not change the
                // directory part.
                Properties.Settings.Default.DestinationIniDir = Path.GetDirectoryName(saveFileDialog1.FileName);
                Properties.Settings.Default.Save();

                // The extension passed to ReplaceAllExtention depends only on the source format
                // and the OCP box, so the filter entry the user picked does not decide it.
                if (sourceIso.format == (int)ISOType.Format.BD_ComboCD)
                {
                    saveFileDialog1.FileName = ReplaceAllExtention(saveFileDialog1.FileName, ".iso");
                }
                else
                {
                    if (OCP_CheckBox.Checked)
                    {
                        saveFileDialog1.FileName = ReplaceAllExtention(saveFileDialog1.FileName, ".ocp");
                    }
                    else
                    {
                        saveFileDialog1.FileName = ReplaceAllExtention(saveFileDialog1.FileName, ".iso");
                    }
                }

                dIsoPos = saveFileDialog1.FileName;
                // Takes the text after the last directory separator as the display name. A path
                // without one shows whole.
                String[] tempDPos = dIsoPos.Split(Path.DirectorySeparatorChar);
                String tempDFileName = tempDPos[tempDPos.Length - 1];
                destinationLabel.Text = tempDFileName;

                progressLabel.Text = "Ready!";

                // A successful source selection sets dIsoPos to null, so a new destination must be
                // picked before the go button is enabled again.
                if (sIsoPos != null && dIsoPos != null)
                {
                    goBtn.Enabled = true;
                }
            }
        }

        /// <summary>
        /// Lets the user select an optical drive, validates it, and reads the disc so that the
        /// source and destination sizes, the layer highlights and the progress range are ready for
        /// conversion.
        /// </summary>
        private void browseSourceFromDisc()
        {
            try
            {
                // Cleared before each parse; parsing may set it, and the dual-layer prompt below
                // reads it.
                parseRebuildUseDL = false;
                FolderBrowserDialog folderDialog = new FolderBrowserDialog();
                folderDialog.RootFolder = Environment.SpecialFolder.MyComputer;

                // Preselects the first optical drive, in the order Environment.GetLogicalDrives
                // returns them, so the dialog opens on it.
                foreach (string drive in Environment.GetLogicalDrives())
                {
                    if ((new DriveInfo(drive)).DriveType == DriveType.CDRom)
                    {
                        folderDialog.SelectedPath = drive;
                        break;
                    }
                }
                // Show the FolderBrowserDialog.
                if (folderDialog.ShowDialog() == DialogResult.OK)
                {
                    init_BadSector();
                    
                    // The previous selection is thrown away: the file list is cleared, both
                    // ISOType objects are replaced, and the destination controls stay disabled
                    // until a parse succeeds.
                    FilePath.Clear();
                    sourceIso = null; destinationIso = null;
                    sourceIso = new ISOType();
                    destinationIso = new ISOType();
                    browseDestinationBtn.Enabled = false;
                    browseDestinationToolStripMenuItem.Enabled = false;
                    sIsoPos = folderDialog.SelectedPath;
                    // Strips the trailing backslash so the device path below becomes "\\.\X:" and
                    // the selection compares with the drive's name, which is the root.
                    if (sIsoPos.EndsWith("\\")) sIsoPos = sIsoPos.Remove(sIsoPos.Length - 1);

                    // Three checks reject the choice with the same message and reset the source
                    // labels: the path is not on an optical drive, it is a folder below the root
                    // (for example "D:\Video" does not equal "D:"), or the drive holds no readable
                    // disc.
                    if (new DriveInfo(sIsoPos).DriveType != DriveType.CDRom)
                    {
                        
                        MessageBox.Show(
                            LanguageString.Message_select_correct_path,
                            (LanguageString.MessageBoxTitle_Error));

                        sourceLabel.Text = LanguageString.Source_Disc + resourceManager.GetString("lbNotChoose");
                        sourceSizeLabel.Text = "";
                    }
                    else if (new DriveInfo(sIsoPos).Name.TrimEnd('\\') != sIsoPos)
                    {
                        
                        MessageBox.Show(
                            LanguageString.Message_select_correct_path,
                            (LanguageString.MessageBoxTitle_Error));

                        sourceLabel.Text = LanguageString.Source_Disc + resourceManager.GetString("lbNotChoose");
                        sourceSizeLabel.Text = "";
                    }
                    else if (new DriveInfo(sIsoPos).IsReady == false)
                    {
                        
                        MessageBox.Show(
                            LanguageString.Message_select_correct_path,
                            (LanguageString.MessageBoxTitle_Error));

                        sourceLabel.Text = LanguageString.Source_Disc + resourceManager.GetString("lbNotChoose");
                        sourceSizeLabel.Text = "";
                    }
                    else
                    {
                        // Clears the layer highlights left by an earlier source; they are set
                        // again only after a successful parse.
                        label7.BackColor = SystemColors.Control;
                        label8.BackColor = SystemColors.Control;
                        label11.BackColor = SystemColors.Control;
                        label12.BackColor = SystemColors.Control;

                        SafeFileHandle hDevice = DeviceIO.CreateFile("\\\\.\\" + sIsoPos, DeviceIO.GENERIC_READ, DeviceIO.FILE_SHARE_READ, IntPtr.Zero, DeviceIO.OPEN_EXISTING, 128u, IntPtr.Zero);
                        /* Set CD-ROM's Speed Fast */
                        DeviceControl._CDROM_SET_SPEED SpeedRequest = new DeviceControl._CDROM_SET_SPEED();

                        SpeedRequest.RequestType = DeviceControl._CDROM_SPEED_REQUEST.CdromSetSpeed;
                        SpeedRequest.ReadSpeed = 0xFFFF;
                        uint bytesReturned = 8;
                        unsafe
                        {
                            // The result of the speed request is not checked, so reading goes on
                            // whether or not the drive accepted it.
                            DeviceControl.DeviceIoControl(hDevice, DeviceControl.IOCTL_CDROM_SET_SPEED, &SpeedRequest, (uint)sizeof(DeviceControl._CDROM_SET_SPEED),
                             null, 0, &bytesReturned, null);
                        }

                        // The stream reads through the raw device handle; checkMark and parse both
                        // read from this one stream.
                        Stream sIso_isoReader = new FileStream(hDevice, FileAccess.Read);
                        // A disc that already carries the mark is reported and not parsed, and the
                        // destination controls stay disabled.
                        if (checkMark(sIso_isoReader))
                        {
                            Console.WriteLine(new DriveInfo(sIsoPos).VolumeLabel + " are imagined to DVDProtector 1.2 format");
                            MessageBox.Show(new DriveInfo(sIsoPos).VolumeLabel + LanguageString.Message_already_converted,
                                (LanguageString.MessageBoxTitle_Error));
                            sIso_isoReader.Close();
                            hDevice.Close();
                        }
                        else
                        {
                            sourceLabel.Text = new DriveInfo(sIsoPos).VolumeLabel;

                            // The destination depends on the source, so an earlier choice is
                            // cleared and must be picked again.
                            dIsoPos = null;
                            destinationLabel.Text = LanguageString.Destination_Image + resourceManager.GetString("lbNotChoose");
                            goBtn.Enabled = false;

                            sourceIso.size = new DriveInfo(sIsoPos).TotalSize;
                            // Sizes are shown in whole MiB by integer division; a
                            // 4,700,000,000-byte disc shows as 4482 MB.
                            sourceSizeLabel.Text = (sourceIso.size / 1048576L).ToString() + " MB";
                            progressLabel.Text = "Ready For Convert ! ";

                            try
                            {
                                // New UDF objects are created for each disc so that nothing from
                                // an earlier source is carried into this parse.
                                bdUDFImage = new UDF_BD();
                                dvdUDFImage = new UDF_DVD();

                                Console.WriteLine("\nsource parse...");
                                this.parse(sIso_isoReader);
                                // When parsing asks for a rebuild and the rebuild path returns
                                // true, the stream and handle are closed and the method returns.
                                if (parseErrorToRebuild)
                                {
                                    parseErrorToRebuild = false;
                                    if (this.mountBuildButton_Click()) { sIso_isoReader.Close(); hDevice.Close(); return; }
                                }
                            }
                            catch (Exception exc)
                            {
                                // Any exception from parsing or the rebuild path marks the parse
                                // as failed; the stream and handle stay open here and are closed
                                // after the checks below.
                                Console.WriteLine("parse error: " + exc.Message);
                                MessageBox.Show(
                                    LanguageString.Message_format_not_support,
                                    LanguageString.MessageBoxTitle_Error);
                                destinationSizeLabel.Text = "";
                                parseError = true;
                            }

                            if (parseError == false)
                            {
                                // The returned value is a single-layer limit in MiB; the source is
                                // highlighted on label7 or label8, and the destination on label11
                                // or label12, depending on which side of it they fall.
                                int singleLayerLimitMB = changeDiscTypeLabel(true);

                                if (sourceIso.size / 1048576L <= singleLayerLimitMB)
                                {
                                    label7.BackColor = Color.Violet;
                                }
                                else
                                {
                                    label8.BackColor = Color.Violet;
                                }


                                destinationSizeLabel.Text = (destinationIso.size / 1048576L).ToString() + " MB";
                                browseDestinationBtn.Enabled = true;
                                browseDestinationToolStripMenuItem.Enabled = true;

                                if (destinationIso.size / 1048576L <= singleLayerLimitMB)
                                {
                                    label11.BackColor = Color.Violet;
                                }
                                else
                                {
                                    label12.BackColor = Color.Violet;

                                    DialogResult dr = DialogResult.Yes;
                                    // A BD source that fits on a single layer, with no dual-layer
                                    // rebuild requested, asks before the destination goes to dual
                                    // layer; any other BD source proceeds without asking; non-BD
                                    // sources always ask.
                                    if (sourceIso.format == (int)ISOType.Format.BD_ComboCD)
                                    {
                                        if (!parseRebuildUseDL && sourceIso.size / 1048576L < singleLayerLimitMB)
                                        {
                                            dr = MessageBox.Show(
                                                LanguageString.Message_Alert_useDL,
                                                LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                                        }
                                        else
                                        {
                                            dr = DialogResult.Yes;
                                        }
                                    }
                                    else
                                    {
                                        dr = MessageBox.Show(
                                        LanguageString.Message_DL_volume,
                                        LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                                    }

                                    if (dr == DialogResult.No)
                                    {
                                        // Answering No runs buttonEnableFinish while keeping the
                                        // parsed state.
                                        buttonEnableFinish();
                                    }
                                }

                                // The progress range counts thousands of bytes and includes the
                                // extra header sectors: a 4,700,000,000-byte destination plus 10
                                // sectors of 2048 bytes gives (4,700,000,000 + 20,480) / 1000 =
                                // 4,700,020.
                                progressBar.Maximum = (int)((destinationIso.size + additionDirVCPHeader * sectorSize) / 1000);
                                progressBar.Minimum = 0;
                                progressBar.Value = 0;
                            }
                            else
                            {
                                // A failed parse leaves the source shown as not chosen, and the
                                // destination controls stay disabled.
                                sourceLabel.Text = LanguageString.Source_Disc + resourceManager.GetString("lbNotChoose");
                                sourceSizeLabel.Text = "";
                            }
                            // Closes the stream before the handle it wraps. The earlier-marked
                            // branch closes them itself.
                            sIso_isoReader.Close();
                            sIso_isoReader.Dispose();
                            hDevice.Close();
                            hDevice.Dispose();
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Errors outside the parse, such as those from the dialog or from opening the
                // device, are shown with their own message, and the form is reset through
                // buttonEnableFinish.
                MessageBox.Show(exc.Message, LanguageString.MessageBoxTitle_Error);
                parseError = true;
                buttonEnableFinish();
            }
        }

        /*
         * 中斷處理呼叫         
         */
        void abort()
        {
            // Invoke runs the UI update on the form's thread and waits for it, so abort can be
            // called from the worker thread; cancellation is only requested, and the worker must
            // check for it to stop.
            this.Invoke(new InvokeUpdateState_abort(UIchange_abort_disableButton));
            if (this.bwConvert.WorkerSupportsCancellation == true) this.bwConvert.CancelAsync();
        }
    }
}
