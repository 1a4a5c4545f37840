using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace DVD_Protection.Tests
{
    // The window's jobs, on Form1 as Program makes it and shown (Form1_Load_1 runs). No dongle is
    // here, so the window opens with its jobs locked; the job tests begin behind that check, at the
    // code the locked buttons call. The window test classes share one collection, so their message
    // boxes and settings don't meet.
    [Collection("Windows")]
    public class Form1Tests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "Form1Tests" + Guid.NewGuid().ToString("N"));
        readonly Form1 form = new Form1();
        readonly List<string> boxes = new List<string>();

        // Mono's WinForms context posts to the thread that first used it, maybe another test's;
        // this one posts to the form's thread, where the tests pump, as Windows' own context does.
        class FormContext : SynchronizationContext
        {
            readonly Control control;
            public FormContext(Control control) { this.control = control; }
            public override void Post(SendOrPostCallback d, object state) { control.BeginInvoke(d, state); }
        }

        public Form1Tests()
        {
            Directory.CreateDirectory(dir);
            Answering(() => form.Show(), () => form.Visible && Application.OpenForms.OfType<LoadForm>().Count() == 0);
            // Every text the program shows reads as its own name (the real ones are hidden).
            foreach (FieldInfo f in typeof(LanguageString).GetFields(BindingFlags.Public | BindingFlags.Static))
                f.SetValue(null, f.Name);
            boxes.Clear();
        }

        public void Dispose()
        {
            form.Dispose();
            Properties.Settings.Default.Reset();
            Directory.Delete(dir, true);
        }

        object Call(string method, params object[] args)
        {
            return typeof(Form1).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, args);
        }

        T Get<T>(string field)
        {
            return (T)typeof(Form1).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }

        static T Get<T>(object o, string field)
        {
            return (T)o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        void Set(string field, object value)
        {
            typeof(Form1).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(form, value);
        }

        void Answering(Action job, Func<bool> done = null) { Answering(boxes, job, done); }

        // Runs a job on this thread, then pumps messages until done() holds; each message box that
        // opens is noted ("caption: text") and closed with OK or Yes (Cancel where cancel is set),
        // a dialog with its OK button.
        internal static void Answering(List<string> boxes, Action job, Func<bool> done = null, bool cancel = false)
        {
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += delegate
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                {
                    if (f.GetType().Name == "MessageBoxForm")
                    {
                        boxes.Add(f.Text + ": " + Get<string>(f, "msgbox_text"));
                        f.DialogResult = cancel ? DialogResult.Cancel : f.Controls.OfType<Button>().Any(b => b.DialogResult == DialogResult.Yes) ? DialogResult.Yes : DialogResult.OK;
                    }
                    else
                        (f.AcceptButton ?? Controls(f).OfType<Button>().FirstOrDefault(b => b.Text == "OK"))?.PerformClick();
                }
            };
            timer.Start();
            try
            {
                job();
                for (int i = 0; done != null && !done() && i < 600; i++)
                {
                    Application.DoEvents();
                    Thread.Sleep(50);
                }
            }
            finally { timer.Stop(); timer.Dispose(); }
        }

        static IEnumerable<Control> Controls(Control c)
        {
            return c.Controls.Cast<Control>().SelectMany(k => new[] { k }.Concat(Controls(k)));
        }

        // Browse source with the path its dialog gives, and the destination its dialog gives.
        string BrowseDvd(int titleSectors)
        {
            string image = Path.Combine(dir, "movie.iso");
            EngineDvdTests.MakeDvdImage(image, titleSectors);
            Answering(() => Call("browseSource", image, ""));
            Set("dIsoPos", Path.Combine(dir, "movie_out.iso"));
            SynchronizationContext.SetSynchronizationContext(new FormContext(form));
            return image;
        }

        [Fact]
        public void WindowOpensWithItsControlsAndNoDongleLocksTheJobs()
        {
            Assert.True(form.Visible);
            Assert.Empty(Application.OpenForms.OfType<LoadForm>());
            Assert.Equal(25, form.Controls.Count);
            Assert.Equal(5, form.MainMenuStrip.Items.Count);
            Assert.False(Get<Button>("browseSourceBtn").Enabled);
            Assert.False(Get<Button>("goBtn").Enabled);
            Assert.True(Get<CheckBox>("OCP_CheckBox").Enabled);
            Assert.Equal(System.Drawing.Color.IndianRed, Get<Label>("label2").BackColor);
        }

        [Fact]
        public void BrowseSourceParsesADvdImageAndShowsItsSizes()
        {
            string image = BrowseDvd(3);

            Assert.Empty(boxes);
            Assert.EndsWith("movie.iso", Get<Label>("sourceLabel").Text);
            Assert.Equal(new FileInfo(image).Length / 1048576 + "MB", Get<Label>("sourceSizeLabel").Text);
            Assert.Equal(Get<ISOType>("destinationIso").size / 1048576 + "MB", Get<Label>("destinationSizeLabel").Text);
            Assert.True(Get<ISOType>("destinationIso").size > new FileInfo(image).Length);
            Assert.True(Get<Button>("browseDestinationBtn").Enabled);
        }

        // Go, with the worker's end awaited without pumping, so the dongle unit the completion takes
        // is not asked for yet: the image is converted and verified, at the size the parse projected.
        void GoConverts(string output)
        {
            Call("goBtn_Go");
            for (int i = 0; i < 600 && Get<int>("convertState") == 0; i++)
                Thread.Sleep(50);
            Assert.Equal(1, Get<int>("convertState"));
            Assert.Equal(FileSystem.ErrorCode.ERR_OK, Get<FileSystem.ErrorCode>("JobErrorCode"));
            Assert.Equal(Get<ISOType>("destinationIso").size, new FileInfo(output).Length);
        }

        [Fact]
        public void GoConvertsAndTheResultPassesVerify()
        {
            BrowseDvd(3);
            string output = Get<string>("dIsoPos");

            GoConverts(output);

            // The completion then finds no dongle to take the unit from and removes the result.
            Answering(() => { }, () => !Get<System.ComponentModel.BackgroundWorker>("bwConvert").IsBusy && boxes.Count > 0);
            Assert.False(File.Exists(output));
        }

        [Fact]
        public void GoConvertsABdImageAndTheResultPassesVerify()
        {
            // The destination is given with the source, as the rebuild does, so no BD notice asks.
            string image = Path.Combine(dir, "movie.iso"), output = Path.Combine(dir, "movie_out.iso");
            File.WriteAllBytes(image, EngineBdTests.BuildBd());
            Set("dIsoPos", output);
            Answering(() => Call("browseSource", image, output));
            SynchronizationContext.SetSynchronizationContext(new FormContext(form));

            GoConverts(output);
            Answering(() => { }, () => !Get<System.ComponentModel.BackgroundWorker>("bwConvert").IsBusy && boxes.Count > 0);
        }

        [Fact]
        public void AbortStopsAConversion()
        {
            BrowseDvd(8192);
            string output = Get<string>("dIsoPos");

            Call("goBtn_Go");
            Call("abortBtn_Click", form, EventArgs.Empty);
            for (int i = 0; i < 600 && Get<int>("convertState") == 0; i++)
                Thread.Sleep(50);

            Assert.Equal(2, Get<int>("convertState"));
            Assert.False(Get<Button>("abortBtn").Enabled);
            Answering(() => { }, () => !Get<System.ComponentModel.BackgroundWorker>("bwConvert").IsBusy && boxes.Count > 0);
            Assert.False(File.Exists(output));
            Assert.Equal(new[] { "MessageBoxTitle_Abort: Message_aborted" }, boxes);
        }

        [Fact]
        public void GoOnASourceCutShortFailsAndLogsItsErrorCode()
        {
            string image = BrowseDvd(600);
            string log = (string)Call("getAppDataPath", "system.log");
            int logStart = File.Exists(log) ? File.ReadAllBytes(log).Length : 0;
            using (FileStream source = File.Open(image, FileMode.Open))
                source.SetLength(source.Length / 2);

            Answering(() => Call("goBtn_Go"), () => !Get<System.ComponentModel.BackgroundWorker>("bwConvert").IsBusy && boxes.Count > 0);

            // The run's log entry is written once, whole, with the job's error code in hex.
            string entry = System.Text.Encoding.UTF8.GetString(File.ReadAllBytes(log).Skip(logStart).ToArray());
            Assert.Single(System.Text.RegularExpressions.Regex.Matches(entry, "Timestamp :"));
            Assert.Contains("ErrorCode=0x" + ((int)Get<FileSystem.ErrorCode>("JobErrorCode")).ToString("x8"), entry);
            Assert.EndsWith("--End--\r\n\r\n", entry);
        }

        [Fact]
        public void LayerBreakOkGivesTheMessageForABoxThatHoldsNoNumber()
        {
            using (LayerBreakForm dialog = new LayerBreakForm())
            {
                MethodInfo ok = typeof(LayerBreakForm).GetMethod("btn_OK_Click", BindingFlags.NonPublic | BindingFlags.Instance);
                // The box's first text is not a number.
                ok.Invoke(dialog, new object[] { null, EventArgs.Empty });
                Assert.Equal(Strings.LB_OnlyNum, dialog.returnmsg());

                Get<TextBox>(dialog, "textBox1").Text = "000";
                ok.Invoke(dialog, new object[] { null, EventArgs.Empty });
                Assert.Equal(Strings.LB_ZeroNotAllowed, dialog.returnmsg());

                Get<TextBox>(dialog, "textBox1").Text = "00123";
                ok.Invoke(dialog, new object[] { null, EventArgs.Empty });
                Assert.Equal("123", dialog.returnmsg());
            }
        }

        [Fact]
        public void AfterALanguageItemTheNextStartStillOpensTheWindow()
        {
            // The culture names are hidden strings that the StringTable stand-in does not give
            // back, so the culture can't switch; the choice is saved all the same.
            Call("englishToolStripMenuItem_Click", form, EventArgs.Empty);

            using (Form1 next = new Form1())
            {
                Answering(() => next.Show(), () => next.Visible && Application.OpenForms.OfType<LoadForm>().Count() == 0);
                Assert.True(next.Visible);
                // The end of Form1_Load_1 locks the jobs, as no dongle is here.
                Assert.Equal(System.Drawing.Color.IndianRed, Get<Label>(next, "label2").BackColor);
            }
            Properties.Settings.Default.Reload();
            Assert.Equal(1, Properties.Settings.Default.SelectLanguage);
        }

        [Fact]
        public void GoInOcpModeConvertsEveryQueuedImage()
        {
            // Two images, as Browse source queues them when several are picked.
            string first = Path.Combine(dir, "first.iso"), second = Path.Combine(dir, "second.iso");
            EngineDvdTests.MakeDvdImage(first);
            EngineDvdTests.MakeDvdImage(second);
            Get<CheckBox>("OCP_CheckBox").Checked = true;
            Answering(() => Call("browseSource", first, ""));
            Get<List<string>>("FilePath").Add(second);
            Set("dIsoPos", Path.Combine(dir, "first.ocp"));
            SynchronizationContext.SetSynchronizationContext(new FormContext(form));

            Answering(() => Call("goBtn_Go"), () => !Get<System.ComponentModel.BackgroundWorker>("bwConvert").IsBusy && boxes.Count > 0);

            // A job whose verify fails has its output removed and ends the run in ConvertFail.
            Assert.Equal(new[] { "MessageBoxTitle_Finish: Message_finished" }, boxes);
            Assert.True(File.Exists(Path.Combine(dir, "first.ocp")));
            Assert.True(File.Exists(Path.Combine(dir, "second.ocp")));
        }

        [Fact]
        public void DefaultBurningOptionsSavesItsSetting()
        {
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += delegate
            {
                foreach (Form2 f in Application.OpenForms.OfType<Form2>().Where(f => f.Modal).ToList())
                {
                    Get<CheckBox>(f, "checkBox_Verify").Checked = true;
                    Get<ComboBox>(f, "comboBox_DVDSpeed").Text = "4x";
                    f.AcceptButton.PerformClick();
                }
            };
            timer.Start();
            Call("defaultBurningOptionsToolStripMenuItem_Click", form, EventArgs.Empty);
            timer.Stop();

            Properties.Settings.Default.Reload();
            Assert.True(Properties.Settings.Default.isVerifyDisc);
            Assert.Equal("4x", Properties.Settings.Default.DVDWriteSpeed);
        }
    }
}
