/*
 * Tests AttachmentScanner and the file type identifier on attachments built in memory: gzip and
 * tar archives, files known by signature or by name, OOXML and legacy Office documents, PDF files
 * and encrypted files. The private helpers write the gzip, tar, Word, BIFF and presentation
 * layouts by hand, while Make supplies the zip, OLE and OOXML containers. Most tests scan through
 * AttachmentScanner.Scan and read the identified type, plain text, sub-attachments, extracted
 * metadata or encrypted flag from the result.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using ElveNix;
using ElveNix.Identification;
using ElveNix.IO;
using Xunit;

namespace Zenbetra.Tests.ElveNixParts
{
    public class AttachmentScannerTests
    {
        /// <summary>
        /// Compresses the UTF-8 text with the framework's GZipStream, which stores no file name.
        /// leaveOpen keeps the MemoryStream usable, and disposing the gzip stream before ToArray
        /// writes out the final block and trailer.
        /// </summary>
        private static byte[] Gzip(string text)
        {
            var memory = new MemoryStream();
            using (var gzip = new GZipStream(memory, CompressionMode.Compress, true))
                gzip.Write(Make.Utf8(text), 0, text.Length);
            return memory.ToArray();
        }

        /// <summary>gzip data carrying the stored file name, as gzip and tar tools write it.</summary>
        private static byte[] NamedGzip(string name, byte[] bytes)
        {
            var memory = new MemoryStream();
            // The framework's GZipStream has no FileName property, so the SharpCompress stream is
            // used to store a name. Disposing it flushes into the MemoryStream, whose ToArray
            // still works afterwards.
            using (var gzip = new SharpCompress.Compressors.Deflate.GZipStream(memory, SharpCompress.Compressors.CompressionMode.Compress) { FileName = name })
                gzip.Write(bytes, 0, bytes.Length);
            return memory.ToArray();
        }

        /// <summary>A ustar archive, as tar tools write it, holding one small text file per name.</summary>
        private static byte[] Tar(params string[] names)
        {
            var tar = new MemoryStream();
            foreach (var name in names)
            {
                // Each entry is a 512-byte header, then the body, then zero padding to the next
                // 512-byte boundary.
                byte[] body = Make.Utf8("text of " + name), header = new byte[512];
                void Put(int at, string text) => Encoding.ASCII.GetBytes(text).CopyTo(header, at);
                Put(0, name);
                // From offset 100 the header holds the mode, zero owner and group ids, the size as
                // 11 octal digits, a zero time, eight spaces in the checksum field and type '0'
                // for a regular file. For "x.txt" the body "text of x.txt" is 13 bytes, written as
                // 00000000015.
                Put(100, "0000644\0" + "0000000\0" + "0000000\0" + Convert.ToString(body.Length, 8).PadLeft(11, '0') + "\0" + "00000000000\0" + "        0");
                Put(257, "ustar\0" + "00");
                // The checksum is the sum of all header bytes while its own field still holds
                // spaces, so it must be written last, as six octal digits, a NUL and a space.
                Put(148, Convert.ToString(header.Sum(b => b), 8).PadLeft(6, '0') + "\0 ");
                tar.Write(header, 0, 512);
                tar.Write(body, 0, body.Length);
                tar.Write(new byte[512 - body.Length % 512], 0, 512 - body.Length % 512);
            }
            // Two zero blocks mark the end of the archive.
            tar.Write(new byte[1024], 0, 1024);
            return tar.ToArray();
        }

        [Theory]
        [InlineData("h.gz", false, "h.txt")]
        [InlineData("a.tgz", true, "x.txt|y.txt")]
        public void Gzip_gives_its_file_or_the_files_of_the_tar_inside(string name, bool tar, string children)
        {
            // A tar inside the gzip is expected to surface its own entries as sub-attachments
            // rather than the stored name a.tar. A plain gzip gives one child, named by its stored
            // name.
            var bytes = tar ? NamedGzip("a.tar", Tar("x.txt", "y.txt")) : NamedGzip("h.txt", Make.Utf8("hello"));

            var data = new AttachmentScanner(Make.Sync()).Scan(Make.File(name, bytes));

            Assert.Equal("gz", data.IdentifiedExtension.ToString());
            Assert.Equal(children.Split('|'), data.SubAttachments.Select(a => a.Name));
        }

        /// <summary>
        /// The first case puts a newline before the PDF marker, and the PDF is still expected to be
        /// found. The last two cases have no signature and differ only by name: ".TXT" is
        /// recognised regardless of case, while ".bin" gives an empty type.
        /// </summary>
        public static TheoryData<string, byte[], string> Signatures => new TheoryData<string, byte[], string>
        {
            { "blob", Make.Utf8("\n%PDF-1.4 rest"), "pdf" },
            { "blob", Make.Ole(("x", new byte[] { 1 })), "compoundbinary" },
            { "blob", Make.Zip(("a.txt", "a")), "zip" },
            { "blob", Gzip("hello"), "gz" },
            { "blob", new byte[] { 0x37, 0x7A, 0xBC, 0xAF, 0x27, 0x1C, 0, 4 }, "7z" },
            { "blob", Make.Utf8(@"{\rtf1 hello}"), "rtf" },
            { "notes.TXT", Make.Utf8("hello"), "txt" },
            { "blob.bin", Make.Utf8("hello"), "" },
        };

        [Theory]
        [MemberData(nameof(Signatures))]
        public void Type_is_identified_by_signature_and_text_by_name(string name, byte[] bytes, string expected)
        {
            var builder = new ScannedDataBuilder(Make.File(name, bytes));

            // The identifier writes its finding into the builder, and GetResult reads it back.
            new FileTypeIdentifierOrcherstrator().GetTypeIdentifier().Identify(builder, Make.File(name, bytes));

            Assert.Equal(expected, builder.GetResult().IdentifiedExtension.ToString());
        }

        [Theory]
        [InlineData("report.pdf", "zip")]
        [InlineData("report.zip", "zip")]
        public void Scan_keeps_the_suggested_type_and_trusts_the_content(string name, string identified)
        {
            // The content is a zip whatever the name says. The scanner keeps the name's extension
            // as the suggestion, reports zip and still opens the archive.
            var data = new AttachmentScanner(Make.Sync()).Scan(Make.File(name, Make.Zip(("a.txt", "a"))));

            Assert.Equal(Path.GetExtension(name).Substring(1), data.SuggestedExtension.ToString());
            Assert.Equal(identified, data.IdentifiedExtension.ToString());
            Assert.Single(data.SubAttachments);
        }

        [Fact]
        public void Empty_attachment_is_flagged_zero_bytes()
        {
            var data = new AttachmentScanner(Make.Sync()).Scan(Make.File("a.txt", new byte[0]));

            Assert.Equal(FoundationCode.zero_bytes, data.FoundationCode);
        }

        [Theory]
        [InlineData(65001)]
        [InlineData(1252)]
        public void Text_is_read_in_its_encoding(int codePage)
        {
            // In UTF-8 (65001) é takes two bytes and in Windows-1252 it takes one. The same
            // expected text from both shows that the scanner works out which encoding the bytes
            // use.
            var data = new AttachmentScanner(Make.Sync(Make.MetaData("m"))).Scan(Make.File("a.txt", Encoding.GetEncoding(codePage).GetBytes("café au lait")));

            Assert.Equal("café au lait", data.PlainText.Trim());
        }

        /// <summary>
        /// The parts use made-up namespace URIs, so extraction cannot depend on the usual Office
        /// namespaces.
        /// </summary>
        public static TheoryData<string, byte[], string, string> Ooxml => new TheoryData<string, byte[], string, string>
        {
            { "a.docx", Make.Ooxml("word/document.xml", ("word/document.xml",
                "<w:document xmlns:w=\"urn:w\"><w:body><w:p><w:r><w:t>Hello docx</w:t></w:r></w:p>" +
                "<w:tbl><w:tr><w:tc><w:p><w:r><w:t>Cell text</w:t></w:r></w:p></w:tc></w:tr></w:tbl></w:body></w:document>")),
                "docx", "Hello docx|Cell text" },
            { "a.xlsx", Make.Ooxml("xl/workbook.xml", ("xl/workbook.xml", "<workbook xmlns=\"urn:x\"><sheets><sheet name=\"S\" sheetId=\"1\"/></sheets></workbook>"),
                ("xl/sharedStrings.xml", "<sst xmlns=\"urn:x\"><si><t>Quarterly revenue</t></si></sst>")),
                "xlsx", "Quarterly revenue" },
            { "a.pptx", Make.Ooxml("ppt/presentation.xml", ("ppt/slides/slide1.xml",
                "<p:sld xmlns:p=\"urn:p\" xmlns:a=\"urn:a\"><p:cSld><p:spTree><p:sp><p:txBody><a:p><a:r><a:t>Slide words</a:t></a:r></a:p></p:txBody></p:sp></p:spTree></p:cSld></p:sld>")),
                "pptx", "Slide words" },
        };

        [Theory]
        [MemberData(nameof(Ooxml))]
        public void Ooxml_text_is_extracted(string name, byte[] bytes, string type, string lines)
        {
            var data = new AttachmentScanner(Make.Sync(Make.MetaData("m"))).Scan(Make.File(name, bytes));

            Assert.Equal(type, data.IdentifiedExtension.ToString());
            // Splitting on both line-break characters and dropping empty entries compares lines
            // without depending on the line-ending style. The docx case expects the table cell as
            // its own line after the paragraph.
            Assert.Equal(lines.Split('|'), data.PlainText.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries));
        }

        [Fact]
        public void Xlsx_metadata_reports_hidden_sheets_and_document_properties()
        {
            // The sheet's state="hidden" should yield a hidden worksheet entry, and dc:title in
            // docProps/core.xml should yield a property set located at "core.xml".
            var bytes = Make.Ooxml("xl/workbook.xml",
                ("xl/workbook.xml", "<workbook xmlns=\"urn:x\"><sheets><sheet name=\"S\" sheetId=\"1\" state=\"hidden\"/></sheets></workbook>"),
                ("docProps/core.xml", "<cp:coreProperties xmlns:cp=\"urn:cp\" xmlns:dc=\"urn:dc\"><dc:title>Budget</dc:title></cp:coreProperties>"));

            var data = new AttachmentScanner(Make.Sync(Make.MetaData("m"))).Scan(Make.File("b.xlsx", bytes));

            var hidden = data.ExtractedData.OfType<MetaDataHiddenExcel>().Single();
            Assert.Equal(ExcelLocation.worksheet, hidden.ExcelObjects.Single().Location);
            var core = data.ExtractedData.OfType<MetaDataCustomPropertySet>().Single(p => p.Location == "core.xml");
            Assert.Equal("title=Budget", core.CustomProperties.Select(p => p.Name + "=" + p.Value).Single());
        }

        [Fact]
        public void Xlsx_hidden_rows_are_found_in_the_sheet_file_that_the_workbook_relates()
        {
            // sheetId 2 does not match the file name sheet1.xml, so the hidden row is reachable
            // only through r:id rId1 and the workbook relationships. Their target is resolved
            // against the xl folder.
            var bytes = Make.Ooxml("xl/workbook.xml",
                ("xl/workbook.xml", "<workbook xmlns=\"urn:x\" xmlns:r=\"urn:r\"><sheets><sheet name=\"S\" sheetId=\"2\" r:id=\"rId1\"/></sheets></workbook>"),
                ("xl/_rels/workbook.xml.rels", "<Relationships xmlns=\"urn:rel\"><Relationship Id=\"rId1\" Target=\"worksheets/sheet1.xml\"/></Relationships>"),
                ("xl/worksheets/sheet1.xml", "<worksheet xmlns=\"urn:x\"><sheetData><row r=\"1\" hidden=\"1\"/></sheetData></worksheet>"));

            var data = new AttachmentScanner(Make.Sync(Make.MetaData("m"))).Scan(Make.File("c.xlsx", bytes));

            Assert.Equal(ExcelLocation.row, data.ExtractedData.OfType<MetaDataHiddenExcel>().Single().ExcelObjects.Single().Location);
        }

        [Fact]
        public void Pdf_text_and_document_information_are_extracted()
        {
            var bytes = Zenbetra.Tests.Pdf.TestPdf.Build(new[] { "Hello PDF", "Page two" }, new System.Collections.Generic.Dictionary<string, string> { ["Title"] = "Budget" });

            var data = new AttachmentScanner(Make.Sync(Make.MetaData("m"))).Scan(Make.File("a.pdf", bytes));

            Assert.Equal(("pdf", FoundationCode.success), (data.IdentifiedExtension.ToString(), data.FoundationCode));
            // Each string given to TestPdf.Build is expected back as its own trimmed line, and
            // Title as the only property of the DocumentInformation set.
            Assert.Equal(new[] { "Hello PDF", "Page two" }, data.PlainText.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(l => l.Trim()));
            var info = data.ExtractedData.OfType<MetaDataCustomPropertySet>().Single(p => p.Location == "DocumentInformation");
            Assert.Equal("Title=Budget", info.CustomProperties.Select(p => p.Name + "=" + p.Value).Single());
        }

        /// <summary>A Word document of two pieces, 8-bit "Café " and UTF-16 "naïve", whose piece table follows a formatting record.</summary>
        private static byte[] WordDocument()
        {
            // The 8-bit "Café " sits at offset 1024 and the ten-byte UTF-16 "naïve" at 1040, both
            // inside the 1060-byte stream. The expected "Café naïve" joins the two pieces in
            // order.
            var word = new byte[1060];
            word[76] = 10;
            word[152] = 93;
            word[422] = 38;
            Encoding.GetEncoding(1252).GetBytes("Café ").CopyTo(word, 1024);
            Encoding.Unicode.GetBytes("naïve").CopyTo(word, 1040);
            var table = new MemoryStream();
            var w = new BinaryWriter(table);
            w.Write((byte)1); w.Write((short)2); w.Write((short)0);
            w.Write((byte)2); w.Write(28); w.Write(0); w.Write(5); w.Write(10);
            w.Write((short)0); w.Write(2048 | 1 << 30); w.Write((short)0);
            w.Write((short)0); w.Write(1040); w.Write((short)0);
            return Make.Ole(("\u0005SummaryInformation", new byte[8]), ("\u0005DocumentSummaryInformation", new byte[8]), ("WordDocument", word), ("0Table", table.ToArray()));
        }

        /// <summary>
        /// Flattens strings as Windows-1252 bytes, single bytes and byte arrays into one array. Any
        /// other part, such as a bare int, fails the cast, so numbers must go through
        /// BitConverter.GetBytes or a byte cast.
        /// </summary>
        private static byte[] Bytes(params object[] parts) => parts.SelectMany(p => p is string t ? Encoding.GetEncoding(1252).GetBytes(t) : p is byte b ? new[] { b } : (byte[])p).ToArray();

        /// <summary>A BIFF record: type, size, then the data.</summary>
        private static byte[] Biff(ushort type, params object[] data) => Bytes(BitConverter.GetBytes(type), BitConverter.GetBytes((ushort)Bytes(data).Length), Bytes(data));

        /// <summary>A workbook: BOF, the given records, EOF.</summary>
        private static byte[] Workbook(params object[] records) =>
            Make.Ole(("\u0005SummaryInformation", new byte[8]), ("\u0005DocumentSummaryInformation", new byte[8]), ("Workbook", Bytes(Biff(0x0809, new byte[16]), Bytes(records), Biff(0x000A))));

        /// <summary>A presentation whose document record holds a UTF-16 and an 8-bit text atom.</summary>
        private static byte[] Presentation()
        {
            // Each atom is four header bytes, a four-byte length, then its bytes: "Grüße" in
            // UTF-16 takes ten bytes and "café" takes four. The document record wraps both atoms,
            // with their total length.
            var chars = Encoding.Unicode.GetBytes("Grüße");
            var atoms = Bytes(new byte[] { 0, 0, 0xA0, 0x0F }, BitConverter.GetBytes(chars.Length), chars, new byte[] { 0, 0, 0xA8, 0x0F }, BitConverter.GetBytes(4), "café");
            var document = Bytes(new byte[] { 0x0F, 0, 0xE8, 0x03 }, BitConverter.GetBytes(atoms.Length), atoms);
            return Make.Ole(("\u0005SummaryInformation", new byte[8]), ("\u0005DocumentSummaryInformation", new byte[8]), ("Current User", new byte[20]), ("PowerPoint Document", document));
        }

        /// <summary>
        /// The name a.bin gives no hint, so each type must come from the content, and an empty
        /// workbook is still xls with no text. In the third case Straße is split across two
        /// records, its first four letters as 8-bit text and "ße" as UTF-16, and the expected text
        /// joins them.
        /// </summary>
        public static TheoryData<byte[], string, string> LegacyOffice => new TheoryData<byte[], string, string>
        {
            { WordDocument(), "doc", "Café naïve" },
            { Workbook(), "xls", "" },
            { Workbook(Biff(0x00FC, BitConverter.GetBytes(2), BitConverter.GetBytes(2), new byte[] { 4, 0, 0 }, "café", new byte[] { 6, 0, 0 }, "Stra"),
                Biff(0x003C, (byte)1, Encoding.Unicode.GetBytes("ße"))), "xls", "café Straße" },
            { Presentation(), "ppt", "Grüße café" },
        };

        [Theory]
        [MemberData(nameof(LegacyOffice))]
        public void Legacy_office_text_is_extracted(byte[] bytes, string type, string text)
        {
            var data = new AttachmentScanner(Make.Sync(Make.MetaData("m"))).Scan(Make.File("a.bin", bytes));

            Assert.Equal((type, FoundationCode.success, text), (data.IdentifiedExtension.ToString(), data.FoundationCode, data.PlainText.Trim()));
        }

        /// <summary>A Word stream whose file information block has the encrypted flag set.</summary>
        private static byte[] EncryptedWordDocument()
        {
            var bytes = new byte[1024];
            bytes[11] = 1;
            bytes[152] = 93;
            return bytes;
        }

        /// <summary>
        /// An encrypted file is still expected to be identified. The container with EncryptionInfo
        /// and EncryptedPackage streams should be encryptedopenxml, the password-protected PDF pdf,
        /// and the flagged Word stream doc.
        /// </summary>
        public static TheoryData<byte[], string> Encrypted => new TheoryData<byte[], string>
        {
            { Make.Ole(("EncryptionInfo", new byte[] { 4, 0, 4, 0 }), ("EncryptedPackage", new byte[16])), "encryptedopenxml" },
            { Zenbetra.Tests.Pdf.TestPdf.Build(new[] { "x" }, userPassword: "pw"), "pdf" },
            { Make.Ole(("\u0005SummaryInformation", new byte[8]), ("\u0005DocumentSummaryInformation", new byte[8]), ("WordDocument", EncryptedWordDocument())), "doc" },
        };

        [Theory]
        [MemberData(nameof(Encrypted))]
        public void Encrypted_office_files_are_marked_encrypted(byte[] bytes, string type)
        {
            var data = new AttachmentScanner(Make.Sync(Make.MetaData("m"))).Scan(Make.File("secret.bin", bytes));

            Assert.True(data.IsEncrypted);
            Assert.Equal(type, data.IdentifiedExtension.ToString());
        }
    }
}
