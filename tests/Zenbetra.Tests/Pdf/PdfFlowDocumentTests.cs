/*
 * Builds PDFs with Mivoza.Pdf, saves them, and checks the saved bytes in two ways. The library
 * reopens them as a fixed document and extracts text, images or dictionary values, and ghostscript
 * reads the same bytes as text. SaveAndOpen is the shared path: it serialises a document once,
 * passes the bytes to ghostscript and returns a reopened copy, so both readers see the same
 * output. The flow document test mixes a long paragraph, a table with a spanning cell and a PNG so
 * that a page break is forced. Other tests cover empty documents, box splitting, Bates stamping,
 * and measures on viewports and form XObjects.
 */
using System;
using System.IO;
using System.Linq;
using Mivoza.Pdf;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.FlowDocument;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.FormattedContent;
using Mivoza.Pdf.Spatial;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// Mivoza.Pdf's flow documents (heading, paragraphs, a table and an image laid out over pages with
    /// header and footer), Bates numbering of an existing PDF, and measures with number formats; each
    /// saved PDF is opened again by the library and read by ghostscript.
    /// </summary>
    public class PdfFlowDocumentTests
    {
        /// <summary>
        /// Saves once and reuses the bytes, so the ghostscript text and the reopened document come
        /// from the same output; the ghostscript text comes back through the out parameter.
        /// </summary>
        private static PdfFixedDocument SaveAndOpen(PdfDocument document, out string ghostscriptText)
        {
            byte[] saved = TestPdf.Saved(document);
            ghostscriptText = TestPdf.GhostscriptText(saved);
            return new PdfFixedDocument(new MemoryStream(saved));
        }

        /// <summary>
        /// Reads one page's text with the library's own extractor; the tests search it with
        /// Contains and IndexOf rather than comparing whole strings.
        /// </summary>
        private static string Text(PdfPage page)
        {
            return new PdfContentExtractor(page).ExtractText();
        }

        /// <summary>A 2 x 1 PNG: a red and a blue pixel.</summary>
        private static MemoryStream Png()
        {
            var png = new MemoryStream();
            using (var bitmap = new System.Drawing.Bitmap(2, 1))
            {
                bitmap.SetPixel(0, 0, System.Drawing.Color.Red);
                bitmap.SetPixel(1, 0, System.Drawing.Color.Blue);
                bitmap.Save(png, System.Drawing.Imaging.ImageFormat.Png);
            }
            // Bitmap.Save leaves the stream at its end, so rewinding lets the PNG reader start
            // from the first byte.
            png.Position = 0;
            return png;
        }

        [Fact]
        public void FlowDocumentLaysOutHeadingParagraphsTableAndImageWithHeaderAndFooterOverPages()
        {
            var document = new PdfFlowDocument();
            var header = new PdfFlowDocumentHeader { TopMargin = 20 };
            header.Content.Add(new PdfFlowTextContent(new PdfFormattedContent("Running header")));
            var footer = new PdfFlowDocumentFooter { BottomMargin = 20 };
            footer.Content.Add(new PdfFlowTextContent(new PdfFormattedContent("Running footer")));
            document.HeadersFooters.MainHeader = header;
            document.HeadersFooters.MainFooter = footer;
            // 500 copies of a five-word phrase give 2,500 words, far more than a page holds, so
            // the second paragraph has to break across pages.
            string filler = string.Join(" ", Enumerable.Repeat("lorem ipsum dolor sit amet", 500));

            document.AddContent(new PdfFlowHeadingContent(new PdfFormattedContent("Chapter one"), 1));
            document.AddContent(new PdfFlowTextContent(new PdfFormattedContent("First paragraph.")));
            document.AddContent(new PdfFlowTextContent(new PdfFormattedContent("Second paragraph " + filler + " second ends.")));
            var table = new PdfFlowTableContent(3) { Border = new PdfPen(PdfRgbColor.Black, 1) };
            // The third cell holds the 2 x 1 PNG, the document's only image; its two-pixel width
            // is checked after reopening.
            table.Rows.AddRowWithCells("A1", "B1", new PdfPngImage(Png()));
            // This cell spans two of the table's three columns, so it and C2 fill the second row.
            var wide = new PdfFlowTableStringCell("AB2 wide") { ColSpan = 2 };
            table.Rows.AddRowWithCells(wide, "C2");
            document.AddContent(table);
            PdfFixedDocument reopened = SaveAndOpen(document, out string ghostscriptText);

            Assert.True(reopened.Pages.Count >= 2);
            Assert.All(reopened.Pages.Cast<PdfPage>(), page => Assert.Contains("Running header", Text(page)));
            Assert.All(reopened.Pages.Cast<PdfPage>(), page => Assert.Contains("Running footer", Text(page)));
            // The running texts are removed before the pages are joined, so a header or footer
            // between two body items cannot affect the order check below.
            string body = string.Concat(reopened.Pages.Cast<PdfPage>().Select(page => Text(page).Replace("Running header", "").Replace("Running footer", "")));
            string[] inOrder = { "Chapter one", "First paragraph.", "Second paragraph lorem", "second ends.", "A1", "B1", "AB2 wide", "C2" };
            // IndexOf gives -1 for any missing item, which the next assert rules out before the
            // order is compared.
            int[] positions = inOrder.Select(text => body.IndexOf(text, StringComparison.Ordinal)).ToArray();
            Assert.DoesNotContain(-1, positions);
            // Positions equal their sorted copy only if the heading, paragraphs and cells came out
            // in the order they were added.
            Assert.Equal(positions.OrderBy(p => p), positions);
            // The tail of the long paragraph is absent from page one, showing that the paragraph
            // was split over pages rather than cut off.
            Assert.DoesNotContain("second ends.", Text(reopened.Pages[0]));
            // The table is added last, so its image is expected on the final page, and exactly one
            // image must come back from that page.
            PdfVisualImage image = Assert.Single(new PdfContentExtractor(reopened.Pages[reopened.Pages.Count - 1]).ExtractImages(false).Cast<PdfVisualImage>());
            Assert.Equal(2, image.Width);
            foreach (string text in new[] { "Chapter one", "AB2 wide", "C2", "Running footer" })
                Assert.Contains(text, ghostscriptText);
        }

        [Fact]
        public void FlowDocumentWithoutContentIsSaved()
        {
            // An empty flow document still saves to a readable PDF, one with zero pages.
            Assert.Equal(0, new PdfFixedDocument(new MemoryStream(TestPdf.Saved(new PdfFlowDocument()))).Pages.Count);
        }

        [Fact]
        public void ContentSplitByABoxGivesTheHeightOfItsParagraph()
        {
            var content = new PdfFormattedContent(string.Join(" ", Enumerable.Repeat("word", 60)));
            content.Paragraphs.Add(new PdfFormattedParagraph("Second paragraph"));

            // Sixty words cannot all fit in a box 100 wide and 40 high; SplitByBox returns the
            // part that does.
            PdfFormattedContent fitted = content.SplitByBox(100, 40);

            // A single height, equal to the whole fitted height, means the fitted part holds only
            // the first paragraph, and the second paragraph's height is not counted.
            Assert.Equal(new[] { fitted.Height }, fitted.ParagraphHeights);
        }

        [Fact]
        public void BatesNumbersStampedOnAnExistingPdfAreReadBack()
        {
            var existing = new PdfFixedDocument(new MemoryStream(TestPdf.Build(new[] { "Exhibit one", "Exhibit two", "Exhibit three" }, flate: true)));
            // Numbers start at 41 and are zero-padded to five digits after the prefix, so the
            // three pages should read ZT-00041, ZT-00042 and ZT-00043.
            var provider = new PdfBatesNumberProvider { Prefix = "ZT-", StartNumber = 41, NumberOfDigits = 5 };

            PdfBatesNumber.WriteBatesNumber(existing, provider, new PdfBatesNumberAppearance { Location = new PdfPoint(400, 750) });
            PdfFixedDocument reopened = SaveAndOpen(existing, out string ghostscriptText);

            Assert.Equal(new[] { "ZT-00041", "ZT-00042", "ZT-00043" }, reopened.Pages.Cast<PdfPage>().Select(PdfBatesNumber.ReadBatesNumber));
            // On the middle page the stamp is extracted as its own line after the page's original
            // text, and each line is trimmed before comparison.
            Assert.Equal(new[] { "Exhibit two", "ZT-00042" }, Text(reopened.Pages[1]).Split('\n').Select(line => line.Trim()));
            Assert.Contains("ZT-00043", ghostscriptText);
        }

        [Fact]
        public void MeasureWithNumberFormatsOnAPageIsReadBack()
        {
            var document = new PdfFixedDocument();
            document.Pages.Add();
            // Precision is set to 100 here, and the assertion below expects that value back as
            // Denominator, with FractionDisplay read as Decimal and both flags false.
            var feet = new PdfNumberFormat { MeasureUnit = "ft", ConversionFactor = 10, Precision = 100 };
            var inches = new PdfNumberFormat { MeasureUnit = "in", ConversionFactor = 12, Denominator = 8, FractionDisplay = PdfFractionDisplay.Fraction, ReduceFraction = true, DisplayMeasureUnitAsPrefix = true };
            // X gets both formats in order while Distance gets only feet; Area is never set, so it
            // reads back as null.
            var measure = new PdfRectilinearMeasure { ScaleRatio = "1 in = 10 ft", X = new PdfNumberFormatCollection { feet, inches }, Distance = new PdfNumberFormatCollection { feet } };
            document.Pages[0].Viewports = new PdfViewportCollection { new PdfViewport { Name = "Plan", Bounds = new PdfStandardRectangle(0, 0, 612, 792), Measure = measure } };

            PdfFixedDocument reopened = SaveAndOpen(document, out _);

            var read = Assert.IsType<PdfRectilinearMeasure>(Assert.Single(reopened.Pages[0].Viewports).Measure);
            Assert.Equal("1 in = 10 ft", read.ScaleRatio);
            // Each format is flattened to one string so that unit, factor, denominator, fraction
            // display and both flags are compared in one assert, in collection order.
            Assert.Equal(new[] { "ft 10 100 Decimal False False", "in 12 8 Fraction True True" },
                read.X.Select(f => $"{f.MeasureUnit} {f.ConversionFactor} {f.Denominator} {f.FractionDisplay} {f.ReduceFraction} {f.DisplayMeasureUnitAsPrefix}"));
            Assert.Equal("ft", Assert.Single(read.Distance).MeasureUnit);
            Assert.Null(read.Area);
        }

        [Fact]
        public void MeasureAndPointDataOfAFormXObjectReadFromAFileAreReadBack()
        {
            // A one-page PDF whose resources name object 5 as form XObject Fm1; the form's
            // dictionary holds a rectilinear measure and cloud point data named LAT and LON, and
            // its stream is empty.
            byte[] pdf = TestPdf.OnePage("0 0 200 200", "/Fm1 Do", "<< /XObject << /Fm1 5 0 R >> >>", TestPdf.Stream(
                "/Type /XObject /Subtype /Form /BBox [0 0 10 10] /Measure << /Type /Measure /Subtype /RL /R (1 in = 10 ft) >> /PtData << /Type /PtData /Subtype /Cloud /Names [/LAT /LON] >>", new byte[0]));
            // The page dictionary is followed by hand down to the form's stream, so the form is
            // built straight from the parsed file.
            var resources = (PdfCosDictionary)new PdfFixedDocument(new MemoryStream(pdf)).Pages[0].CosDictionary["/Resources"];

            var form = new PdfFormXObject((PdfCosStream)((PdfCosDictionary)resources["/XObject"])["/Fm1"]);

            Assert.Equal("1 in = 10 ft", Assert.IsType<PdfRectilinearMeasure>(form.Measure).ScaleRatio);
            // The /LAT and /LON names map to the Latitude and Longitude point types, in array
            // order.
            Assert.Equal(new[] { PdfPointDataType.Latitude, PdfPointDataType.Longitude }, form.PointData.PointTypes);
        }
    }
}
