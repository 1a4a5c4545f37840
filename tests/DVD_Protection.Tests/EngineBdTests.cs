/*
 * Builds a small UDF 2.50 BD-Video image byte by byte, then checks that UDF_BD mounts it, protects
 * it into a second stream and verifies the copy. BuildBd lays out the descriptors, a metadata
 * file, the EFEs and FIDs of a folder tree, and the file data. Protect is the step both tests
 * share: it asserts each stage returns ERR_OK and that the target's length matches
 * getCurrTotalLength() blocks. One test verifies an untouched copy; the other flips a single bit
 * in a copied file and expects the file-data verify error.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using DVD_Protection;
using FileSystem;
using Xunit;

namespace DVD_Protection.Tests
{
    public class EngineBdTests
    {
        // A node of the test image: a folder when Kids is set, else a file (Embedded: data inside its entry).
        class N
        {
            /// <summary>
            /// Icb is the metadata block holding the node's EFE. Block is the metadata block of a
            /// folder's FIDs, or the partition block where a non-embedded file's data starts.
            /// </summary>
            public string Name; public byte[] Data; public N[] Kids; public bool Embedded;
            public int Icb, Block;
        }

        const int P = 257; // partition start

        // Mounts the built image as Form1.Parse.cs does, protects it with 1 MiB gaps and 3 dummies, and creates the target.
        static UDF_BD Protect(Stream s, Stream d, BackgroundWorker bw)
        {
            UDF_BD bd = new UDF_BD();
            Assert.Equal(ErrorCode.ERR_OK, bd.mount(s, new Form1(), new ISOType { size = s.Length }));
            Assert.True(bd.isBD_Video());
            Assert.False(bd.isAACS_Protected() || bd.isUHD_BD() || bd.is3D_Video());
            // The image length over 2048 must equal the mounted total, so the mount covers the
            // whole image.
            Assert.Equal((ulong)s.Length / 2048, bd.getCurrTotalLength());
            Assert.Equal(ErrorCode.ERR_OK, bd.setProtectionParameters(true, 1, 1, 4, 1, 128, 4, 3, 1, true));
            Assert.Equal(ErrorCode.ERR_OK, bd.create(s, d, true, bw));
            Assert.Equal((long)bd.getCurrTotalLength() * 2048, d.Length);
            return bd;
        }

        [Fact]
        public void BdImageIsProtectedAndVerified()
        {
            BackgroundWorker bw = new BackgroundWorker { WorkerSupportsCancellation = true };
            using (Stream s = new MemoryStream(BuildBd()))
            using (Stream d = new MemoryStream())
            {
                UDF_BD bd = Protect(s, d, bw);
                Assert.Equal(ErrorCode.ERR_OK, bd.verify(s, d, true, bw));
                // the target holds the dummies: 3 more clips, the first with a clip info
                Assert.Equal(4, bd.target.findNode("BDMV/STREAM/*.m2ts").Count);
                Assert.Equal(new[] { "00000.clpi", "00001.clpi" }, bd.target.findNode("BDMV/CLIPINF/*").Select(n => n.strName));
            }
        }

        [Fact]
        public void VerifyRejectsChangedFileData()
        {
            BackgroundWorker bw = new BackgroundWorker { WorkerSupportsCancellation = true };
            using (Stream s = new MemoryStream(BuildBd()))
            using (Stream d = new MemoryStream())
            {
                UDF_BD bd = Protect(s, d, bw);
                Assert.Equal(ErrorCode.ERR_OK, bd.verify(s, d, true, bw));
                // Byte 5000 lies inside the 7000-byte clip's first allocation, so only file data
                // changes.
                d.Position = (long)bd.target.findNode("BDMV/STREAM/00000.m2ts")[0].allocations[0].start * 2048 + 5000;
                int b = d.ReadByte();
                // ReadByte moved the position forward one byte; stepping back makes the write
                // replace that same byte.
                d.Position--;
                d.WriteByte((byte)(b ^ 1));
                // The copy passed verify just before, so the single flipped bit alone must cause
                // this error.
                Assert.Equal(ErrorCode.ERR_UDF_BD_VERIFY_FAIL_FILEDATA, bd.verify(s, d, true, bw));
            }
        }

        static byte[] Fill(string head, int len)
        {
            byte[] b = new byte[len];
            // The byte at i is (i*7 + len) mod 256, with head written over the start; for
            // Fill("HDMV0200", 300), byte 8 is (56 + 300) mod 256 = 100.
            for (int i = 0; i < len; i++) b[i] = (byte)(i * 7 + len);
            Encoding.ASCII.GetBytes(head).CopyTo(b, 0);
            return b;
        }

        static void Tag(byte[] img, int o, int id, int loc)
        {
            // Writes the 16-byte tag header: id at 0, version 3 at 2, location at 12. Byte 4 is
            // the sum mod 256 of the other 15 header bytes.
            BitConverter.GetBytes((ushort)id).CopyTo(img, o);
            BitConverter.GetBytes((ushort)3).CopyTo(img, o + 2);
            BitConverter.GetBytes((uint)loc).CopyTo(img, o + 12);
            byte sum = 0;
            for (int i = 0; i < 16; i++) if (i != 4) sum += img[o + i];
            img[o + 4] = sum;
        }

        static void Put(byte[] img, int off, params object[] values)
        {
            foreach (object v in values)
            {
                // A uint or ushort is written with BitConverter's byte order, a string as ASCII,
                // and any other value must be a byte[]. The offset advances past each value, so
                // consecutive fields pack together.
                byte[] b = v is uint u ? BitConverter.GetBytes(u) : v is ushort s ? BitConverter.GetBytes(s) : v is string t ? Encoding.ASCII.GetBytes(t) : (byte[])v;
                b.CopyTo(img, off);
                off += b.Length;
            }
        }

        /// <summary>
        /// Pre-order flattening: a folder comes before its children, which fixes the order of the
        /// Icb and Block numbers.
        /// </summary>
        static IEnumerable<N> All(N n) { return new[] { n }.Concat((n.Kids ?? new N[0]).SelectMany(All)); }

        // EFE at meta block b of partition ref 1 (metadata) or 0; ad: a short_ad or long_ad, or embedded data.
        static void Efe(byte[] img, int sec, int loc, byte type, ushort flags, long len, byte[] ad)
        {
            // The offsets below are relative to the EFE's sector. The descriptor length goes at
            // 212, and the descriptor or embedded bytes follow it at 216.
            int o = sec * 2048;
            Put(img, o + 20, (ushort)4); Put(img, o + 24, (ushort)1);
            img[o + 27] = type; Put(img, o + 34, flags);
            Put(img, o + 56, BitConverter.GetBytes(len)); Put(img, o + 212, (uint)ad.Length, ad);
            Tag(img, sec * 2048, 266, loc);
        }

        /// <summary>A UDF 2.50 BD-Video image: metadata partition, EFEs, FIDs, one embedded file.</summary>
        internal static byte[] BuildBd()
        {
            N root = new N { Name = "", Kids = new[] {
                new N { Name = "BDMV", Kids = new[] {
                    new N { Name = "CLIPINF", Kids = new[] { new N { Name = "00000.clpi", Data = Fill("HDMV0200", 300) } } },
                    new N { Name = "STREAM", Kids = new[] { new N { Name = "00000.m2ts", Data = Fill("", 7000) } } },
                    new N { Name = "index.bdmv", Data = Fill("INDX0200", 120), Embedded = true },
                    new N { Name = "MovieObject.bdmv", Data = Fill("MOBJ0200", 2100) } } },
                new N { Name = "CERTIFICATE", Kids = new N[0] } } };
            List<N> nodes = All(root).ToList();
            int meta = 1, data;
            // Numbering from block 1 gives root Icb 1 and Block 2, BDMV 3 and 4, CLIPINF 5 and 6,
            // 00000.clpi 7, STREAM 8 and 9, 00000.m2ts 10, index.bdmv 11, MovieObject.bdmv 12, and
            // CERTIFICATE 13 and 14. That leaves meta at 15.
            foreach (N n in nodes) { n.Icb = meta++; if (n.Kids != null) n.Block = meta++; }
            data = 1 + meta;
            // Data starts at partition block 16, just past metadata blocks 1 to 15. The 300-byte
            // clip info takes block 16, the 7000-byte clip blocks 17 to 20, and MovieObject.bdmv
            // blocks 21 and 22, leaving data at 23.
            foreach (N n in nodes.Where(n => n.Kids == null && !n.Embedded)) { n.Block = data; data += (n.Data.Length + 2047) / 2048; }
            byte[] img = new byte[(P + data) * 2048];
            // ISO 9660 descriptors (primary, supplementary, terminator) before the UDF ones, as Form1.Parse.cs's BD test wants
            string[] vrs = { "CD001", "CD001", "CD001", "BEA01", "NSR03", "TEA01" };
            for (int i = 0; i < 6; i++) { img[(16 + i) * 2048] = (byte)(i < 2 ? i + 1 : i == 2 ? 255 : 0); img[(16 + i) * 2048 + 6] = 1; Put(img, (16 + i) * 2048 + 1, vrs[i]); }
            Put(img, 32 * 2048 + 24, new byte[] { 8 }, "TESTBD"); img[32 * 2048 + 55] = 7; Tag(img, 32 * 2048, 1, 32);
            // Records P and data, the partition's start sector and its length in blocks. The image
            // size of (P + data) * 2048 matches these.
            Put(img, 33 * 2048 + 188, (uint)P, (uint)data); Tag(img, 33 * 2048, 5, 33);
            int l = 34 * 2048;
            // Sector 34 holds the 2048-byte block size, revision 0x250 and a map named *UDF
            // Metadata Partition. The entry at 248 points 2048 bytes at block 0 of partition
            // reference 1, where the block at sector P+1 is written.
            Put(img, l + 212, (uint)2048); Put(img, l + 217, "*OSTA UDF Compliant"); Put(img, l + 240, (ushort)0x250);
            Put(img, l + 248, (uint)2048, (uint)0, (ushort)1); Put(img, l + 264, (uint)70, (uint)2);
            Put(img, l + 440, new byte[] { 1, 6, 1, 0, 0, 0, 2, 64 }); Put(img, l + 451, "*UDF Metadata Partition");
            Put(img, l + 474, (ushort)0x250); Put(img, l + 482, (ushort)1, (ushort)0, (uint)0, (uint)0, (uint)0xFFFFFFFF); Tag(img, l, 6, 34);
            Tag(img, 35 * 2048, 8, 35);
            // The length 4 * 2048 at sector 32 spans the descriptors written at sectors 32 to 35.
            Put(img, 256 * 2048 + 16, (uint)(4 * 2048), (uint)32); Tag(img, 256 * 2048, 2, 256);
            // The metadata file's EFE sits at partition block 0. Its short_ad maps meta * 2048
            // bytes, 30720 here, starting at partition block 1, so metadata block b is sector P +
            // 1 + b.
            Efe(img, P, 0, 250, 0, meta * 2048, BitConverter.GetBytes((uint)(meta * 2048)).Concat(BitConverter.GetBytes(1u)).ToArray());
            // The long_ad at 400 points at root's EFE, metadata block 1.
            Put(img, (P + 1) * 2048 + 400, (uint)2048, (uint)root.Icb, (ushort)1); Tag(img, (P + 1) * 2048, 256, 0);
            foreach (N n in nodes)
            {
                // For example, root's EFE (Icb 1) lands at sector 259.
                int sec = P + 1 + n.Icb;
                if (n.Kids == null && n.Embedded)
                    Efe(img, sec, n.Icb, 5, 3, n.Data.Length, n.Data);
                else if (n.Kids == null)
                    Efe(img, sec, n.Icb, 5, 1, n.Data.Length, BitConverter.GetBytes((uint)n.Data.Length).Concat(BitConverter.GetBytes((uint)n.Block)).Concat(new byte[8]).ToArray());
                else
                {
                    int o = (P + 1 + n.Block) * 2048, len = 0;
                    // The first entry is the parent, found as the folder whose Kids contain n.
                    // Root has none, so it lists itself.
                    foreach (N k in new[] { nodes.FirstOrDefault(x => x.Kids != null && x.Kids.Contains(n)) ?? n }.Concat(n.Kids))
                    {
                        // Holds only on the first entry, because each entry adds at least 40
                        // bytes.
                        bool parent = len == 0;
                        byte[] name = parent ? new byte[0] : new byte[] { 8 }.Concat(Encoding.ASCII.GetBytes(k.Name)).ToArray();
                        // Bit 2 marks a folder and bit 8 marks the parent entry.
                        img[o + len + 18] = (byte)((k.Kids != null ? 2 : 0) | (parent ? 8 : 0));
                        img[o + len + 19] = (byte)name.Length;
                        Put(img, o + len + 20, (uint)2048, (uint)k.Icb, (ushort)1);
                        Put(img, o + len + 38, name);
                        Tag(img, o + len, 257, n.Block);
                        // Entries are padded to 4 bytes. The parent takes 40, and "00000.clpi" (11
                        // name bytes) takes 38 + 11 = 49, padded to 52.
                        len += (38 + name.Length + 3) & ~3;
                    }
                    // BDMV's FIDs total 40 + 48 + 48 + 52 + 56 = 244 bytes, well within the one
                    // metadata block each folder gets.
                    Efe(img, sec, n.Icb, 4, 0, len, BitConverter.GetBytes((uint)len).Concat(BitConverter.GetBytes((uint)n.Block)).ToArray());
                }
                // File data goes at partition block n.Block, sector P + Block. This has no +1,
                // unlike metadata blocks.
                if (n.Kids == null && !n.Embedded)
                    n.Data.CopyTo(img, (P + n.Block) * 2048);
            }
            return img;
        }
    }
}
