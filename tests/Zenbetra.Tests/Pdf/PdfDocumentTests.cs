/*
 * Opens PDFs built by TestPdf from memory streams and checks what the library reads back: page
 * text, document information, a cross-reference section that points to itself, and encrypted files
 * given a right, wrong or missing password. Other tests change a document, save it through
 * TestPdf.Saved and reopen it. They check that Bates numbers go away while other content stays,
 * that outline, portfolio attribute and layer tree entries come back, and that a document opened
 * with pages disabled still saves its layered page. Path fill mode is read from extracted visual
 * objects, and text is compared through TestPdf.PageTexts or TestPdf.GhostscriptText.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Mivoza.Pdf;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.OptionalContent;
using Mivoza.Pdf.Portfolios;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// Mivoza.Pdf as ElveNix uses it: a PDF opened from a stream, the text fragments of
    /// each page, the document information entries, and a password-protected file (RC4, AES-128, AES-256);
    /// then Bates numbers removed from a page's content, and the fill rule of a path read from a page.
    /// </summary>
    public class PdfDocumentTests
    {
        /// <summary>
        /// Keys are given without a slash; the information dictionary read back is expected to hold
        /// them with a leading slash.
        /// </summary>
        private static readonly Dictionary<string, string> Info = new Dictionary<string, string> { { "Title", "Quarterly report" }, { "Author", "Ann" } };

        [Fact]
        public void PagesTextAndDocumentInformation()
        {
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.Build(new[] { "Hello world", "Second page" }, Info, flate: true)));

            Assert.Equal(2, document.Pages.Count);
            // Each page is expected to give its text, in page order.
            Assert.Equal(new[] { "Hello world", "Second page" }, TestPdf.PageTexts(document));
            PdfCosDictionary information = document.DocumentInformation.CosDictionary;
            Assert.Equal(new Dictionary<string, string> { { "/Title", "Quarterly report" }, { "/Author", "Ann" } },
                information.Keys.ToDictionary(k => k, k => ((PdfCosString)information[k]).Value));
        }

        [Fact]
        public void CrossReferenceSectionWhosePrevPointsBackToItselfIsReadOnce()
        {
            string pdf = TestPdf.Latin1.GetString(TestPdf.Build(new[] { "Hello world" }));
            // Skips "startxref" (9 characters) and one line break, then takes the next line, the
            // byte offset of the last cross-reference section.
            string xref = pdf.Substring(pdf.LastIndexOf("startxref") + 10).Split('\n')[0];

            // Adds /Prev with that same offset after /Root, so the section points back to itself.
            // Opening must still end and give the page text just once.
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.Latin1.GetBytes(pdf.Replace("/Root 1 0 R", "/Root 1 0 R /Prev " + xref))));

            Assert.Equal(new[] { "Hello world" }, TestPdf.PageTexts(document));
        }

        [Theory]
        [InlineData(0)]
        [InlineData(128)]
        [InlineData(256)]
        public void EncryptedFileOpensWithItsUserPassword(int aes)
        {
            // aes 0 is the RC4 case. The same user password opens the file and must also decrypt
            // the information strings.
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.Build(new[] { "Secret text" }, Info, flate: true, userPassword: "pw1", aes: aes)), "pw1");

            Assert.Equal(new[] { "Secret text" }, TestPdf.PageTexts(document));
            Assert.Equal("Quarterly report", ((PdfCosString)document.DocumentInformation.CosDictionary["/Title"]).Value);
        }

        [Theory]
        [InlineData("wrong", 0)]
        [InlineData(null, 0)]
        [InlineData("wrong", 256)]
        [InlineData(null, 256)]
        public void EncryptedFileRefusesAWrongOrMissingPassword(string password, int aes)
        {
            // No flate here; the failure is expected in the constructor, before any page is read.
            byte[] pdf = TestPdf.Build(new[] { "Secret text" }, Info, userPassword: "pw1", aes: aes);

            // A null password counts as missing and must fail just like a wrong one.
            Assert.Throws<PdfInvalidPasswordException>(() => new PdfFixedDocument(new MemoryStream(pdf), password));
        }

        [Fact]
        public void BatesNumbersStampedAndSavedAreRemovedAgain()
        {
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.Build(new[] { "Exhibit one" }, flate: true)));
            // The prefix, start 41 and five digits give the label ZT-00041, drawn at (400, 750).
            PdfBatesNumber.WriteBatesNumber(document, new PdfBatesNumberProvider { Prefix = "ZT-", StartNumber = 41, NumberOfDigits = 5 },
                new PdfBatesNumberAppearance { Location = new PdfPoint(400, 750) });
            Assert.Contains("ZT-00041", TestPdf.GhostscriptText(TestPdf.Saved(document)));

            // Removal works on the page in memory, and the document is then saved again.
            PdfBatesNumber.RemoveBatesNumber(document.Pages[0]);
            byte[] saved = TestPdf.Saved(document);

            // After reopening, ReadBatesNumber must find nothing and return the empty string.
            Assert.Equal("", PdfBatesNumber.ReadBatesNumber(new PdfFixedDocument(new MemoryStream(saved)).Pages[0]));
            Assert.Equal("Exhibit one", TestPdf.GhostscriptText(saved).Trim());
        }

        [Fact]
        public void BatesNumbersRemovedLeaveADrawnStreamInAnotherFilterReadable()
        {
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.Build(new[] { "Exhibit one" })));
            PdfBatesNumber.WriteBatesNumber(document, new PdfBatesNumberProvider { Prefix = "ZT-", StartNumber = 41, NumberOfDigits = 5 },
                new PdfBatesNumberAppearance { Location = new PdfPoint(400, 750) });
            var drawn = new PdfCosStream { InternalStream = new Mivoza.Pdf.Core.PdfBlockStream(), RebuildTreeNode = true };
            // The text operators are written as two uppercase hex digits per byte and closed by
            // '>', the ASCIIHexDecode end marker.
            byte[] hex = TestPdf.Latin1.GetBytes(string.Concat(TestPdf.Latin1.GetBytes("BT /F1 12 Tf 72 600 Td (Exhibit two) Tj ET").Select(b => b.ToString("X2"))) + ">");
            drawn.InternalStream.Write(hex, 0, hex.Length);
            // The stream keeps its /ASCIIHexDecode filter and is appended to /Contents; the cast
            // expects that entry to be an array after stamping.
            drawn["/Filter"] = new PdfCosName("/ASCIIHexDecode");
            ((PdfCosArray)document.Pages[0].CosDictionary["/Contents"]).Add(drawn);

            // Removal must leave the hex-coded stream readable and in place.
            PdfBatesNumber.RemoveBatesNumber(document.Pages[0]);

            // Both text lines must survive removal, in content order.
            Assert.Equal(new[] { "Exhibit one", "Exhibit two" }, TestPdf.GhostscriptText(TestPdf.Saved(document)).Split(new[] { '\n' }, System.StringSplitOptions.RemoveEmptyEntries).Select(l => l.Trim()));
        }

        [Fact]
        public void CloseFillStrokeEvenOddPathIsFilledEvenOdd()
        {
            // Two nested squares are closed, filled and stroked by b*; the inner one stays a hole
            // only under the even-odd rule.
            byte[] pdf = TestPdf.OnePage("0 0 200 200", "0 0 100 100 re 25 25 50 50 re b*", "<< >>");

            // The whole path must come out as a single visual object.
            var path = Assert.IsType<PdfPathVisualObject>(Assert.Single(new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0]).ExtractVisualObjects(false)));

            Assert.Equal(PdfFillMode.EvenOdd, path.FillMode);
        }

        [Fact]
        public void FirstChildOfAnOutlineItemLeavesTheItemAndTheOutlineOpen()
        {
            var document = new PdfFixedDocument();
            document.Pages.Add();
            var chapter = new PdfOutlineItem { Title = "Chapter" };
            document.Outline.Add(chapter);
            chapter.Items.Add(new PdfOutlineItem { Title = "Section" });

            PdfFixedDocument reopened = new PdfFixedDocument(new MemoryStream(TestPdf.Saved(document)));

            // The chapter comes back expanded, and the outline root's /Count is expected to be 1.
            Assert.True(reopened.Outline[0].Expanded);
            Assert.Equal(1, ((PdfCosDictionary)reopened.CosDictionary["/Outlines"]).GetKeyValueAsNumber(new PdfCosName("/Count"), 0));
        }

        [Fact]
        public void PortfolioAttributeWithoutAnEditFlagIsNotEditable()
        {
            var portfolio = new PdfPortfolio();
            portfolio.AttributeDefinitions = new PdfPortfolioAttributeDefinitions();
            // Neither Editable nor Visible is set on the definition.
            portfolio.AttributeDefinitions["Author"] = new PdfPortfolioAttributeDefinition { Name = "Author", Type = PdfPortfolioAttributeDefinitionType.String };
            portfolio.Items.Add(new PdfPortfolioItem { FileName = "a.txt", Payload = new byte[] { 97 } });

            var reopened = new PdfPortfolio(new MemoryStream(TestPdf.Saved(portfolio)));

            // Read back, the attribute is not editable but is visible.
            Assert.False(reopened.AttributeDefinitions["Author"].Editable);
            Assert.True(reopened.AttributeDefinitions["Author"].Visible);
        }

        [Fact]
        public void DocumentWithLayersOpensAndSavesWithPagesDisabled()
        {
            var document = new PdfFixedDocument();
            PdfPageGraphics graphics = document.Pages.Add().Graphics;
            graphics.BeginOptionalContentGroup(new PdfOptionalContentGroup { Name = "Layer" });
            graphics.DrawString("Layer text", new PdfStandardFont(PdfStandardFontFace.Helvetica, 12), new PdfBrush(), 72, 72);
            graphics.EndOptionalContentGroup();

            var file = new MemoryStream();
            document.Save(file);

            // Reopened with EnablePages false, the optional content properties are still read; the
            // document is then saved into the same stream.
            var reopened = new PdfFixedDocument(file, new PdfDocumentFeatures { EnablePages = false });
            Assert.NotNull(reopened.OptionalContentProperties);
            reopened.Save(file);

            // The page read from the final bytes must still carry its single group and its text.
            PdfPage page = new PdfFixedDocument(new MemoryStream(file.ToArray())).Pages[0];
            Assert.Equal("Layer", Assert.Single(page.OptionalContentGroups).Name);
            Assert.Equal("Layer text", TestPdf.PageText(page));
        }

        [Fact]
        public void LayerTreeWithLabelsWithoutChildrenReadsBack()
        {
            var document = new PdfFixedDocument();
            PdfPageGraphics graphics = document.Pages.Add().Graphics;
            var groups = new[] { new PdfOptionalContentGroup { Name = "A" }, new PdfOptionalContentGroup { Name = "B" }, new PdfOptionalContentGroup { Name = "C" } };
            foreach (PdfOptionalContentGroup group in groups)
            {
                graphics.BeginOptionalContentGroup(group);
                graphics.DrawString(group.Name, new PdfStandardFont(PdfStandardFontFace.Helvetica, 12), new PdfBrush(), 72, 72);
                graphics.EndOptionalContentGroup();
            }
            // A gets a label child, Notes, and a group child, B. Labelled is a label node holding
            // C, and Top is a label with no children.
            var a = new PdfOptionalContentDisplayTreeNode(groups[0]);
            a.Nodes.Add(new PdfOptionalContentDisplayTreeNode("Notes"));
            a.Nodes.Add(new PdfOptionalContentDisplayTreeNode(groups[1]));
            var labelled = new PdfOptionalContentDisplayTreeNode("Labelled");
            labelled.Nodes.Add(new PdfOptionalContentDisplayTreeNode(groups[2]));
            PdfOptionalContentDisplayTreeNodeCollection nodes = document.OptionalContentProperties.DisplayTree.Nodes;
            nodes.Add(new PdfOptionalContentDisplayTreeNode("Top"));
            nodes.Add(a);
            nodes.Add(labelled);

            var reopened = new PdfFixedDocument(new MemoryStream(TestPdf.Saved(document)));

            // Tree prints each node as its group name or label, followed by its children in
            // parentheses.
            Assert.Equal("Top() A(Notes() B()) Labelled(C())", Tree(reopened.OptionalContentProperties.DisplayTree.Nodes));
        }

        /// <summary>
        /// Recursive: a node without children prints as Name(), so Notes shows as Notes() and A as
        /// A(Notes() B()).
        /// </summary>
        private static string Tree(PdfOptionalContentDisplayTreeNodeCollection nodes) =>
            string.Join(" ", nodes.Select(n => (n.Group != null ? n.Group.Name : n.Label) + "(" + Tree(n.Nodes) + ")"));
    }
}
