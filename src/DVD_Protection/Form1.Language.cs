/*
 * Switches the form's display language and loads the localized captions and messages, and adds
 * helpers that check a byte marker in an image stream, show a loading dialog, and record a job
 * result. ChageLanguage picks the UI culture from the stored SelectLanguage value. It calls
 * CheckLanguage to sync the language menu, then reads each control caption and each LanguageString
 * field from resourceManager under that culture. LanguageString fields are static and are read by
 * other code, so ChageLanguage has to run before those messages are shown and again after each
 * language change. checkMark reads one block from the stream into the shared buffer field and then
 * compares part of it against a table string.
 */
using System;
using System.Globalization;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Threading;
using System.Resources;
using System.Timers;

using System.Management;
using System.Runtime.CompilerServices;
using System.Security.Principal;
using Ionic.Zip;
using DVD_Protection;
using Support;

using System.Security.Cryptography;

namespace DVD_Protection
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Applies the language stored in Settings.SelectLanguage to the current thread and
        /// relabels the form. The whole body is skipped when StringTable.e9hbgLJxU(76) returns
        /// true. Settings are saved before SelectLanguage is read, so any pending change to that
        /// value is persisted first.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ChageLanguage()
        {
            if (!StringTable.e9hbgLJxU(76))
            {
                DVD_Protection.Properties.Settings.Default.Save();
                // Values 1 to 4 each map to one culture. Any other value leaves CurrentUICulture
                // as it was, and every lookup below then uses that unchanged culture. Each case
                // also calls CheckLanguage so the menu checkmarks follow the chosen value.
                int selectlanguage = DVD_Protection.Properties.Settings.Default.SelectLanguage;
                switch (selectlanguage)
                {
                    case 1:
                        // CurrentUICulture is per thread, so only this thread's lookups change.
                        // The CultureInfo constructor throws CultureNotFoundException if the name
                        // from the table is not a known culture.
                        System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(StringTable.eh1msj65w(8544));
                        CheckLanguage();
                        break;
                    case 2:
                        System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(StringTable.eh1msj65w(8552));
                        CheckLanguage();
                        break;
                    case 3:
                        System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(StringTable.eh1msj65w(8566));
                        CheckLanguage();
                        break;
                    case 4:
                        System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(StringTable.eh1msj65w(8580));
                        CheckLanguage();
                        break;
                }
                // Each GetString call passes CultureInfo.CurrentUICulture explicitly, so it reads
                // the culture set just above. ResourceManager falls back through parent cultures
                // to the neutral resources, and it returns null if no resource set has the key.
                this.Text = resourceManager.GetString(StringTable.eh1msj65w(8594), CultureInfo.CurrentUICulture);
                this.abortBtn.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8620), CultureInfo.CurrentUICulture);
                this.showLogFileBtn.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8648), CultureInfo.CurrentUICulture);
                this.goBtn.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8672), CultureInfo.CurrentUICulture);
                this.aboutBtn.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8700), CultureInfo.CurrentUICulture);
                this.aboutToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8734), CultureInfo.CurrentUICulture);
                this.browseDiscToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8768), CultureInfo.CurrentUICulture);
                this.browseSourceBtn.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8812), CultureInfo.CurrentUICulture);
                this.browseSourceToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8854), CultureInfo.CurrentUICulture);
                this.browseDestinationBtn.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8896), CultureInfo.CurrentUICulture);
                this.browseDestinationToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8926), CultureInfo.CurrentUICulture);
                this.exitToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8956), CultureInfo.CurrentUICulture);
                this.fileToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(8988), CultureInfo.CurrentUICulture);
                this.helpToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9020), CultureInfo.CurrentUICulture);
                this.helpToolStripMenuItem1.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9052), CultureInfo.CurrentUICulture);
                this.helpBtn.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9084), CultureInfo.CurrentUICulture);
                this.languageToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9116), CultureInfo.CurrentUICulture);
                this.label1.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9156), CultureInfo.CurrentUICulture);
                // The source label is rewritten only while both browseDestinationBtn and abortBtn
                // are disabled. In any other button state the label keeps its current text, so a
                // language switch does not overwrite what it shows at that moment. The new text is
                // a fixed table prefix joined with the localized part.
                if (!this.browseDestinationBtn.Enabled && !this.abortBtn.Enabled)
                {
                    this.sourceLabel.Text = StringTable.eh1msj65w(9184) + this.resourceManager.GetString(StringTable.eh1msj65w(9192), CultureInfo.CurrentUICulture);
                }
                // Same rule as the source label, keyed on goBtn and abortBtn: the destination
                // label is relabelled only while both are disabled, and otherwise keeps its text.
                if (!this.goBtn.Enabled && !this.abortBtn.Enabled)
                {
                    this.destinationLabel.Text = StringTable.eh1msj65w(9214) + this.resourceManager.GetString(StringTable.eh1msj65w(9222), CultureInfo.CurrentUICulture);
                }
                this.label5.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9238), CultureInfo.CurrentUICulture);
                this.label9.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9268), CultureInfo.CurrentUICulture);
                this.toolsToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9292), CultureInfo.CurrentUICulture);
                this.optionsToolStripMenuItem1.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9326), CultureInfo.CurrentUICulture);
                this.SkipMessageToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(9364), CultureInfo.CurrentUICulture);

                // LanguageString holds static message strings shared with the rest of the program,
                // so these assignments replace them for every later reader. A message shown before
                // this method first runs sees whatever LanguageString held before.
                LanguageString.Message_aborted = this.resourceManager.GetString(StringTable.eh1msj65w(9402), CultureInfo.CurrentUICulture);
                LanguageString.Message_About = this.resourceManager.GetString(StringTable.eh1msj65w(9436), CultureInfo.CurrentUICulture);
                LanguageString.Message_already_converted = this.resourceManager.GetString(StringTable.eh1msj65w(9466), CultureInfo.CurrentUICulture);
                LanguageString.Message_badSector_error = this.resourceManager.GetString(StringTable.eh1msj65w(9520), CultureInfo.CurrentUICulture);
                LanguageString.Message_DL_volume = this.resourceManager.GetString(StringTable.eh1msj65w(9570), CultureInfo.CurrentUICulture);
                LanguageString.Message_OverStandardDVDDL_volume = this.resourceManager.GetString(StringTable.eh1msj65w(9608), CultureInfo.CurrentUICulture);
                LanguageString.Message_OverDVDDL_volume_size = this.resourceManager.GetString(StringTable.eh1msj65w(9676), CultureInfo.CurrentUICulture);
                LanguageString.Message_dongle_error = this.resourceManager.GetString(StringTable.eh1msj65w(9738), CultureInfo.CurrentUICulture);
                LanguageString.Message_dongle_expired = this.resourceManager.GetString(StringTable.eh1msj65w(9782), CultureInfo.CurrentUICulture);
                LanguageString.Message_engine = this.resourceManager.GetString(StringTable.eh1msj65w(9830), CultureInfo.CurrentUICulture);
                LanguageString.Message_finished = this.resourceManager.GetString(StringTable.eh1msj65w(9862), CultureInfo.CurrentUICulture);

                // The format and parse entries are numbered series loaded one by one. Adding an
                // entry means adding both a LanguageString field and a matching lookup here.
                LanguageString.Message_format_1 = this.resourceManager.GetString(StringTable.eh1msj65w(9898), CultureInfo.CurrentUICulture);
                LanguageString.Message_format_2 = this.resourceManager.GetString(StringTable.eh1msj65w(9934), CultureInfo.CurrentUICulture);
                LanguageString.Message_format_3 = this.resourceManager.GetString(StringTable.eh1msj65w(9970), CultureInfo.CurrentUICulture);
                LanguageString.Message_format_4 = this.resourceManager.GetString(StringTable.eh1msj65w(10006), CultureInfo.CurrentUICulture);
                LanguageString.Message_format_5 = this.resourceManager.GetString(StringTable.eh1msj65w(10042), CultureInfo.CurrentUICulture);
                LanguageString.Message_format_not_support = this.resourceManager.GetString(StringTable.eh1msj65w(10078), CultureInfo.CurrentUICulture);
                LanguageString.Message_not_UDF102 = this.resourceManager.GetString(StringTable.eh1msj65w(10134), CultureInfo.CurrentUICulture);

                LanguageString.Message_parse_1 = this.resourceManager.GetString(StringTable.eh1msj65w(10174), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_2 = this.resourceManager.GetString(StringTable.eh1msj65w(10208), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_3 = this.resourceManager.GetString(StringTable.eh1msj65w(10242), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_4 = this.resourceManager.GetString(StringTable.eh1msj65w(10276), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_5 = this.resourceManager.GetString(StringTable.eh1msj65w(10310), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_6 = this.resourceManager.GetString(StringTable.eh1msj65w(10344), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_7 = this.resourceManager.GetString(StringTable.eh1msj65w(10378), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_8 = this.resourceManager.GetString(StringTable.eh1msj65w(10412), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_9 = this.resourceManager.GetString(StringTable.eh1msj65w(10446), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_10 = this.resourceManager.GetString(StringTable.eh1msj65w(10480), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_11 = this.resourceManager.GetString(StringTable.eh1msj65w(10516), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_12 = this.resourceManager.GetString(StringTable.eh1msj65w(10552), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_13 = this.resourceManager.GetString(StringTable.eh1msj65w(10588), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_14 = this.resourceManager.GetString(StringTable.eh1msj65w(10624), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_15 = this.resourceManager.GetString(StringTable.eh1msj65w(10660), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_16 = this.resourceManager.GetString(StringTable.eh1msj65w(10696), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_17 = this.resourceManager.GetString(StringTable.eh1msj65w(10732), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_18 = this.resourceManager.GetString(StringTable.eh1msj65w(10768), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_19 = this.resourceManager.GetString(StringTable.eh1msj65w(10804), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_20 = this.resourceManager.GetString(StringTable.eh1msj65w(10840), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_21 = this.resourceManager.GetString(StringTable.eh1msj65w(10876), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_22 = this.resourceManager.GetString(StringTable.eh1msj65w(10912), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_23 = this.resourceManager.GetString(StringTable.eh1msj65w(10948), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_24 = this.resourceManager.GetString(StringTable.eh1msj65w(10984), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_25 = this.resourceManager.GetString(StringTable.eh1msj65w(11020), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_26 = this.resourceManager.GetString(StringTable.eh1msj65w(11056), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_27 = this.resourceManager.GetString(StringTable.eh1msj65w(11092), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_28 = this.resourceManager.GetString(StringTable.eh1msj65w(11128), CultureInfo.CurrentUICulture);
                LanguageString.Message_parse_29 = this.resourceManager.GetString(StringTable.eh1msj65w(11164), CultureInfo.CurrentUICulture);

                LanguageString.Message_parse_30 = this.resourceManager.GetString(StringTable.eh1msj65w(11200), CultureInfo.CurrentUICulture);
                // Error code texts are loaded into one field per code. The code that displays a
                // given error reads its field, so each must be set here to follow the language.
                LanguageString.Message_ErrorCode_001 = this.resourceManager.GetString(StringTable.eh1msj65w(11236), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_002 = this.resourceManager.GetString(StringTable.eh1msj65w(11282), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_003 = this.resourceManager.GetString(StringTable.eh1msj65w(11328), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_004 = this.resourceManager.GetString(StringTable.eh1msj65w(11374), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_005 = this.resourceManager.GetString(StringTable.eh1msj65w(11420), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_006 = this.resourceManager.GetString(StringTable.eh1msj65w(11466), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_008 = this.resourceManager.GetString(StringTable.eh1msj65w(11512), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_009 = this.resourceManager.GetString(StringTable.eh1msj65w(11558), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_010 = this.resourceManager.GetString(StringTable.eh1msj65w(11604), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_011 = this.resourceManager.GetString(StringTable.eh1msj65w(11650), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_012 = this.resourceManager.GetString(StringTable.eh1msj65w(11696), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_013 = this.resourceManager.GetString(StringTable.eh1msj65w(11742), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_014 = this.resourceManager.GetString(StringTable.eh1msj65w(11788), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_015 = this.resourceManager.GetString(StringTable.eh1msj65w(11834), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_016 = this.resourceManager.GetString(StringTable.eh1msj65w(11880), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_017 = this.resourceManager.GetString(StringTable.eh1msj65w(11926), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_018 = this.resourceManager.GetString(StringTable.eh1msj65w(11972), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_019 = this.resourceManager.GetString(StringTable.eh1msj65w(12018), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_020 = this.resourceManager.GetString(StringTable.eh1msj65w(12064), CultureInfo.CurrentUICulture);
                LanguageString.Message_ErrorCode_021 = this.resourceManager.GetString(StringTable.eh1msj65w(12110), CultureInfo.CurrentUICulture);

                LanguageString.Message_Required_Space = this.resourceManager.GetString(StringTable.eh1msj65w(12156), CultureInfo.CurrentUICulture);
                LanguageString.Message_Available_Space = this.resourceManager.GetString(StringTable.eh1msj65w(12204), CultureInfo.CurrentUICulture);
                LanguageString.Message_SL_half = this.resourceManager.GetString(StringTable.eh1msj65w(12254), CultureInfo.CurrentUICulture);
                LanguageString.Message_Alert_useDL = this.resourceManager.GetString(StringTable.eh1msj65w(12288), CultureInfo.CurrentUICulture);
                LanguageString.Message_Alert_useXL = this.resourceManager.GetString(StringTable.eh1msj65w(12330), CultureInfo.CurrentUICulture);
                LanguageString.Message_Need_Rebuild = this.resourceManager.GetString(StringTable.eh1msj65w(12372), CultureInfo.CurrentUICulture);
                LanguageString.Message_RebuildFail = this.resourceManager.GetString(StringTable.eh1msj65w(12416), CultureInfo.CurrentUICulture);
                LanguageString.Message_Rebuild_NoDestFileName = this.resourceManager.GetString(StringTable.eh1msj65w(12458), CultureInfo.CurrentUICulture);
                LanguageString.Message_DL_half = this.resourceManager.GetString(StringTable.eh1msj65w(12522), CultureInfo.CurrentUICulture);
                LanguageString.Message_Alert_BD3dongle = this.resourceManager.GetString(StringTable.eh1msj65w(12556), CultureInfo.CurrentUICulture);
                LanguageString.Message_select_correct_path = this.resourceManager.GetString(StringTable.eh1msj65w(12606), CultureInfo.CurrentUICulture);
                LanguageString.Message_TimeOut_Convert = this.resourceManager.GetString(StringTable.eh1msj65w(12664), CultureInfo.CurrentUICulture);
                LanguageString.Message_TimeOut_ReadDisc = this.resourceManager.GetString(StringTable.eh1msj65w(12714), CultureInfo.CurrentUICulture);
                LanguageString.Message_SkipMsg = this.resourceManager.GetString(StringTable.eh1msj65w(12766), CultureInfo.CurrentUICulture);
                LanguageString.Message_ConvertFail = this.resourceManager.GetString(StringTable.eh1msj65w(12800), CultureInfo.CurrentUICulture);
                LanguageString.Message_UI = this.resourceManager.GetString(StringTable.eh1msj65w(12842), CultureInfo.CurrentUICulture);
                LanguageString.Message_Ver_Info = this.resourceManager.GetString(StringTable.eh1msj65w(12866), CultureInfo.CurrentUICulture);

                // Message box titles are kept apart from the message bodies, so callers combine a
                // title field with a body field from this set.
                LanguageString.MessageBoxTitle_Finish = this.resourceManager.GetString(StringTable.eh1msj65w(12902), CultureInfo.CurrentUICulture);
                LanguageString.MessageBoxTitle_Error = this.resourceManager.GetString(StringTable.eh1msj65w(12950), CultureInfo.CurrentUICulture);
                LanguageString.MessageBoxTitle_Warning = this.resourceManager.GetString(StringTable.eh1msj65w(12996), CultureInfo.CurrentUICulture);
                LanguageString.MessageBoxTitle_Abort = this.resourceManager.GetString(StringTable.eh1msj65w(13046), CultureInfo.CurrentUICulture);

                LanguageString.Message_OCP_CheckBox = this.resourceManager.GetString(StringTable.eh1msj65w(13074), CultureInfo.CurrentUICulture);
                LanguageString.Message_OCP_Error = this.resourceManager.GetString(StringTable.eh1msj65w(13118), CultureInfo.CurrentUICulture);
                LanguageString.Message_USB_Dongle_Not_Found = this.resourceManager.GetString(StringTable.eh1msj65w(13156), CultureInfo.CurrentUICulture);
                LanguageString.Message_Initializing = this.resourceManager.GetString(StringTable.eh1msj65w(13216), CultureInfo.CurrentUICulture);
                LanguageString.Message_Free_For_OCP = this.resourceManager.GetString(StringTable.eh1msj65w(13260), CultureInfo.CurrentUICulture);

                // This line must stay after the Message_OCP_CheckBox assignment, since the
                // checkbox copies that field. Moving it earlier would show the previous language's
                // text.
                OCP_CheckBox.Text = LanguageString.Message_OCP_CheckBox;

                LanguageString.MessageBoxTitle_Message = this.resourceManager.GetString(StringTable.eh1msj65w(13304), CultureInfo.CurrentUICulture);
                // Build_Master_Disc gets its caption straight from the resources, not through a
                // LanguageString field, so no other code sees this string.
                Build_Master_Disc.Text = this.resourceManager.GetString(StringTable.eh1msj65w(13354), CultureInfo.CurrentUICulture);
                LanguageString.Message_Insert_Blank_Disc = this.resourceManager.GetString(StringTable.eh1msj65w(13418), CultureInfo.CurrentUICulture);
                LanguageString.Message_Files = this.resourceManager.GetString(StringTable.eh1msj65w(13472), CultureInfo.CurrentUICulture);
                LanguageString.Message_Loading_Disc = this.resourceManager.GetString(StringTable.eh1msj65w(13502), CultureInfo.CurrentUICulture);
                LanguageString.Message_ImgBurn_Finished = this.resourceManager.GetString(StringTable.eh1msj65w(13546), CultureInfo.CurrentUICulture);

                // The CPI menu captions are refreshed here along with the rest, so they switch
                // language in the same pass.
                this.cPIOptionsToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(13598), CultureInfo.CurrentUICulture);
                this.defaultBurningOptionsToolStripMenuItem.Text = this.resourceManager.GetString(StringTable.eh1msj65w(13640), CultureInfo.CurrentUICulture);
                this.createCPIDiscToolStripMenuItem.Text= this.resourceManager.GetString(StringTable.eh1msj65w(13706), CultureInfo.CurrentUICulture);

                // Called last, after every string for the new culture is in place, with the
                // argument true.
                updateLicenseText(true);
            }
        }

        /// <summary>
        /// Syncs the four language menu items with SelectLanguage so exactly one is checked for
        /// values 1 to 4. For any other value, or when StringTable.e9hbgLJxU(80) is false, the
        /// checkmarks stay as they were.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CheckLanguage()
        {
            if (StringTable.e9hbgLJxU(80))
            {
            int checklanguage = DVD_Protection.Properties.Settings.Default.SelectLanguage;
            switch (checklanguage)
            {
                    // Each case sets all four items rather than only the new one. The previously
                    // checked item is therefore cleared without tracking which one it was.
                    case 1:
                        englishToolStripMenuItem.Checked = true;
                        chineseTToolStripMenuItem.Checked = false;
                        chineseSToolStripMenuItem.Checked = false;
                        japaneseToolStripMenuItem.Checked = false;
                        break;
                        
                    case 2:
                        englishToolStripMenuItem.Checked = false;
                        chineseTToolStripMenuItem.Checked = true;
                        chineseSToolStripMenuItem.Checked = false;
                        japaneseToolStripMenuItem.Checked = false;
                        break;
                        
                    case 3:
                        englishToolStripMenuItem.Checked = false;
                        chineseTToolStripMenuItem.Checked = false;
                        chineseSToolStripMenuItem.Checked = true;
                        japaneseToolStripMenuItem.Checked = false;
                        break;
                        
                    case 4:
                        englishToolStripMenuItem.Checked = false;
                        chineseTToolStripMenuItem.Checked = false;
                        chineseSToolStripMenuItem.Checked = false;
                        japaneseToolStripMenuItem.Checked = true;
                        break;
                }



            }
        }


      
        /// <summary>
        /// Returns whether the stream holds a fixed byte marker. It seeks to 1024 * 512 = 524288,
        /// fills the shared buffer field from there, and compares bytes starting at index 2016 of
        /// that buffer. The marker is therefore looked for at stream offset 524288 + 2016 = 526304.
        /// The stream must be seekable, and its position is left after the read rather than
        /// restored.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool checkMark(Stream sIsoStream)
        {
            sIsoStream.Position = 1024 * 512;
            // Read_Stream fills buffer from index 0 for its full length; the comparison below
            // looks at only part of it. Because buffer is a field, its contents are replaced for
            // any other code that reads it afterwards.
            Read_Stream(sIsoStream, buffer, 0, buffer.Length);
            // Starts true and becomes false at the first byte that differs, and the loop then
            // stops comparing.
            bool marked = true;
            int i = 0;
            // The loop count is the length of the table entry at 13784, while the characters
            // compared come from the entry at 13756. buffer must hold at least 2016 plus that
            // length bytes, or the index throws IndexOutOfRangeException.
            int len = StringTable.eh1msj65w(13784).Length;
            for (i = 0; i < len; i++)
            {
                // Each character becomes one byte through Convert.ToByte, which throws
                // OverflowException for a character above 255. A match therefore needs every
                // compared character to fit in a single byte.
                if (buffer[i + 2016] != Convert.ToByte(StringTable.eh1msj65w(13756)[i]))
                {
                    marked = false;
                    break;
                }
            }
            return marked;
            
        }
        /// <summary>
        /// Shows a LoadForm modally, so ShowDialog blocks the calling thread until the form closes.
        /// LoadForm_Closed is attached before ShowDialog, so the close is reported back to this
        /// form.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void LoadThread()
        {
            try
            {
                LoadForm loadfrm = new LoadForm();
                loadfrm.FormClosed += new FormClosedEventHandler(this.LoadForm_Closed);
                loadfrm.ShowDialog();
            }
            catch (ThreadAbortException e)
            {
                Console.WriteLine(StringTable.eh1msj65w(13812));
                Console.WriteLine(StringTable.eh1msj65w(13924), e.Message);
            }
            catch (Exception exc)
            {
                Console.WriteLine(StringTable.eh1msj65w(13972) + exc.Message);
            }
        }



        /// <summary>
        /// Stores a job result in slot 0 of MultiSourceResult, which is how the caller sees the
        /// outcome, and prints the result with a label chosen from it. MultiSourceResult must be
        /// non-null and hold at least one element.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RecordSuccessAndFail(int[] MultiSourceResult, string LogPath, string TimeFormat, int result)
        {
            // This is the label for any result other than 0, 1 or 2; the switch replaces it for
            // those three values. For example, result 2 selects the entry at 14050, while result 5
            // keeps the entry at 14020.
            string _tempLogFileName = StringTable.eh1msj65w(14020);
            switch (result)
            {
                case 1:
                    _tempLogFileName = StringTable.eh1msj65w(14032);
                    break;
                case 2:
                    _tempLogFileName = StringTable.eh1msj65w(14050);
                    break;
                case 0:
                    _tempLogFileName = StringTable.eh1msj65w(14062);
                    break;
            }
            // The array is changed in place, so the caller's own reference holds the new value
            // after the call returns.
            MultiSourceResult[0] = result;
            // The table entry is a format string, filled with the numeric result and the chosen
            // label as its two arguments.
            Console.WriteLine(StringTable.eh1msj65w(14084), result, _tempLogFileName);
        }

    }
}
