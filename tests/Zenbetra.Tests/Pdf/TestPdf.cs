/*
 * Writes PDF files byte by byte so tests can read input made without the library. Build makes
 * multi-page Helvetica text files and can add an Info dictionary, Flate compression and
 * standard-security encryption; for encryption it derives its own file key, O and U entries and,
 * for AES-256, OE, UE and Perms. OnePage and Stream make one-page files from raw content and extra
 * objects, numbering objects in order and writing the cross-reference table from recorded offsets.
 * The ghostscript helpers run the gs program on temporary files to render or extract text, and
 * Saved, PageText and PageTexts wrap the library's own save and extraction for the round-trip
 * tests.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Mivoza.Pdf;
using Mivoza.Pdf.Content;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// Writes small PDF files for the tests: pages with text, an Info dictionary, a Flate-compressed
    /// content stream, and the standard security handler with a user password (RC4 128 bit revision 3, AESV2 revision 4 or AESV3 revision 6).
    /// </summary>
    internal static class TestPdf
    {
        private static readonly byte[] Padding = {
            0x28, 0xBF, 0x4E, 0x5E, 0x4E, 0x75, 0x8A, 0x41, 0x64, 0x00, 0x4E, 0x56, 0xFF, 0xFA, 0x01, 0x08,
            0x2E, 0x2E, 0x00, 0xB6, 0xD0, 0x68, 0x3E, 0x80, 0x2F, 0x0C, 0xA9, 0xFE, 0x64, 0x53, 0x69, 0x7A };

        /// <summary>
        /// Object numbers: 1 catalog, 2 page tree, 3 font, page i at 4 + 2i with its content at 5 +
        /// 2i, then Info, then Encrypt. For two pages: pages 4 and 6, contents 5 and 7, Info 8,
        /// Encrypt 9 (or 8 without Info). aes is 0 for RC4, 128 or 256, and only matters when a
        /// password is given.
        /// </summary>
        internal static byte[] Build(string[] pageTexts, IDictionary<string, string> info = null, bool flate = false, string userPassword = null, int aes = 0)
        {
            var objects = new List<Func<int, byte[], string>>();
            // 1 catalog, 2 pages, 3 font, then per page: page + content; then info
            int pageCount = pageTexts.Length;
            int firstPage = 4;
            int infoNumber = firstPage + 2 * pageCount;
            // A fixed file ID. It goes into the RC4 and AES-128 key derivation and is written as
            // both trailer /ID entries, so the reader derives the same key.
            byte[] id = Enumerable.Range(1, 16).Select(i => (byte)(i * 7)).ToArray();
            byte[] key = null, o = null, u = null;
            // The same permissions value is hashed into the key, encrypted into /Perms and written
            // as /P; changing it in only one place breaks the password check.
            const int permissions = -4;
            byte[] oe = null, ue = null, perms = null;
            if (userPassword != null && aes == 256)
            {
                // Revision 6 uses a fixed 32-byte file key that is stored encrypted in /UE and /OE
                // instead of being derived from the password.
                key = Enumerable.Range(0, 32).Select(i => (byte)(i * 5 + 1)).ToArray();
                byte[] user = Encoding.UTF8.GetBytes(userPassword), owner = Encoding.UTF8.GetBytes("owner");
                byte[] uSalts = { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16 }, oSalts = Enumerable.Reverse(uSalts).ToArray();
                // U is a 32-byte hash plus all 16 salt bytes, 48 in all: the first 8 salt bytes
                // check the password and the last 8 make the key for UE.
                u = Hash2B(user, uSalts.Take(8).ToArray(), new byte[0]).Concat(uSalts).ToArray();
                ue = Aes256(Hash2B(user, uSalts.Skip(8).ToArray(), new byte[0]), key, CipherMode.CBC);
                // The owner hashes take the whole 48-byte U as extra input, so U must be built
                // before O and OE.
                o = Hash2B(owner, oSalts.Take(8).ToArray(), u).Concat(oSalts).ToArray();
                oe = Aes256(Hash2B(owner, oSalts.Skip(8).ToArray(), u), key, CipherMode.CBC);
                // Perms is one 16-byte ECB block under the file key: the permissions in
                // BitConverter byte order, four 0xFF bytes, the four letters shown and four zeros.
                perms = Aes256(key, BitConverter.GetBytes(permissions).Concat(new byte[] { 255, 255, 255, 255, (byte)'T', (byte)'a', (byte)'d', (byte)'b', 0, 0, 0, 0 }).ToArray(), CipherMode.ECB);
            }
            else if (userPassword != null)
            {
                // Revision 3 path, also used for AESV2 revision 4: both passwords are padded to 32
                // bytes with the Padding table.
                byte[] owner = Pad("owner");
                byte[] user = Pad(userPassword);
                using (var md5 = MD5.Create())
                {
                    // Owner key: MD5 of the padded owner password, rehashed 50 more times; its
                    // first 16 bytes are the RC4 key.
                    byte[] h = md5.ComputeHash(owner);
                    for (int i = 0; i < 50; i++) h = md5.ComputeHash(h);
                    byte[] ok = h.Take(16).ToArray();
                    o = Rc4(ok, user);
                    // O is the padded user password run through RC4 20 times, the later passes
                    // with each key byte XORed with 1 to 19.
                    for (int i = 1; i <= 19; i++) o = Rc4(ok.Select(b => (byte)(b ^ i)).ToArray(), o);
                    // File key: MD5 of padded user password, O, the four permission bytes and the
                    // ID, then 50 rehashes of its first 16 bytes.
                    byte[] k = md5.ComputeHash(user.Concat(o).Concat(BitConverter.GetBytes(permissions)).Concat(id).ToArray());
                    for (int i = 0; i < 50; i++) k = md5.ComputeHash(k.Take(16).ToArray());
                    key = k.Take(16).ToArray();
                    // U holds 16 bytes from 20 RC4 passes over MD5 of Padding and ID, followed by
                    // 16 zero bytes to make 32.
                    byte[] uu = Rc4(key, md5.ComputeHash(Padding.Concat(id).ToArray()));
                    for (int i = 1; i <= 19; i++) uu = Rc4(key.Select(b => (byte)(b ^ i)).ToArray(), uu);
                    u = uu.Concat(new byte[16]).ToArray();
                }
            }

            var body = new Dictionary<int, byte[]>();
            body[1] = Ascii("<< /Type /Catalog /Pages 2 0 R >>");
            body[2] = Ascii("<< /Type /Pages /Count " + pageCount + " /Kids [" + string.Join(" ", Enumerable.Range(0, pageCount).Select(i => (firstPage + 2 * i) + " 0 R")) + "] >>");
            body[3] = Ascii("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>");
            for (int i = 0; i < pageCount; i++)
            {
                int pageNumber = firstPage + 2 * i;
                body[pageNumber] = Ascii("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (pageNumber + 1) + " 0 R >>");
                byte[] content = Ascii("BT /F1 12 Tf 72 720 Td (" + pageTexts[i] + ") Tj ET");
                string filter = "";
                // Compression comes before encryption, so a reader has to decrypt first and then
                // inflate.
                if (flate)
                {
                    content = Zlib(content);
                    filter = " /Filter /FlateDecode";
                }
                // Each content stream is encrypted with its own object number, pageNumber + 1,
                // which the reader uses to derive the same object key.
                if (key != null) content = Encrypt(key, pageNumber + 1, content, aes);
                body[pageNumber + 1] = Ascii("<< /Length " + content.Length + filter + " >>\nstream\n").Concat(content).Concat(Ascii("\nendstream")).ToArray();
            }
            int size = infoNumber;
            if (info != null)
            {
                var sb = new StringBuilder("<< ");
                foreach (var entry in info)
                {
                    // Info values are Latin-1 bytes written as hex strings. When encrypting they
                    // use the Info object's own number.
                    byte[] value = Encoding.GetEncoding(28591).GetBytes(entry.Value);
                    if (key != null) value = Encrypt(key, infoNumber, value, aes);
                    sb.Append("/" + entry.Key + " <" + BitConverter.ToString(value).Replace("-", "") + "> ");
                }
                body[infoNumber] = Ascii(sb.Append(">>").ToString());
                size = infoNumber + 1;
            }
            int encryptNumber = size;
            if (key != null)
            {
                // Three dictionaries, by aes: 256 writes V 5 R 6 with AESV3, 128 writes V 4 R 4
                // with AESV2, and anything else writes V 2 R 3 RC4 with a 128-bit length.
                body[encryptNumber] = Ascii(aes == 256
                    ? "<< /Filter /Standard /V 5 /R 6 /Length 256 /CF << /StdCF << /CFM /AESV3 /AuthEvent /DocOpen /Length 32 >> >> /StmF /StdCF /StrF /StdCF /P " + permissions + " /O <" + Hex(o) + "> /U <" + Hex(u) + "> /OE <" + Hex(oe) + "> /UE <" + Hex(ue) + "> /Perms <" + Hex(perms) + "> >>"
                    : aes == 128
                    ? "<< /Filter /Standard /V 4 /R 4 /Length 128 /CF << /StdCF << /CFM /AESV2 /AuthEvent /DocOpen /Length 16 >> >> /StmF /StdCF /StrF /StdCF /P " + permissions + " /O <" + Hex(o) + "> /U <" + Hex(u) + "> >>"
                    : "<< /Filter /Standard /V 2 /R 3 /Length 128 /P " + permissions + " /O <" + Hex(o) + "> /U <" + Hex(u) + "> >>");
                size++;
            }

            var output = new MemoryStream();
            Write(output, Ascii("%PDF-1.4\n"));
            // Index 0 stays unused: object 0 is the free head of the xref table.
            var offsets = new long[size];
            for (int n = 1; n < size; n++)
            {
                // The offset is taken before the "n 0 obj" line, as the xref table requires.
                offsets[n] = output.Position;
                Write(output, Ascii(n + " 0 obj\n"));
                Write(output, body[n]);
                Write(output, Ascii("\nendobj\n"));
            }
            long xref = output.Position;
            // Each entry is a 10-digit offset, a 5-digit generation and a type, ending " \n",
            // which makes the fixed 20-byte entries a reader expects.
            var x = new StringBuilder("xref\n0 " + size + "\n0000000000 65535 f \n");
            for (int n = 1; n < size; n++) x.Append(offsets[n].ToString("0000000000") + " 00000 n \n");
            x.Append("trailer\n<< /Size " + size + " /Root 1 0 R");
            if (info != null) x.Append(" /Info " + infoNumber + " 0 R");
            if (key != null) x.Append(" /Encrypt " + encryptNumber + " 0 R");
            x.Append(" /ID [<" + Hex(id) + "> <" + Hex(id) + ">] >>\nstartxref\n" + xref + "\n%%EOF\n");
            Write(output, Ascii(x.ToString()));
            return output.ToArray();
        }

        /// <summary>
        /// AES-256 uses the file key for every object. Otherwise the key is MD5 of the file key,
        /// the three low bytes of the object number and two zero generation bytes, plus a fixed
        /// salt for AES-128. Object 5 adds 05 00 00 00 00.
        /// </summary>
        private static byte[] ObjectKey(byte[] key, int objectNumber, int aes)
        {
            if (aes == 256) return key;
            var salt = aes == 128 ? new byte[] { 0x73, 0x41, 0x6C, 0x54 } : new byte[0];
            using (var md5 = MD5.Create())
                return md5.ComputeHash(key.Concat(new[] { (byte)objectNumber, (byte)(objectNumber >> 8), (byte)(objectNumber >> 16), (byte)0, (byte)0 }).Concat(salt).ToArray()).Take(16).ToArray();
        }

        // RC4, or AES-128-CBC with the IV in front (AESV2).
        private static byte[] Encrypt(byte[] key, int objectNumber, byte[] data, int aes)
        {
            // The object key is 16 bytes for RC4 and AES-128, and 32 bytes (the file key) for
            // AES-256, so the same AES call gives AES-128 or AES-256.
            byte[] objectKey = ObjectKey(key, objectNumber, aes);
            if (aes == 0) return Rc4(objectKey, data);
            using (var cipher = Aes.Create())
            {
                cipher.Key = objectKey;
                // A fixed IV keeps output repeatable; it is written before the ciphertext, where
                // the reader looks for it. The default Aes settings give CBC with PKCS7 padding.
                cipher.IV = Enumerable.Range(0, 16).Select(i => (byte)(i * 3)).ToArray();
                return cipher.IV.Concat(cipher.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)).ToArray();
            }
        }

        // ISO 32000-2 Algorithm 2.B, the revision 6 password hash.
        private static byte[] Hash2B(byte[] password, byte[] salt, byte[] userKey)
        {
            byte[] k;
            // Round 0 starts from SHA-256 of password, salt and the user key, which is empty for
            // user hashes and the 48-byte U for owner hashes.
            using (var sha = SHA256.Create()) k = sha.ComputeHash(password.Concat(salt).Concat(userKey).ToArray());
            byte[] e = new byte[0];
            // At least 64 rounds always run, because round < 64 is checked first and e is still
            // empty until then. After that, the loop goes on while the last byte of E is greater
            // than round - 32.
            for (int round = 0; round < 64 || e[e.Length - 1] > round - 32; round++)
            {
                byte[] block = password.Concat(k).Concat(userKey).ToArray();
                // The block is repeated 64 times, so its length is always a multiple of 16 and AES
                // needs no padding.
                byte[] k1 = Enumerable.Repeat(block, 64).SelectMany(b => b).ToArray();
                using (var cipher = Aes.Create())
                {
                    cipher.Mode = CipherMode.CBC;
                    cipher.Padding = PaddingMode.None;
                    e = cipher.CreateEncryptor(k.Take(16).ToArray(), k.Skip(16).Take(16).ToArray()).TransformFinalBlock(k1, 0, k1.Length);
                }
                // The first 16 bytes of E summed mod 3 choose SHA-256, SHA-384 or SHA-512 for the
                // next K; only the first 32 bytes are returned.
                int mod = e.Take(16).Sum(b => b) % 3;
                using (HashAlgorithm hash = mod == 0 ? (HashAlgorithm)SHA256.Create() : mod == 1 ? SHA384.Create() : SHA512.Create()) k = hash.ComputeHash(e);
            }
            return k.Take(32).ToArray();
        }

        /// <summary>
        /// Zero IV and no padding, so data must be a whole number of 16-byte blocks, as the 32-byte
        /// key and 16-byte Perms block are.
        /// </summary>
        private static byte[] Aes256(byte[] key, byte[] data, CipherMode mode)
        {
            using (var cipher = Aes.Create())
            {
                cipher.Mode = mode;
                cipher.Padding = PaddingMode.None;
                cipher.Key = key;
                cipher.IV = new byte[16];
                return cipher.CreateEncryptor().TransformFinalBlock(data, 0, data.Length);
            }
        }

        private static byte[] Pad(string password)
        {
            // Passwords longer than 32 bytes are cut to 32. Shorter ones are filled from the start
            // of Padding.
            return Encoding.ASCII.GetBytes(password).Concat(Padding).Take(32).ToArray();
        }

        /// <summary>
        /// Plain RC4: key scheduling, then XOR with the keystream. The same call encrypts and
        /// decrypts, and it needs a non-empty key.
        /// </summary>
        private static byte[] Rc4(byte[] key, byte[] data)
        {
            byte[] s = Enumerable.Range(0, 256).Select(i => (byte)i).ToArray();
            for (int i = 0, j = 0; i < 256; i++)
            {
                j = (j + s[i] + key[i % key.Length]) & 255;
                byte t = s[i]; s[i] = s[j]; s[j] = t;
            }
            var result = new byte[data.Length];
            for (int n = 0, i = 0, j = 0; n < data.Length; n++)
            {
                i = (i + 1) & 255;
                j = (j + s[i]) & 255;
                byte t = s[i]; s[i] = s[j]; s[j] = t;
                result[n] = (byte)(data[n] ^ s[(s[i] + s[j]) & 255]);
            }
            return result;
        }

        internal static byte[] Zlib(byte[] data)
        {
            var output = new MemoryStream();
            // Zlib header bytes before the raw deflate data that DeflateStream writes.
            output.WriteByte(0x78);
            output.WriteByte(0x9C);
            // leaveOpen keeps output usable; disposing the deflate stream flushes it before the
            // checksum is appended.
            using (var deflate = new DeflateStream(output, CompressionMode.Compress, true))
                deflate.Write(data, 0, data.Length);
            uint a = 1, b = 0;
            // Adler-32 of the uncompressed data, written big-endian. For the single byte 97: a =
            // 98, b = 98, giving 0x00620062.
            foreach (byte d in data) { a = (a + d) % 65521; b = (b + a) % 65521; }
            uint adler = (b << 16) | a;
            output.Write(new[] { (byte)(adler >> 24), (byte)(adler >> 16), (byte)(adler >> 8), (byte)adler }, 0, 4);
            return output.ToArray();
        }

        /// <summary>
        /// A PDF of one page with the given media box, content and resources; further objects (Latin-1 text) are
        /// numbered from 5.
        /// </summary>
        internal static byte[] OnePage(string mediaBox, string content, string resources, params string[] objects)
        {
            // Objects 1 to 4 are fixed, so extra objects start at 5, where the callers' resources
            // point. /Length uses the character count, which equals the byte count only under
            // Latin-1.
            var bodies = new List<string>
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Count 1 /Kids [3 0 R] >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [" + mediaBox + "] /Resources " + resources + " /Contents 4 0 R >>",
                "<< /Length " + content.Length + " >>\nstream\n" + content + "\nendstream",
            };
            bodies.AddRange(objects);
            var pdf = new StringBuilder("%PDF-1.5\n");
            var offsets = new List<int>();
            for (int i = 0; i < bodies.Count; i++)
            {
                // StringBuilder length is the byte offset because every character turns into
                // exactly one Latin-1 byte.
                offsets.Add(pdf.Length);
                pdf.Append((i + 1) + " 0 obj\n" + bodies[i] + "\nendobj\n");
            }
            int xref = pdf.Length;
            pdf.Append("xref\n0 " + (bodies.Count + 1) + "\n0000000000 65535 f \n");
            foreach (int offset in offsets) pdf.Append(offset.ToString("0000000000") + " 00000 n \n");
            pdf.Append("trailer\n<< /Size " + (bodies.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            return Latin1.GetBytes(pdf.ToString());
        }

        /// <summary>
        /// A stream object with the given dictionary entries and data, as OnePage takes it.
        /// </summary>
        internal static string Stream(string entries, byte[] data)
        {
            // Latin-1 maps each byte to one character and back, so binary data passes through
            // OnePage unchanged and /Length is correct.
            return "<< " + entries + " /Length " + data.Length + " >>\nstream\n" + Latin1.GetString(data) + "\nendstream";
        }

        internal static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        private static string Hex(byte[] data) => BitConverter.ToString(data).Replace("-", "");
        private static byte[] Ascii(string text) => Encoding.ASCII.GetBytes(text);
        private static void Write(Stream s, byte[] b) => s.Write(b, 0, b.Length);

        /// <summary>
        /// Runs ghostscript on the PDF at the resolution and returns the file the device wrote; fails on an error.
        /// </summary>
        internal static byte[] Ghostscript(byte[] pdf, string device, int resolution = 72)
        {
            // Both files are temporary names; gs writes its output over the second one.
            string input = Path.GetTempFileName(), output = Path.GetTempFileName();
            try
            {
                File.WriteAllBytes(input, pdf);
                var start = new ProcessStartInfo("gs", "-q -dNOPAUSE -dBATCH -dSAFER -r" + resolution + " -sDEVICE=" + device + " -sOutputFile=" + output + " " + input)
                { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
                using (var gs = Process.Start(start))
                {
                    // Both streams are read to their end before waiting for exit. The test fails
                    // on a non-zero exit or any "Error" text.
                    string messages = gs.StandardOutput.ReadToEnd() + gs.StandardError.ReadToEnd();
                    gs.WaitForExit();
                    Assert.True(gs.ExitCode == 0 && !messages.Contains("Error"), "ghostscript: " + messages);
                }
                return File.ReadAllBytes(output);
            }
            finally
            {
                // Runs on success and on failure, so no temporary files are left behind.
                File.Delete(input);
                File.Delete(output);
            }
        }

        /// <summary>
        /// Uses the txtwrite device and reads its output as UTF-8.
        /// </summary>
        internal static string GhostscriptText(byte[] pdf) => Encoding.UTF8.GetString(Ghostscript(pdf, "txtwrite"));

        // Rendered by ghostscript at 72 dpi: one pixel a point, from the top left.
        internal static Bitmap Rendered(byte[] pdf) => new Bitmap(new MemoryStream(Ghostscript(pdf, "png16m")));

        /// <summary>
        /// Saves without a security handler, so the bytes are unencrypted.
        /// </summary>
        internal static byte[] Saved(PdfDocument document)
        {
            var stream = new MemoryStream();
            document.Save(stream);
            return stream.ToArray();
        }

        internal static string PageText(PdfPage page)
        {
            // Fragments are joined with no separator, so expected strings in the tests leave out
            // the gaps between lines.
            return string.Concat(new PdfContentExtractor(page).ExtractTextFragments().Select(f => f.Text));
        }

        internal static string[] PageTexts(PdfFixedDocument document) => document.Pages.Cast<PdfPage>().Select(PageText).ToArray();
    }
}
