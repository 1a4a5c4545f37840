/*
 * Handles the form's source-image workflow. The button-state helpers switch the controls between
 * the idle, dongle-check, running and finished states. browseSource, which can show a dialog, and
 * ParseSourceISO, which works from the path already in sIsoPos, open the ISO, refuse images that
 * checkMark flags, and call parse to fill sourceIso and destinationIso. Both then use the
 * per-format megabyte limit from changeDiscTypeLabel to highlight label7 or label8 for the source
 * and label11 or label12 for the destination, and to shape the output path. Monitor watches a
 * stream's Position and cancels bwConvert when that position stops advancing.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Drawing;
using System.Data;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Management;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using createDongle;
using FileSystem;
using E_ISO_FORMAT = DVD_Protection.ISOType.Format;

namespace DVD_Protection
{
    public partial class Form1 : System.Windows.Forms.Form
    {
        /// <summary>
        /// Puts the form into the state where only source browsing and disc browsing are usable. It
        /// resets both path labels and size labels and clears the three dongle flags, then
        /// refreshes the license text with false.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void buttonEnableOCP()
        {
            browseSourceBtn.Enabled = true;
            browseDiscBtn.Enabled = true;
            browseDestinationBtn.Enabled = false;
            sourceLabel.Text = "..." + resourceManager.GetString("sourceString");
            destinationLabel.Text = "..." + resourceManager.GetString("destinationString");
            sourceSizeLabel.Text = "";
            destinationSizeLabel.Text = "";
            exitToolStripMenuItem.Enabled = false;
            goBtn.Enabled = false;
            abortBtn.Enabled = false;
            browseSourceToolStripMenuItem.Enabled = true;
            browseDestinationToolStripMenuItem.Enabled = false;
            browseDiscToolStripMenuItem.Enabled = false;
            // The three dongle flags are reset before updateLicenseText runs, so the refresh
            // starts from a no-dongle state.
            useDongle = false;
            DongleExpired = false;
            DongleNotFound = false;

            updateLicenseText(false);
        }

        /// <summary>
        /// Locks every browse, Go, Abort and Exit control, resets the labels, and then runs the
        /// dongle check with false.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void buttonDisableOCP()
        {
            browseSourceBtn.Enabled = false;
            browseDiscBtn.Enabled = false;
            browseDestinationBtn.Enabled = false;
            sourceLabel.Text = "..." + resourceManager.GetString("sourceString");
            destinationLabel.Text = "..." + resourceManager.GetString("destinationString");
            sourceSizeLabel.Text = "";
            destinationSizeLabel.Text = "";
            exitToolStripMenuItem.Enabled = false;
            goBtn.Enabled = false;
            abortBtn.Enabled = false;
            browseSourceToolStripMenuItem.Enabled = false;
            browseDestinationToolStripMenuItem.Enabled = false;
            browseDiscToolStripMenuItem.Enabled = false;
            
            System.Console.WriteLine("CODE_103");

            chkDongle2(false);

            string dongle_name = createDongle.Dongle.DongleName;

            // The dongle name is read only after the first check. An empty name leads to a second
            // chkDongle2 call with true.
            if (dongle_name.Equals(""))
            {
                chkDongle2(true);
            }
        }

        /// <summary>
        /// Sets the controls for a running job. Abort is the only enabled action, and the OCP
        /// checkbox and the CPI options menu are also locked so options cannot change while the job
        /// runs.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void buttonEnableStart()
        {
            browseSourceBtn.Enabled = false;
            browseDiscBtn.Enabled = false;
            browseDestinationBtn.Enabled = false;
            exitToolStripMenuItem.Enabled = false;
            goBtn.Enabled = false;
            abortBtn.Enabled = true;
            browseSourceToolStripMenuItem.Enabled = false;
            browseDestinationToolStripMenuItem.Enabled = false;
            browseDiscToolStripMenuItem.Enabled = false;
            OCP_CheckBox.Enabled = false;
            cPIOptionsToolStripMenuItem.Enabled = false;
        }

        /// <summary>
        /// Returns to the idle state after a job or a refused source. Source and disc browsing come
        /// back on, while destination browsing and Go stay off until browseSource parses a new
        /// source. The labels are reset, and the OCP checkbox and CPI options menu are unlocked
        /// again.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void buttonEnableFinish()
        {
            browseSourceBtn.Enabled = true;
            browseDiscBtn.Enabled = true;
            browseDestinationBtn.Enabled = false;
            goBtn.Enabled = false;
            abortBtn.Enabled = false;            
            browseDiscToolStripMenuItem.Enabled = true;
            browseSourceToolStripMenuItem.Enabled = true;
            exitToolStripMenuItem.Enabled = true;
            browseDestinationToolStripMenuItem.Enabled = false;
            sourceLabel.Text = "..." + resourceManager.GetString("sourceString");
            destinationLabel.Text = "..." + resourceManager.GetString("destinationString");
            sourceSizeLabel.Text = "";
            destinationSizeLabel.Text = "";
            OCP_CheckBox.Enabled = true;
            cPIOptionsToolStripMenuItem.Enabled = true;
        }

        /// <summary>
        /// Prepares the bad-sector sizes and a random dummy-file count for the next image. It runs
        /// at the start of every parse, so each image gets new values.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void init_BadSector()
        {
            BDBadSectorSize = constBDBadSector;
            // The rear size is fixed at 0x1_0000, which is 65536, each time. The front size is
            // copied from constBDBadSector.
            BDBadSectorSize_Rear = 0x1_0000;
            var buffer = new byte[2];
            rand.NextBytes(buffer);
            // The parity of the previous count picks one of the two random bytes (0 to 255).
            // Halving that byte and adding constNumberOfDummyFile gives a count from
            // constNumberOfDummyFile up to constNumberOfDummyFile + 127. For example, a byte of
            // 200 gives constNumberOfDummyFile + 100.
            NumberOfDummyFile = buffer[NumberOfDummyFile % 2];
            NumberOfDummyFile = constNumberOfDummyFile + (NumberOfDummyFile / 2);
            System.Console.WriteLine("NumberOfDummyFile={0}", NumberOfDummyFile);
        }

        /// <summary>
        /// Returns the single-layer limit in MB that callers compare sizes against. When change is
        /// true, it also retitles the four size labels to suit the source format. The default of
        /// 4488 is returned for every format except F_PDVD, which uses 23866.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private int changeDiscTypeLabel(bool change)
        {
            int singleLayerLimitMB = 4488;
            try
            {
                if (sourceIso.format == (int)E_ISO_FORMAT.F_PDVD)
                {
                    singleLayerLimitMB = 23866;
                    int volume_size_25GB = 47732;
                    if (change == true)
                    {
                        // Sizes are converted to whole MB by integer division by 1048576. An
                        // F_PDVD source of up to 47732 MB gets SL titles and a larger one gets DL
                        // titles. For example, a 30000 MB image shows SL.
                        if ((sourceIso.size / 1048576) <= volume_size_25GB)
                        {
                            this.label7.Text = "SL DVD(D):";
                            this.label11.Text = "SL DVD(V):";
                            this.label8.Text = "SL BD(D):";
                            this.label12.Text = "SL BD(V):";
                        }
                        else
                        {
                            this.label7.Text = "DL DVD(D):";
                            this.label11.Text = "DL DVD(V):";
                            this.label8.Text = "DL BD(D):";
                            this.label12.Text = "DL BD(V):";
                        }
                    }
                }
                else if (sourceIso.format >= (int)E_ISO_FORMAT.F_CAPCOM && sourceIso.format <= (int)E_ISO_FORMAT.F_PS3)
                {
                    // Formats whose enum value lies from F_CAPCOM to F_PS3 only get BD titles;
                    // their limit stays at the default 4488.
                    if (change == true)
                    {
                        this.label7.Text = "SL BD(S):";
                        this.label11.Text = "SL BD(D):";
                        this.label8.Text = "DL BD(S):";
                        this.label12.Text = "DL BD(D):";
                    }
                }
            }
            catch (Exception changeDiscTypeLabel_exception)
            {
                // An exception is only logged. The limit reached so far is still returned, so the
                // caller carries on with either 4488 or 23866.
                System.Console.WriteLine("changeDiscTypeLabel_Error:{0}", changeDiscTypeLabel_exception.Message);
            }
            return singleLayerLimitMB;
        }

        // detect source ISO format
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ParseSourceISO()
        {
            // Parses the file at sIsoPos with no file dialog. On any failure it sets parseError;
            // on success it rewrites dIsoPos to an output name built from the source name and an
            // extension chosen below. Per-image state is reset first, so nothing from a previous
            // image carries over into this parse.
            init_BadSector();
            parseRebuildUseDL = false;
            ErrorFileName = "";
            isfromDisc = false;
            //Create the 2 ISOTypes.
            sourceIso = null;
            // Both ISOType objects are replaced before parse, so no size or format from the
            // previous image remains in them.
            destinationIso = null;
            sourceIso = new ISOType();
            destinationIso = new ISOType();

            //Check if the input is used to SourcePath
            Stream sourceStream = new MemoryStream();
            try
            {
                // If the open fails, the message is shown and parseError is set before returning.
                // In that case the labels and dIsoPos are left untouched.
                sourceStream = File.Open(sIsoPos, FileMode.Open, FileAccess.Read);
            }
            catch (Exception msg)
            {
                parseError = true;
                MessageBox.Show(msg.Message);
                return;
            }

            // The source file name is the last segment after the platform directory separator. It
            // becomes the base of the output name further down.
            string[] SourceISO_Name = sIsoPos.Split(Path.DirectorySeparatorChar);
            string iso_name = SourceISO_Name[SourceISO_Name.Length - 1];
            try
            {
                iso_name.Split('.');
            }
            catch
            {
                String test = "C:\\1\\1\\1.iso";
                test.Split('.');
            }

            // All four size labels go back to the default color, so at most one source label and
            // one destination label end up highlighted.
            label7.BackColor = SystemColors.Control;
            label8.BackColor = SystemColors.Control;
            label11.BackColor = SystemColors.Control;
            label12.BackColor = SystemColors.Control;

            // A zero-length file is reported only through ErrorFileName as no_source_buffer, with
            // no message box.
            if (sourceStream.Length > 0)
            {
                // When checkMark returns true, the image counts as already converted and is
                // refused.
                if (checkMark(sourceStream) == false)
                {
                    string auto_ext = ".iso";
                    FileInfo infoSourceISO = new FileInfo(sIsoPos);
                    // The source size is taken from the file length on disk before parse runs.
                    sourceIso.size = infoSourceISO.Length;
                    try
                    {
                        // New UDF image objects are created for each parse. bdUDFImage is queried
                        // below to decide the UHD extension.
                        bdUDFImage = new FileSystem.UDF_BD();
                        dvdUDFImage = new FileSystem.UDF_DVD();

                        System.Console.WriteLine("ISO_info:");
                        parse(sourceStream);

                        string DestISO_name = Path.GetFileName(dIsoPos);

                        // The output extension defaults to .iso, becomes .ocp when the OCP box is
                        // ticked, and is overridden below for F_PDVD.
                        if (OCP_CheckBox.Checked == true)
                        { auto_ext = ".ocp"; }

                        if (sourceIso.format == (int)E_ISO_FORMAT.F_PDVD)
                        {
                            // An F_PDVD image that bdUDFImage reports as UHD gets .vcbd when the
                            // destination exceeds 47732 MB, and .vc32g otherwise. A non-UHD F_PDVD
                            // image gets .vc770.
                            if (bdUDFImage.isUHD_BD())
                            {
                                int volume_size_25GB = 47732;
                                if((destinationIso.size / 1048576) > volume_size_25GB)
                                { 
                                    auto_ext = ".vcbd";
                                }
                                else
                                {
                                    auto_ext = ".vc32g";
                                }
                            }
                            else
                            {
                                auto_ext = ".vc770";
                            }
                        }

                        // The .dvd.iso pattern is replaced before .iso, so movie.dvd.iso with .ocp
                        // becomes movie.ocp rather than movie.dvd.ocp. The new name then replaces
                        // the file-name text inside dIsoPos.
                        iso_name = iso_name.Replace(".dvd.iso", auto_ext);
                        iso_name = iso_name.Replace(".iso", auto_ext);
                        dIsoPos = dIsoPos.Replace(DestISO_name, iso_name);
                    }
                    catch
                    {
                        // Any exception from parse or from the renaming marks the source invalid
                        // without showing a message.
                        System.Console.WriteLine("SourceISO_Invalid");
                        parseError = true; //set the parseError flag;
                    }

                    if (!parseError)
                    {
                        // False means the limit is fetched without retitling the labels.
                        // ReportProgress then passes the mount_build state to bwConvert's progress
                        // handler.
                        int singleLayerLimitMB = changeDiscTypeLabel(false);
                        bwConvert.ReportProgress(0, "mount_build");

                        // The comparison uses whole MB. With the default 4488 limit, a 4700 MB
                        // source highlights label8 instead of label7.
                        if ((sourceIso.size / 1048576) <= singleLayerLimitMB)
                        {
                            label7.BackColor = Color.Violet;
                        }
                        else
                        {
                            label8.BackColor = Color.Violet;
                        }

                        //Change the label image and dIsoPos
                        if ((destinationIso.size / 1048576) <= singleLayerLimitMB)
                        {
                            label11.BackColor = Color.Violet;
                        }
                        else
                        {
                            label12.BackColor = Color.Violet;
                            // A destination over the limit gets a dl_ prefix and an .iso
                            // extension. Above 47732 MB a uhd_ prefix is added in front, giving a
                            // name like uhd_dl_movie.iso in the same folder.
                            dIsoPos = Path.GetDirectoryName(dIsoPos) + "\\dl_" + Path.GetFileNameWithoutExtension(dIsoPos) + ".iso";

                            int volume_size_25GB = 47732;
                            if ((destinationIso.size / 1048576) > volume_size_25GB)
                            {
                                dIsoPos = Path.GetDirectoryName(dIsoPos) + "\\uhd_" + Path.GetFileNameWithoutExtension(dIsoPos) + ".iso";
                            }

                            // Only a name that still ends in .dvd.iso has that suffix swapped for
                            // auto_ext; any other name keeps the .iso set just above.
                            dIsoPos = dIsoPos.Replace(".dvd.iso", auto_ext);
                            // The dual-layer warning is informational only. It is hidden when the
                            // skip-message menu item is checked, and it does not stop the run.
                            if (!SkipMessageToolStripMenuItem.Checked) { MessageBox.Show(LanguageString.Message_DL_volume, LanguageString.MessageBoxTitle_Warning); }
                        }
                    }
                }
                else
                {
                    //It was converted. 
                    if (!SkipMessageToolStripMenuItem.Checked)
                    {
                        System.Console.WriteLine(iso_name + " already converted");
                        MessageBox.Show(iso_name + " " + LanguageString.Message_already_converted, LanguageString.MessageBoxTitle_Error);
                    }
                    // An already converted image sets parseError even when its message is
                    // suppressed.
                    parseError = true; //set the parseError flag;
                }
            }
            else
            {
                ErrorFileName = "no_source_buffer";
                parseError = true; //set the parseError flag;
            }
            // The source stream is released once parsing and renaming have finished.
            sourceStream.Close();
            sourceStream.Dispose();
        }

        /// <summary>
        /// Watches the stream passed in as an object. Every ReadDisc_TimeOutCount milliseconds it
        /// compares Position with the last seen value, and it cancels bwConvert once the position
        /// has stayed the same for more than ReadDisc_SleepTime polls in a row.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void Monitor(Object DesStream)
        {
            int timeCount = 0;
            long lastposition = 0;
            // Reading Position throws if the stream is already disposed. That case cancels the
            // worker, records read_monitor and shows an error.
            try { lastposition = ((Stream)DesStream).Position; }
            catch (Exception ex)
            {
                bwConvert.CancelAsync();
                ErrorFileName = "read_monitor";
                System.Console.WriteLine("read_monitor:{0}", ex.Message);
                MessageBox.Show("Source Disc error(1)!", ex.Message.ToString());
                return;
            }

            do
            {
                try
                {
                    if (lastposition != ((Stream)DesStream).Position)
                    {
                        lastposition = ((Stream)DesStream).Position;
                        // Any movement resets the counter, so only consecutive stalled polls count
                        // toward the timeout.
                        timeCount = 0;
                    }
                    else
                    {
                        timeCount++;
                    }
                }
                catch (Exception ex)
                {
                    bwConvert.CancelAsync();
                    ErrorFileName = "rebuild_monitor";
                    System.Console.WriteLine("rebuild_monitorcancel{0}", ex.Message);
                    MessageBox.Show("Source Disc error(2)!", ex.Message.ToString());
                    return;
                }

                // For example, with ReadDisc_SleepTime set to 10, the loop ends after 11 stalled
                // polls, which is a stall of about 11 times ReadDisc_TimeOutCount milliseconds.
                Thread.Sleep(ReadDisc_TimeOutCount);
            } while (timeCount <= ReadDisc_SleepTime);

            // The loop has no other normal exit, so reaching this point means the stream stalled.
            // The stall is recorded as source_bad_sector before the worker is cancelled.
            ErrorFileName = "source_bad_sector";
            System.Console.WriteLine("close rebuild thread");
            bwConvert.CancelAsync();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void help()
        {
            // Opens the PDF with its default handler. The file name is relative, so it is looked
            // up from the current working directory.
            System.Diagnostics.Process.Start("ZalroRix.pdf");
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void about()
        {
            // Shows the localized about text with the dotted program version on the next line.
            MessageBox.Show(resourceManager.GetString("AboutMSG") + "\n" + "Version : " + ProgramVersionDotted, LanguageString.Message_About, MessageBoxButtons.OK);
        }

        // To select the source of DVD conversion
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void browseSource(string SourceISO_path, string DestISO_path)
        {
            // Displays an OpenFileDialog so the user can select a source ISO.
            OpenFileDialog openFileDialog1 = new OpenFileDialog();
            // With an empty SourceISO_path the user picks one or more ISO files; otherwise the
            // given path is used as the pick. The first file is parsed to fill sourceIso and
            // destinationIso, then the size labels, destination browsing and the progress bar are
            // set up. Any unexpected exception returns the form to idle through
            // buttonEnableFinish.
            try
            {
                DialogResult result =DialogResult.OK;
                // The result starts as OK, so a path passed in skips the dialog and goes straight
                // to parsing.
                if (SourceISO_path=="")
                {
                    parseRebuildUseDL = false;
                    // The last used folder is reused as the start folder. An empty setting falls
                    // back to the user's Documents folder.
                    if (Properties.Settings.Default.SourceIniDir == "")
                    {
                        openFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    }
                    else
                    {
                        openFileDialog1.InitialDirectory = Properties.Settings.Default.SourceIniDir;
                    }

                    openFileDialog1.Filter = "ISO files (*.iso)|*.iso";
                    openFileDialog1.FilterIndex = 1;
                    openFileDialog1.RestoreDirectory = true;
                    // Detect Ctrl and Shift keys
                    if (((Control.ModifierKeys & (Keys.Control)) != 0)
                        && ((Control.ModifierKeys & (Keys.Shift)) != 0))
                    {
                        // Holding Ctrl and Shift together when the dialog opens allows a multiple
                        // selection. Only the first file is parsed here; the others are just
                        // collected into FilePath.
                        openFileDialog1.Multiselect = true;
                    }
                    else
                    {
                        openFileDialog1.Multiselect = false;
                    }
                    result = openFileDialog1.ShowDialog();
                }
                else
                {                     
                    openFileDialog1.FileName = SourceISO_path;
                    openFileDialog1.FileNames[0] = SourceISO_path;
                }

                if (result == DialogResult.OK) // Test result.
                {
                    init_BadSector();
                    // FilePath is cleared, so it holds only the current selection.
                    FilePath.Clear();

                    //Create the 2 ISOTypes.
                    sourceIso = null;
                    sourceIso = new ISOType();
                    destinationIso = null;
                    destinationIso = new ISOType();
                    if (SourceISO_path=="")
                    {
                        // The folder is saved only for picks made in the dialog, so a path passed
                        // in does not change the remembered start folder.
                        Properties.Settings.Default.SourceIniDir = Path.GetDirectoryName(openFileDialog1.FileName);
                        Properties.Settings.Default.Save(); //Save it to the config file.
                    }
                    // Destination browsing stays off unless the parse below succeeds.
                    browseDestinationBtn.Enabled = false;
                    browseDestinationToolStripMenuItem.Enabled = false;

                    //Check if the input is used to SourcePath
                    if (openFileDialog1.FileNames[0] != null)
                    {
                        for(int i=0; i<openFileDialog1.FileNames.Length; i++)
                        {
                            FilePath.Add(openFileDialog1.FileNames[i]);
                        }
                        Stream sourceStream = openFileDialog1.OpenFile();
                        sIsoPos = openFileDialog1.FileName;

                        string[] SourceISO_Name = sIsoPos.Split(Path.DirectorySeparatorChar);
                        string iso_name = SourceISO_Name[SourceISO_Name.Length - 1];
                        try
                        {
                            iso_name.Split('.');
                        }
                        catch
                        {
                            String test = "C:\\1\\1\\1.iso";
                            test.Split('.');
                        }

                        label7.BackColor = SystemColors.Control;
                        label8.BackColor = SystemColors.Control;
                        label11.BackColor = SystemColors.Control;
                        label12.BackColor = SystemColors.Control;

                        if (checkMark(sourceStream) == false)
                        {
                            sourceLabel.Text = iso_name;
                            // With several files selected, the label shows the first name plus a
                            // count of the others. Three files give "name ...and other 2 ISO".
                            if (FilePath.Count > 1) { sourceLabel.Text = sourceLabel.Text + " ...and other " + (FilePath.Count - 1) + " ISO"; }
                            // With no destination given, the previous dIsoPos is dropped and Go
                            // stays disabled until a destination is chosen.
                            if (DestISO_path == "")
                            {
                                dIsoPos = null;
                                destinationLabel.Text = "..." + resourceManager.GetString("destinationString");
                                goBtn.Enabled = false;
                            }
                            else
                            {
                                destinationLabel.Text = DestISO_path;
                            }
                            FileInfo infoSourceISO = new FileInfo(sIsoPos);
                            sourceIso.size = infoSourceISO.Length;
                            // The size is shown in whole MB, truncated by integer division.
                            sourceSizeLabel.Text = (sourceIso.size / 1048576).ToString() + "MB";
                            progressLabel.Text = "...";
                                                        
                            try
                            {
                                bdUDFImage = new FileSystem.UDF_BD();
                                dvdUDFImage = new FileSystem.UDF_DVD();
                                System.Console.WriteLine("ISO_info:");
                                parse(sourceStream);
                                // A parse that asks for a rebuild is handed to
                                // mountBuildButton_Click. If that returns true, this method closes
                                // the stream opened above and exits.
                                if (parseErrorToRebuild)
                                {
                                    // The flag is cleared before the rebuild call, so the next
                                    // parse does not find it still set.
                                    parseErrorToRebuild = false;
                                    if(mountBuildButton_Click())
                                        { sourceStream.Close(); return; }
                                }
                            }
                            catch (Exception iso_exception)
                            {
                                System.Console.WriteLine("parse_error: " + iso_exception.Message);
                                MessageBox.Show(LanguageString.Message_format_not_support, LanguageString.MessageBoxTitle_Error);
                                destinationSizeLabel.Text = "";
                                parseError = true; //set the parseError flag;
                            }

                            if (!parseError)
                            {
                                // Here the labels are retitled for the format as well as the limit
                                // being fetched.
                                int singleLayerLimitMB = changeDiscTypeLabel(true);

                                if ((sourceIso.size / 1048576) <= singleLayerLimitMB)
                                {
                                    label7.BackColor = Color.Violet;
                                }
                                else
                                {
                                    label8.BackColor = Color.Violet;
                                }

                                destinationSizeLabel.Text = (destinationIso.size / 1048576).ToString() + "MB";
                                browseDestinationBtn.Enabled = true;
                                browseDestinationToolStripMenuItem.Enabled = true;
                                if ((destinationIso.size / 1048576) <= singleLayerLimitMB)
                                {
                                    label11.BackColor = Color.Violet;
                                }
                                else
                                {
                                    label12.BackColor = Color.Violet;

                                    // Yes is the default, so an over-limit destination goes ahead
                                    // unless a dialog is answered No or a size check sets
                                    // parseError.
                                    DialogResult dialogResult_flag = DialogResult.Yes;

                                    // For F_PDVD the dual-layer prompt appears only when
                                    // parseRebuildUseDL is false and the source itself is under
                                    // the limit. Other formats are checked against fixed MB
                                    // thresholds: 8355 or more is refused, 8152 or more asks with
                                    // the oversize warning, and anything smaller asks with the
                                    // dual-layer warning.
                                    if (sourceIso.format == (int)E_ISO_FORMAT.F_PDVD)
                                    {
                                        if ((!parseRebuildUseDL) && ((sourceIso.size / 1048576) < singleLayerLimitMB))
                                            dialogResult_flag = MessageBox.Show(LanguageString.Message_Alert_useDL, LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                                        else
                                            dialogResult_flag = DialogResult.Yes;
                                    }
                                    else if ((destinationIso.size / 1048576) >= 8355)
                                    {
                                        System.Console.WriteLine("Output ISO too large");
                                        MessageBox.Show(LanguageString.Message_OverDVDDL_volume_size, LanguageString.MessageBoxTitle_Error);
                                        destinationSizeLabel.Text = "";
                                        parseError = true; //set the parseError flag;
                                        sourceLabel.Text = "..." + resourceManager.GetString("sourceString");
                                        sourceSizeLabel.Text = "";
                                    }
                                    else if ((destinationIso.size / 1048576) >= 8152)
                                    {
                                        dialogResult_flag = MessageBox.Show(LanguageString.Message_OverStandardDVDDL_volume, LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                                    }
                                    else
                                    {
                                        dialogResult_flag = MessageBox.Show(LanguageString.Message_DL_volume, LanguageString.MessageBoxTitle_Warning, MessageBoxButtons.YesNo);
                                    }
                                    // A refusal or a No answer returns the form to idle.
                                    // buttonEnableFinish also turns destination browsing back off,
                                    // even though it was enabled above.
                                    if (parseError || dialogResult_flag == DialogResult.No)
                                    { buttonEnableFinish(); }
                                }

                                if (!parseError)
                                {
                                    // reset ProgressBar
                                    progressBar.Maximum = (int)((((destinationIso.size + additionDirVCPHeader * sectorSize))) / 1000);
                                    progressBar.Minimum = 0;
                                    progressBar.Value = 0;
                                }
                            }
                            else
                            {
                                // When parsing fails, the source label and size are cleared so no
                                // stale source stays on screen.
                                sourceLabel.Text = "..." + resourceManager.GetString("sourceString");
                                sourceSizeLabel.Text = "";                           
                            }
                        }
                        else
                        {
                            // On this path the message is shown whatever the skip-message setting
                            // is, and parseError is not set.
                            System.Console.WriteLine(iso_name + " already converted");
                            MessageBox.Show(iso_name + LanguageString.Message_already_converted, LanguageString.MessageBoxTitle_Error);
                        }
                        // The stream from OpenFile is closed here for every result of the checks
                        // above.
                        sourceStream.Close();
                        sourceStream.Dispose();
                    }
                }
            }
            catch (Exception msg)
            {
                // Any unexpected exception shows its message, sets parseError and restores the
                // idle controls.
                MessageBox.Show(msg.Message, LanguageString.MessageBoxTitle_Error);
                parseError = true; //set the parseError flag;
                buttonEnableFinish();
            }
        }

        /// <summary>
        /// Removes every extension from the file name and appends rep_ext, keeping the folder. For
        /// example, C:\out\movie.dvd.iso with .ocp gives C:\out\movie.ocp.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string ReplaceAllExtention(string InputPath, string rep_ext)
        {
            string DestNameOnlyOne = Path.GetFileNameWithoutExtension(InputPath);
            string subext = Path.GetExtension(DestNameOnlyOne);
            // Each pass strips one suffix, and the loop stops when none is left. A name with no
            // extension simply gets rep_ext appended.
            while (subext != "")
            {
                DestNameOnlyOne = Path.GetFileNameWithoutExtension(DestNameOnlyOne);
                subext = Path.GetExtension(DestNameOnlyOne);
            }
            DestNameOnlyOne = DestNameOnlyOne + rep_ext;
            return Path.Combine(Path.GetDirectoryName(InputPath), DestNameOnlyOne);
        }
    }
}
