using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Pcl;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// Mivoza.Pdf stage 1 as far as it builds: the file reader opens a PDF from a stream, walks its
    /// pages, decodes (decrypts, inflates) their content streams and reads the Info dictionary;
    /// a wrong or missing password is refused.
    /// </summary>
    public class PdfReaderTests
    {
        private static readonly Dictionary<string, string> Info = new Dictionary<string, string> { { "Title", "Quarterly report" }, { "Author", "Ann" } };

        // The steps PdfFile takes to open a file.
        private static ToolboxType Open(byte[] pdf, string password)
        {
            var reader = new ToolboxType(new MemoryStream(pdf));
            Assert.True(reader.DisableDrive());
            reader.ToggleImage(password);
            reader.DisableView();
            reader.TestPciture();
            reader.ViewDirectory();
            reader.DisposeLine();
            reader.UnregisterDevice();
            return reader;
        }

        private static string PageText(ToolboxType reader, int page)
        {
            var dictionary = (PdfCosDictionary)reader.ListPciture[page];
            var contents = (PdfCosStream)reader.NavigateGroup((PdfCosIndirectReference)dictionary["/Contents"], reader.UpdateTreeNode);
            var data = new MemoryStream();
            contents.DecodedStream.CopyTo(data);
            return Encoding.ASCII.GetString(data.ToArray());
        }

        private static Dictionary<string, string> InfoEntries(ToolboxType reader)
        {
            var result = new Dictionary<string, string>();
            foreach (string key in reader.ListConnection.Keys)
                result[key] = ((PdfCosString)reader.ListConnection[key]).Value;
            return result;
        }

        [Fact]
        public void PagesInOrderWithFlateContentAndInfo()
        {
            var reader = Open(TestPdf.Build(new[] { "Hello world", "Second page" }, Info, flate: true), null);

            Assert.Equal(2, reader.ListPciture.Count);
            Assert.Contains("(Hello world) Tj", PageText(reader, 0));
            Assert.Contains("(Second page) Tj", PageText(reader, 1));
            Assert.Equal(new Dictionary<string, string> { { "/Title", "Quarterly report" }, { "/Author", "Ann" } }, InfoEntries(reader));
        }

        [Fact]
        public void Rc4FileOpensWithItsUserPassword()
        {
            var reader = Open(TestPdf.Build(new[] { "Secret text" }, Info, flate: true, userPassword: "pw1"), "pw1");

            Assert.Contains("(Secret text) Tj", PageText(reader, 0));
            Assert.Equal("Quarterly report", InfoEntries(reader)["/Title"]);
        }

        [Theory]
        [InlineData("wrong")]
        [InlineData(null)]
        public void Rc4FileRefusesAWrongOrMissingPassword(string password)
        {
            byte[] pdf = TestPdf.Build(new[] { "Secret text" }, Info, userPassword: "pw1");

            Assert.Throws<PdfInvalidPasswordException>(() => Open(pdf, password));
        }
    }
}
