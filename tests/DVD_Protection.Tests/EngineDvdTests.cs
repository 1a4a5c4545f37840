/*
 * Exercises UDF_DVD mounting, protecting, verifying and cancelling on DVD-Video images built by
 * genisoimage from a tree made in a temporary folder. Each test gets its own folder and Form1, and
 * Dispose removes both. The mount helper asserts ERR_OK and passes the stream length as the ISO
 * size. The round-trip test first requires create and verify to pass, then changes one title byte
 * in the output to show verify catches it.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using DVD_Protection;
using FileSystem;
using Xunit;

namespace DVD_Protection.Tests
{
    /// <summary>
    /// FileSystem.UDF_DVD on DVD-Video images that genisoimage makes from a small VIDEO_TS:
    /// VIDEO_TS.IFO with one title in title set 1, VIDEO_TS.VOB, and title set 1 with a menu VOB
    /// and a title VOB.
    /// </summary>
    public class EngineDvdTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance per test, so each test writes into a fresh folder.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "EngineDvdTests_" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// UDF_DVD.mount takes this Form1; Dispose releases it.
        /// </summary>
        readonly Form1 form = new Form1();

        public EngineDvdTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            form.Dispose();
            Directory.Delete(dir, true);
        }

        static void be32(byte[] b, int pos, uint value)
        {
            // Writes the most significant byte first: 19 becomes 00 00 00 13.
            b[pos] = (byte)(value >> 24); b[pos + 1] = (byte)(value >> 16); b[pos + 2] = (byte)(value >> 8); b[pos + 3] = (byte)value;
        }

        /// <summary>
        /// Writes a small DVD-Video image to isoPath: VIDEO_TS.IFO (2 sectors, one title in title
        /// set 1, which starts 5 sectors after it), VIDEO_TS.VOB, and title set 1 with its menu VOB
        /// and a title VOB of titleSectors sectors; AUDIO_TS is empty.
        /// </summary>
        internal static void MakeDvdImage(string isoPath, int titleSectors = 3)
        {
            // The tree is built beside the image in isoPath + ".d" and removed once genisoimage
            // finishes.
            string root = isoPath + ".d";
            string ts = Path.Combine(root, "VIDEO_TS");
            Directory.CreateDirectory(ts);
            Directory.CreateDirectory(Path.Combine(root, "AUDIO_TS"));
            // 4096 bytes make the two sectors of VIDEO_TS.IFO. All bytes not set below stay zero.
            byte[] vmg = new byte[4096];
            System.Text.Encoding.ASCII.GetBytes("DVDVIDEO-VMG").CopyTo(vmg, 0);
            be32(vmg, 0x0C, 4); be32(vmg, 0x1C, 1); vmg[0x3F] = 1; be32(vmg, 0xC0, 2); be32(vmg, 0xC4, 1);
            vmg[2049] = 1; be32(vmg, 2052, 19); vmg[2056] = 0x3C; vmg[2057] = 1; vmg[2059] = 1; vmg[2062] = 1; vmg[2063] = 1; be32(vmg, 2064, 5);
            byte[] vts = new byte[2048];
            System.Text.Encoding.ASCII.GetBytes("DVDVIDEO-VTS").CopyTo(vts, 0);
            be32(vts, 0x0C, (uint)titleSectors + 2); be32(vts, 0xC0, 1); be32(vts, 0xC4, 2);
            byte[] title = new byte[titleSectors * 2048];
            for (int i = 0; i < title.Length; i++)
                title[i] = (byte)i;
            File.WriteAllBytes(Path.Combine(ts, "VIDEO_TS.IFO"), vmg);
            File.WriteAllBytes(Path.Combine(ts, "VIDEO_TS.BUP"), vmg);
            File.WriteAllBytes(Path.Combine(ts, "VIDEO_TS.VOB"), new byte[2048]);
            File.WriteAllBytes(Path.Combine(ts, "VTS_01_0.IFO"), vts);
            File.WriteAllBytes(Path.Combine(ts, "VTS_01_0.BUP"), vts);
            File.WriteAllBytes(Path.Combine(ts, "VTS_01_0.VOB"), new byte[2048]);
            File.WriteAllBytes(Path.Combine(ts, "VTS_01_1.VOB"), title);
            // UseShellExecute false runs genisoimage directly, so it must be on PATH. The paths
            // are quoted to allow spaces.
            Process p = Process.Start(new ProcessStartInfo("genisoimage", "-quiet -dvd-video -udf -V TESTDVD -o \"" + isoPath + "\" \"" + root + "\"") { UseShellExecute = false });
            p.WaitForExit();
            // Deleting the tree before checking the exit code cleans up even when genisoimage
            // fails.
            Directory.Delete(root, true);
            Assert.Equal(0, p.ExitCode);
        }

        /// <summary>
        /// Uses the default three-sector title VOB.
        /// </summary>
        string makeDvdImage()
        {
            string image = Path.Combine(dir, "dvd.iso");
            MakeDvdImage(image);
            return image;
        }

        UDF_DVD mount(Stream stream)
        {
            UDF_DVD udf = new UDF_DVD();
            Assert.Equal(ErrorCode.ERR_OK, udf.mount(stream, form, new ISOType { size = stream.Length }));
            return udf;
        }

        [Fact]
        public void MountGivesTreeAndVTSCount()
        {
            using (FileStream src = File.OpenRead(makeDvdImage()))
            {
                UDF_DVD udf = mount(src);
                Assert.True(udf.isDVD_Video());
                Assert.Equal("1.02", udf.getUDFVersion());
                // One title set and one title, as MakeDvdImage wrote them.
                Assert.Equal(1, udf.getVTSNo());
                Assert.Equal(1, udf.getTitleNo());
                Assert.Equal(new[] { "AUDIO_TS", "VIDEO_TS" }, udf.directories[0].children.ConvertAll(n => n.strName));
                // Seven files: the two IFOs, two BUPs and three VOBs.
                Assert.Equal(7, udf.files.Count);
                // 6144 bytes is the three 2048-byte title sectors.
                Assert.Equal(6144UL, udf.findNode("VIDEO_TS/VTS_01_1.VOB")[0].lenData);
            }
        }

        [Fact]
        public void FileWithoutVolumeGivesItsErrorCode()
        {
            string path = Path.Combine(dir, "zero.iso");
            // A 1 MiB file of zeros holds no volume descriptors.
            File.WriteAllBytes(path, new byte[1024 * 1024]);
            using (FileStream src = File.OpenRead(path))
            {
                Assert.Equal(ErrorCode.ERR_ISO_NO_VALID_VOLUME, new UDF_DVD().mount(src, form, new ISOType { size = src.Length }));
            }
        }

        [Fact]
        public void CreateThenVerifyPassesAndRejectsAChangedByte()
        {
            using (FileStream src = File.OpenRead(makeDvdImage()))
            using (FileStream dst = new FileStream(Path.Combine(dir, "out.iso"), FileMode.Create, FileAccess.ReadWrite))
            {
                UDF_DVD udf = mount(src);
                BackgroundWorker bw = new BackgroundWorker { WorkerSupportsCancellation = true };
                // header type 2, 2 reserve and 50 unreadable sectors behind title set 1, 3 title sets shown
                Assert.Equal(ErrorCode.ERR_OK, udf.setProtectionParameters(2, 32, 2, 50u, 3, 3, false, 1u, 1, true, true, 3, true, true, true, true, false, 0, 3, true));
                Assert.Equal(ErrorCode.ERR_OK, udf.create(src, dst, true, true, bw, false));
                // The output's size must equal the total the engine computed, in 2048-byte
                // sectors.
                Assert.Equal((long)udf.getCurrTotalLength() * 2048, dst.Length);
                Assert.Equal(ErrorCode.ERR_OK, udf.verify(src, dst, true, bw));
                Assert.Equal(3, udf.target.getVTSNo());

                UDF_NODE vob = udf.target.findNode("VIDEO_TS/VTS_01_1.VOB")[0];
                // The VOB's allocation start is offset by lenHeader sectors in the output. Byte
                // 5000 falls inside the 6144-byte VOB.
                dst.Position = (long)(vob.allocations[0].start + udf.lenHeader) * 2048 + 5000;
                int b = dst.ReadByte();
                dst.Position--;
                // Complementing the byte always changes it, whatever its value.
                dst.WriteByte((byte)~b);
                Assert.Equal(ErrorCode.ERR_UDF_DVD_VERIFY_FAIL_FILEDATA, udf.verify(src, dst, true, bw));
            }
        }

        [Fact]
        public void CreateStopsWhenCancelled()
        {
            using (FileStream src = File.OpenRead(makeDvdImage()))
            using (FileStream dst = new FileStream(Path.Combine(dir, "out.iso"), FileMode.Create, FileAccess.ReadWrite))
            {
                UDF_DVD udf = mount(src);
                BackgroundWorker bw = new BackgroundWorker { WorkerSupportsCancellation = true };
                // CancelAsync on a worker that allows cancellation sets CancellationPending even
                // though it is not running, so create sees the request from the start.
                bw.CancelAsync();
                Assert.Equal(ErrorCode.ERR_UDF_DVD_USER_ABORT, udf.create(src, dst, true, true, bw, false));
            }
        }
    }
}
