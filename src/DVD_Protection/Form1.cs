/*
 * Main window of a tool that takes a source image or disc and produces a protected target image,
 * or burns a master disc to a writer. Fields hold one conversion job: the source and target paths,
 * the rebuilt image and its .mds, the parsed ISO descriptions, the protection sizes and the error
 * results. Loading runs a loading window on its own thread while the burning options and language
 * are read from Settings, then closes that window before the dongle check and the USB watchers
 * start. Go runs the job on bwConvert, whose progress and completion handlers bring the results
 * back to this window. Helpers build the per-user data and log folders and remove the rebuilt
 * files.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Threading;
using System.Windows.Forms;

namespace DVD_Protection
{
    public partial class Form1 : Form
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem fileToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem browseSourceToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem browseDiscToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem browseDestinationToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem exitToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem helpToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem helpToolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem aboutToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem toolsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem optionsToolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem SkipMessageToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem cPIOptionsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem defaultBurningOptionsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem createCPIDiscToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem languageToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem englishToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem chineseTToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem chineseSToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem japaneseToolStripMenuItem;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label sourceLabel;
        private System.Windows.Forms.Label destinationLabel;
        private System.Windows.Forms.ProgressBar progressBar;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label sourceSizeLabel;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label destinationSizeLabel;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.Button helpBtn;
        private System.Windows.Forms.Button aboutBtn;
        private System.Windows.Forms.Button browseSourceBtn;
        private System.Windows.Forms.Button browseDestinationBtn;
        private System.Windows.Forms.Button goBtn;
        private System.Windows.Forms.Button abortBtn;
        private System.Windows.Forms.Button showLogFileBtn;
        private System.Windows.Forms.OpenFileDialog openFileDialog;
        private System.Windows.Forms.SaveFileDialog saveFileDialog;
        private System.Windows.Forms.Label progressLabel;
        private System.Windows.Forms.Button browseDiscBtn;
        private System.Windows.Forms.CheckBox OCP_CheckBox;
        private System.Windows.Forms.CheckBox Build_Master_Disc;
        /// <summary>
        /// Created and wired in the constructor rather than placed on the form.
        /// </summary>
        private BackgroundWorker bwConvert;

        /// <summary>
        /// Looks up texts under the base name "Strings" in this program's own assembly.
        /// </summary>
        private System.Resources.ResourceManager resourceManager = new System.Resources.ResourceManager("Strings", typeof(Form1).Assembly);
        private string ProgramVersionDotted = Application.ProductVersion;
        private string ProgramVersion = Application.ProductVersion.Replace(".", "");

        // The job: queued sources, source and target paths, the rebuilt image and its .mds, and
        // the two ISO descriptions parse fills.
        private List<string> FilePath = new List<string>();
        private List<string> BuildFilePath = new List<string>();
        private string sIsoPos;
        private string dIsoPos;
        private string rIsoPos;
        private string rMDSPos;
        private ISOType sourceIso;
        private ISOType destinationIso;
        private FileSystem.UDF_DVD dvdUDFImage;
        private FileSystem.UDF_BD bdUDFImage;
        /// <summary>
        /// One sector's worth of bytes, the same 2048 as sectorSize.
        /// </summary>
        private byte[] buffer = new byte[2048];
        private bool isfromDisc = false;
        private bool parseError = false;
        private bool parseErrorToRebuild = false;
        private bool parseRebuildUseDL = false;
        private string ErrorFileName = "";
        /// <summary>
        /// Starts at ERR_OK, so a job that records no error reports success.
        /// </summary>
        private FileSystem.ErrorCode JobErrorCode = FileSystem.ErrorCode.ERR_OK;
        private List<string> JobBadFiles = new List<string>();
        private List<string> JobReadErrorFiles = new List<string>();
        // -1 idle, 0 converting, 1 done, 2 failed or cancelled; currStage 1 create, 2 verify, 3 done.
        private int convertState = -1;
        private int currStage = 0;

        // Protection sizes: the title sets the DVD shows, the BD's bad-sector areas and dummy files.
        private int dIsoNumberOfVTS = 99;
        /// <summary>
        /// The constant is kept apart from BDBadSectorSize so the working size can change and still
        /// be set back to 0x1_E000 (122,880). The rear area starts smaller, at 0x1_0000 (65,536).
        /// </summary>
        private const uint constBDBadSector = 0x1_E000;
        private const uint constNumberOfDummyFile = 100;
        private uint BDBadSectorSize = constBDBadSector;
        private uint BDBadSectorSize_Rear = 0x1_0000;
        /// <summary>
        /// Starts at zero; the default of 100 is held separately in constNumberOfDummyFile.
        /// </summary>
        private uint NumberOfDummyFile = 0;
        private Random rand = new Random();
        private const int sectorSize = 2048;
        private const int additionDirVCPHeader = 16;
        /// <summary>
        /// The 2L makes the product a long. With int operands, 2 × 1024 × 1024 × 1024 =
        /// 2,147,483,648 would overflow int.MaxValue (2,147,483,647).
        /// </summary>
        private const long Twogigabyte = 2L * 1024 * 1024 * 1024;

        // Waits in milliseconds; a read counts as stalled after ReadDisc_SleepTime polls.
        private int ReadDisc_TimeOutCount = 2000;
        private int ReadDisc_SleepTime = 30;
        private int WaitDisc_SleepTime = 1000;

        // Burning options (Settings) and the writers found.
        private List<string> drivelist = new List<string>();
        /// <summary>
        /// Mirrors drivelist.Count after each refresh in load_default_values.
        /// </summary>
        private int MaxDriveItems = 0;
        private string SelectedDrive = "";
        private string SelectedDVDWriteSpeed = "";
        private string SelectedDVDDLWriteSpeed = "";
        private string SelectedBDWriteSpeed = "";
        private string SelectedBDDLWriteSpeed = "";
        /// <summary>
        /// These two defaults only hold until load_default_values copies the saved values over
        /// them.
        /// </summary>
        private bool isVerifyDisc = false;
        private bool isEjectDisc = true;

        // The dongle.
        private DiskLib.DiskStream dongle = null;
        private object dongleLock = new object();
        private bool useDongle = false;
        private bool DongleExpired = false;
        private bool DongleNotFound = false;
        private int vid = 0;
        private int pid = 0;
        private int logCountLimit = 64;
        private int logEntrySize = 256;
        private System.Management.ManagementEventWatcher usbInsertWatcher = null;
        private System.Management.ManagementEventWatcher usbRemoveWatcher = null;

        public Form1()
        {
            InitializeComponent();
            // BackgroundWorker raises ProgressChanged and RunWorkerCompleted on the thread that
            // called RunWorkerAsync, which is the UI thread here. Those handlers may therefore
            // touch controls, while DoWork may not.
            bwConvert = new BackgroundWorker();
            bwConvert.WorkerReportsProgress = true;
            bwConvert.WorkerSupportsCancellation = true;
            bwConvert.DoWork += new DoWorkEventHandler(bwConvert_DoWork);
            bwConvert.ProgressChanged += new ProgressChangedEventHandler(bwConvert_ProgressChanged);
            bwConvert.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bwConvert_RunWorkerCompleted);
        }

        /// <summary>
        /// Shows the loading window while the settings and texts are read, then checks the key and
        /// starts watching for it being plugged in or pulled out.
        /// </summary>
        private void Form1_Load_1(object sender, EventArgs e)
        {
            // While LoadThread shows the loading window, this thread reads the settings and
            // applies the language.
            Thread loadThread = new Thread(new ThreadStart(LoadThread));
            loadThread.Start();
            load_default_values(true);
            ApplyLanguage();
            // The loading window is closed on its own thread once it is up, which ends LoadThread,
            // before the dongle check can show a message box: Mono's X11 driver mixes up the events
            // of two threads' windows shown at once. An abort while that thread is inside the
            // window system can leave its lock held, so it is only the last resort.
            for (int i = 0; i < 50 && !loadThread.Join(100); i++)
            {
                // Application.OpenForms is copied into a snapshot first, so the loading window's
                // own thread can close it while this loop is still enumerating.
                foreach (Form f in new System.Collections.ArrayList(Application.OpenForms))
                {
                    // BeginInvoke needs a window handle, and it throws InvalidOperationException
                    // before one exists. A LoadForm that isn't shown yet is therefore skipped, and
                    // the next round tries it again.
                    if (f is LoadForm && f.IsHandleCreated)
                    {
                        // The close is posted to the loading window's own thread, because that
                        // thread owns the window.
                        f.BeginInvoke(new MethodInvoker(f.Close));
                    }
                }
            }
            // When a Join has already succeeded, the thread has ended and Abort has no effect.
            loadThread.Abort();
            buttonDisableOCP();
            // The watchers are added only after the loading window is gone, so a plug or unplug
            // event cannot raise a message box beside it.
            AddInsertUSBHandler();
            AddRemoveUSBHandler();
        }

        /// <summary>
        /// Runs on the loading window's thread; gives the focus back to this window.
        /// </summary>
        private void LoadForm_Closed(object sender, FormClosedEventArgs e)
        {
            // This handler runs on the loading window's thread. Activate is therefore posted to
            // the thread that owns this window rather than called directly.
            BeginInvoke(new MethodInvoker(Activate));
        }

        private void browseSourceBtn_Click(object sender, EventArgs e)
        {
            browseSource("", "");
        }

        private void browseSourceToolStripMenuItem_Click(object sender, EventArgs e)
        {
            browseSource("", "");
        }

        private void browseDiscBtn_Click(object sender, EventArgs e)
        {
            browseSourceFromDisc();
        }

        private void browseDiscToolStripMenuItem_Click(object sender, EventArgs e)
        {
            browseSourceFromDisc();
        }

        private void browseDestinationBtn_Click(object sender, EventArgs e)
        {
            browseDestination();
        }

        private void browseDestinationToolStripMenuItem_Click(object sender, EventArgs e)
        {
            browseDestination();
        }

        private void goBtn_Click(object sender, EventArgs e)
        {
            goBtn_Go();
        }

        private void abortBtn_Click(object sender, EventArgs e)
        {
            abort();
        }

        private void helpBtn_Click(object sender, EventArgs e)
        {
            help();
        }

        private void helpToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            help();
        }

        private void aboutBtn_Click(object sender, EventArgs e)
        {
            about();
        }

        private void aboutToolStripMenuItem_Click(object sender, EventArgs e)
        {
            about();
        }

        private void showLogFileBtn_Click(object sender, EventArgs e)
        {
            // getAppDataPath creates the folder but not system.log itself.
            System.Diagnostics.Process.Start("notepad", getAppDataPath("system.log"));
        }

        private void exitToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void optionsToolStripMenuItem1_Click(object sender, EventArgs e)
        {
            // The Options item and the default burning options item share one handler.
            defaultBurningOptionsToolStripMenuItem_Click(sender, e);
        }

        private void SkipMessageToolStripMenuItem_Click(object sender, EventArgs e)
        {
            SkipMessageToolStripMenuItem.Checked = !SkipMessageToolStripMenuItem.Checked;
        }

        /// <summary>
        /// ChageLanguage, with a culture name this system doesn't know written to the console, so
        /// the start and the Language items go on and the saved choice stays.
        /// </summary>
        private void ApplyLanguage()
        {
            // Only CultureNotFoundException is caught; any other failure from ChageLanguage still
            // propagates to the caller.
            try
            {
                ChageLanguage();
            }
            catch (System.Globalization.CultureNotFoundException ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        private void englishToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // The Language items store 1 English, 2 Chinese (T), 3 Chinese (S) and 4 Japanese;
            // ChageLanguage reads this setting.
            Properties.Settings.Default.SelectLanguage = 1;
            ApplyLanguage();
        }

        private void chineseTToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Properties.Settings.Default.SelectLanguage = 2;
            ApplyLanguage();
        }

        private void chineseSToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Properties.Settings.Default.SelectLanguage = 3;
            ApplyLanguage();
        }

        private void japaneseToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Properties.Settings.Default.SelectLanguage = 4;
            ApplyLanguage();
        }

        /// <summary>
        /// Starts bwConvert on the queued files; only Abort stays enabled, and the window cannot
        /// be closed until RunWorkerCompleted.
        /// </summary>
        private void goBtn_Go()
        {
            // The earlier job's parse error and failing file name are cleared first, so they
            // cannot show up in this job's result.
            convertState = 0;
            parseError = false;
            ErrorFileName = "";
            buttonEnableStart();
            CloseButton.EnableDisable(this, false);
            // RunWorkerAsync throws InvalidOperationException if the worker is still busy. A new
            // job can therefore only start once the previous one has completed.
            bwConvert.RunWorkerAsync();
        }

        /// <summary>
        /// Reads the burning options from Settings; with refreshDrives the writers are listed
        /// again first, and with none the master-disc burning is disabled.
        /// </summary>
        private void load_default_values(bool refreshDrives)
        {
            if (refreshDrives)
            {
                drivelist.Clear();
                // DriveType.CDRom covers every optical drive, and each one is added by its root
                // name, such as "D:\".
                foreach (DriveInfo d in DriveInfo.GetDrives())
                {
                    if (d.DriveType == DriveType.CDRom)
                    {
                        drivelist.Add(d.Name);
                    }
                }
                MaxDriveItems = drivelist.Count;
                // The master-disc controls are turned off only on a refresh; a call with
                // refreshDrives false leaves them as they are.
                if (MaxDriveItems == 0)
                {
                    disable_BurnCPIMaster();
                }
            }
            SelectedDrive = Properties.Settings.Default.SelectedWriter;
            // A saved writer that is no longer listed falls back to the first drive found, or to
            // "" when there is none. For example, saved "E:\" with the list ["D:\"] gives "D:\".
            if (!drivelist.Contains(SelectedDrive))
            {
                SelectedDrive = drivelist.Count > 0 ? drivelist[0] : "";
            }
            // The speeds are taken as the saved strings without any check against the chosen
            // writer.
            SelectedDVDWriteSpeed = Properties.Settings.Default.DVDWriteSpeed;
            SelectedDVDDLWriteSpeed = Properties.Settings.Default.DVDDLWriteSpeed;
            SelectedBDWriteSpeed = Properties.Settings.Default.BDWriteSpeed;
            SelectedBDDLWriteSpeed = Properties.Settings.Default.BDDLWriteSpeed;
            isVerifyDisc = Properties.Settings.Default.isVerifyDisc;
            isEjectDisc = Properties.Settings.Default.isEjectDisc;
        }

        private void disable_BurnCPIMaster()
        {
            Build_Master_Disc.Checked = false;
            Build_Master_Disc.Enabled = false;
            createCPIDiscToolStripMenuItem.Enabled = false;
        }

        /// <summary>
        /// The program's folder under the user's application data, created when missing, with
        /// fileName inside it.
        /// </summary>
        private string getAppDataPath(string fileName)
        {
            // On Windows this is a DVD_Protection folder under %APPDATA%. CreateDirectory does
            // nothing when the folder already exists.
            string dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DVD_Protection");
            Directory.CreateDirectory(dir);
            return Path.Combine(dir, fileName);
        }

        /// <summary>
        /// The log folder, or the folder of one log named logName inside it.
        /// </summary>
        private string getAppDataPath_LogDir(string logName)
        {
            // This call creates only the program folder and returns the path to Log inside it. The
            // CreateDirectory below then creates Log, plus logName under it, in one step.
            string dir = getAppDataPath("Log");
            // With null, the Log folder itself is returned.
            if (logName != null)
            {
                dir = Path.Combine(dir, logName);
            }
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Deletes the rebuilt image and its .mds, and the target too when deleteTarget is set.
        /// </summary>
        private void Delete_Rebuild_and_Target(bool deleteTarget)
        {
            // When deleteTarget is false, the third entry is null, so it is skipped like any path
            // not yet set. Each file is tried on its own, so a failure on one still lets the
            // others be deleted.
            foreach (string file in new string[] { rIsoPos, rMDSPos, deleteTarget ? dIsoPos : null })
            {
                try
                {
                    if (file != null && File.Exists(file))
                    {
                        File.Delete(file);
                    }
                }
                catch (Exception ex)
                {
                    // A failed delete is only written to the console; the caller is not told.
                    Console.WriteLine("Delete {0} failed: {1}", file, ex.Message);
                }
            }
        }
    }
}
