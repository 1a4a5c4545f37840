using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace DVD_Protection.Tests
{
    // The jobs that reach the disc drive, the burner and the manual, on Form1 as Program makes it
    // (not shown: its Load adds only the dongle check) and on their stand-ins (README, stubs/): the
    // drive is the image file DVD_DRIVE_IMAGE, shown as the CD-ROM drive at the folder CDROM_MOUNT;
    // the burner is %ProgramFiles%\ImgBurn\ImgBurn.exe; the viewer is xdg-open, which writes what it
    // shows to VIEWER_LOG. No dongle is here: the disc jobs begin behind that check, at the code
    // their buttons call.
    public class DriveTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "DriveTests" + Guid.NewGuid().ToString("N"));
        readonly string drive;
        readonly List<string> boxes = new List<string>();
        Form1 form;

        public DriveTests()
        {
            Directory.CreateDirectory(dir);
            drive = Path.Combine(dir, "E:");
            Environment.SetEnvironmentVariable("CDROM_MOUNT", drive);
        }

        public void Dispose()
        {
            form?.Dispose();
            Environment.SetEnvironmentVariable("DVD_DRIVE_IMAGE", null);
            Environment.SetEnvironmentVariable("VIEWER_LOG", null);
            Directory.Delete(dir, true);
        }

        // Makes the window with image in the drive (none: null); every text it shows reads as its
        // own name (the real ones are hidden).
        void Open(string image)
        {
            Environment.SetEnvironmentVariable("DVD_DRIVE_IMAGE", image);
            form = new Form1();
            foreach (FieldInfo f in typeof(LanguageString).GetFields(BindingFlags.Public | BindingFlags.Static))
                f.SetValue(null, f.Name);
        }

        object Call(string method, params object[] args)
        {
            return typeof(Form1).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, args);
        }

        T Get<T>(string field)
        {
            return (T)typeof(Form1).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }

        void Answering(Action job, bool cancel = false) { Form1Tests.Answering(boxes, job, null, cancel); }

        [System.Runtime.InteropServices.DllImport("libc")]
        static extern int readlink(string path, byte[] buffer, int size);

        // How many of this process's open files are the file at path.
        static int OpenHandles(string path)
        {
            byte[] target = new byte[4096];
            return Directory.GetFiles("/proc/self/fd").Count(fd =>
            {
                int n = readlink(fd, target, target.Length);
                return n > 0 && System.Text.Encoding.UTF8.GetString(target, 0, n) == path;
            });
        }

        [Fact]
        public void BrowseDiscReadsTheDriveAndShowsItsSizes()
        {
            string image = Path.Combine(dir, "disc.iso");
            EngineDvdTests.MakeDvdImage(image, 600);
            Open(image);

            // The folder dialog opens on the CD-ROM drive; OK takes it.
            Answering(() => Call("browseDiscBtn_Click", form, EventArgs.Empty));

            Assert.Empty(boxes);
            Assert.Equal(drive, Get<string>("sIsoPos"));
            Assert.Equal(drive, Get<Label>("sourceLabel").Text);
            Assert.Equal(new FileInfo(image).Length / 1048576L + " MB", Get<Label>("sourceSizeLabel").Text);
            Assert.Matches("^[1-9][0-9]* MB$", Get<Label>("destinationSizeLabel").Text);
            Assert.True(Get<Button>("browseDestinationBtn").Enabled);
        }

        [Fact]
        public void BuildMasterDiscBurnsTheImageOnABlankDisc()
        {
            string image = Path.Combine(dir, "protected.iso"), blank = Path.Combine(dir, "blank.img");
            File.WriteAllBytes(image, Enumerable.Range(0, 3 * 2048).Select(i => (byte)(i * 7)).ToArray());
            File.WriteAllBytes(blank, new byte[0]);
            Open(blank);
            Call("load_default_values", true); // the writers, as the window's Load lists them

            // As a conversion ends with Build master disc checked: its output is the one file to burn.
            List<string> build = Get<List<string>>("BuildFilePath");
            build.Add(image);
            Answering(() => Call("createCPIDisc_Form", true, build));

            Assert.Equal(new[] { "MessageBoxTitle_Finish: Message_ImgBurn_Finished" }, boxes);
            Assert.Equal(File.ReadAllBytes(image), File.ReadAllBytes(blank));
            Assert.Equal(0, OpenHandles(blank));
        }

        [Fact]
        public void BuildMasterDiscCancelledAtTheBlankDiscPromptReleasesTheDrive()
        {
            string image = Path.Combine(dir, "protected.iso"), written = Path.Combine(dir, "written.img");
            File.WriteAllBytes(image, new byte[2048]);
            File.WriteAllBytes(written, new byte[4 * 2048]);
            Open(written);
            Call("load_default_values", true);

            List<string> build = Get<List<string>>("BuildFilePath");
            build.Add(image);
            Answering(() => Call("createCPIDisc_Form", true, build), true);

            Assert.Equal(new[] { "MessageBoxTitle_Message: Message_Insert_Blank_Disc" }, boxes);
            Assert.Equal(0, OpenHandles(written));
            // Releasing the drive's handle object, as the collector does once the next burn opens
            // a drive, leaves the files opened since alone.
            using (FileStream other = File.Create(Path.Combine(dir, "other.bin")))
            {
                DriveInfoEjectLoadExtensions.volume.Dispose();
                other.WriteByte(1);
            }
        }

        [Fact]
        public void HelpShowsTheManualInTheViewer()
        {
            string log = Path.Combine(dir, "viewer.log"), program = Path.GetDirectoryName(typeof(Form1).Assembly.Location);
            Environment.SetEnvironmentVariable("VIEWER_LOG", log);
            Open(null);
            string cwd = Environment.CurrentDirectory;
            Environment.CurrentDirectory = program;
            try { Call("helpBtn_Click", form, EventArgs.Empty); }
            finally { Environment.CurrentDirectory = cwd; }

            string[] shown = new string[0];
            for (int i = 0; i < 100 && !shown.Any(line => line.StartsWith("Browse disc")); i++)
            {
                Thread.Sleep(100);
                if (File.Exists(log)) shown = File.ReadAllLines(log);
            }
            Assert.Equal("xdg-open: " + Path.Combine(program, "ZalroRix.pdf"), shown[0]);
            Assert.Contains(shown, line => line.StartsWith("Browse disc"));
        }
    }
}
