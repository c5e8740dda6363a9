/*
 * Builds small PDFs from raw objects through the TestPdf helpers, changes them with the library's
 * portfolio, redaction, page-transform, annotation and PDF/A APIs, and checks what comes back.
 * Most tests follow one path: load a one-page PDF from bytes, apply the change, save with
 * TestPdf.Saved, then reopen the bytes with PdfFixedDocument or render them with TestPdf.Rendered
 * and compare pixels through AssertPixel. GreenBlueImage, ColourPage and ConvertedImagePage build
 * the image fixtures. Decoded joins a page's content streams so that operators can be searched as
 * text. Each test builds its own documents and shares nothing with the others.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using Mivoza.Pdf;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Portfolios;
using Mivoza.Pdf.Redaction;
using Mivoza.Pdf.Standards;
using Mivoza.Pdf.Transforms;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// Mivoza.Pdf documents changed and saved: portfolios (files in folders, with attributes), redaction of text
    /// and image areas, colour transforms to gray, CMYK and RGB, image replacement, and PDF/A formatting (the
    /// identification it writes, the errors it reports), and annotations changed after they are made or loaded
    /// (polyline, redaction overlay, rich media lists, 3D background). Each saved PDF is opened again by the
    /// library and read by ghostscript (text with txtwrite, pixels with png16m at 72 dpi, one pixel a point).
    /// </summary>
    public class PdfPortfolioRedactionTests
    {
        // A 2x1 image: a green pixel, then a blue one, in RGB (or CMYK with cmyk).
        private static string GreenBlueImage(bool cmyk)
        {
            // The samples are 8 bits each, so the RGB table holds 2 pixels × 3 components = 6
            // bytes and the CMYK table 2 × 4 = 8 bytes, matching /Width 2 /Height 1.
            return TestPdf.Stream("/Type /XObject /Subtype /Image /Width 2 /Height 1 /ColorSpace " + (cmyk ? "/DeviceCMYK" : "/DeviceRGB") + " /BitsPerComponent 8",
                cmyk ? new byte[] { 255, 0, 255, 0, 255, 255, 0, 0 } : new byte[] { 0, 255, 0, 0, 0, 255 });
        }

        /// <summary>
        /// Bitmap coordinates start at the top-left, while PDF coordinates start at the
        /// bottom-left. On a 200 pt high page, PDF y 70 is therefore bitmap row 200 − 70 = 130.
        /// </summary>
        private static void AssertPixel(Bitmap page, int x, int y, int r, int g, int b)
        {
            Color pixel = page.GetPixel(x, y);
            // Each channel may differ by up to 2 so that small rounding in the renderer does not
            // fail a test. The message gives the actual and expected values.
            Assert.True(Math.Abs(pixel.R - r) <= 2 && Math.Abs(pixel.G - g) <= 2 && Math.Abs(pixel.B - b) <= 2,
                string.Format("pixel {0},{1} is {2} {3} {4}, expected {5} {6} {7}", x, y, pixel.R, pixel.G, pixel.B, r, g, b));
        }

        [Fact]
        public void PortfolioOfTwoFilesInAFolderWithAttributeDefinitionsReadsBack()
        {
            var portfolio = new PdfPortfolio();
            var folder = new PdfPortfolioFolder("Reports");
            portfolio.Folders.Add(folder);
            portfolio.AttributeDefinitions = new PdfPortfolioAttributeDefinitions();
            portfolio.AttributeDefinitions["Author"] = new PdfPortfolioAttributeDefinition { Name = "Author", Type = PdfPortfolioAttributeDefinitionType.String };
            // The dictionary key "Page count" and the definition's Name "Pages" are set to
            // different values on purpose, so that the check at the end can tell which one
            // survived the save.
            portfolio.AttributeDefinitions["Page count"] = new PdfPortfolioAttributeDefinition { Name = "Pages", Type = PdfPortfolioAttributeDefinitionType.Number };
            for (int i = 1; i <= 2; i++)
            {
                // Every item is placed in the same folder, so the reopened portfolio must resolve
                // both items to the single folder it reads back.
                var item = new PdfPortfolioItem { FileName = "q" + i + ".txt", Payload = Encoding.ASCII.GetBytes("quarter " + i), Folder = folder };
                item.Attributes = new PdfPortfolioItemAttributes();
                item.Attributes["Author"] = new PdfCosString("Ann " + i);
                item.Attributes["Page count"] = new PdfCosNumber(i);
                portfolio.Items.Add(item);
            }
            byte[] pdf = TestPdf.Saved(portfolio);

            var back = new PdfPortfolio(new MemoryStream(pdf));
            Assert.Equal("Reports", back.Folders.Single().Name);
            // Each item is flattened to "file|payload|folder|author|count". Items must come back
            // in the order they were added, and the Cos attribute values must print as their plain
            // text and number.
            Assert.Equal(new[] { "q1.txt|quarter 1|Reports|Ann 1|1", "q2.txt|quarter 2|Reports|Ann 2|2" },
                back.Items.Select(item => string.Join("|", item.FileName, Encoding.ASCII.GetString(item.Payload), item.Folder.Name, item.Attributes["Author"], item.Attributes["Page count"])));
            // The keys are sorted so that the comparison does not depend on the dictionary's
            // enumeration order. Each key is paired with the Name and Type of its definition.
            Assert.Equal(new[] { "Author:Author:String", "Page count:Pages:Number" }, back.AttributeDefinitions.Keys.OrderBy(k => k).Select(k => k + ":" + back.AttributeDefinitions[k].Name + ":" + back.AttributeDefinitions[k].Type));
            // Runs ghostscript's txtwrite over the saved bytes. Its return value is not used.
            TestPdf.Ghostscript(pdf, "txtwrite");
        }

        [Fact]
        public void PortfolioItemKeepsItsDatesWhenReopened()
        {
            var portfolio = new PdfPortfolio();
            var date = new DateTime(2020, 1, 2, 3, 4, 5);
            // Both dates are given the same value, built with whole seconds and no fractional
            // part.
            portfolio.Items.Add(new PdfPortfolioItem { FileName = "a.txt", Payload = Encoding.ASCII.GetBytes("a"), CreationDate = date, ModifyDate = date });

            PdfPortfolioItem item = new PdfPortfolio(new MemoryStream(TestPdf.Saved(portfolio))).Items.Single();
            // Both dates are read back from a fresh parse of the saved bytes, not from the object
            // that was saved.
            Assert.Equal(new[] { date, date }, new[] { item.CreationDate, item.ModifyDate });
        }

        [Fact]
        public void RedactionRemovesTheTextAndImagePixelsInItsAreasAndKeepsTheRest()
        {
            // "Hello World" at 20 pt on a 300x200 page, the image drawn at 150,20 as 100x100.
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 300 200",
                "BT /F1 20 Tf 20 150 Td (Hello World) Tj ET q 100 0 0 100 150 20 cm /Im1 Do Q",
                "<< /Font << /F1 5 0 R >> /XObject << /Im1 6 0 R >> >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>", GreenBlueImage(false))));
            // Redaction has to follow this order: BeginRedaction, then one RedactArea call for
            // each region, then ApplyRedaction, which changes the page content.
            var redactor = new PdfContentRedactor(document.Pages[0]);
            redactor.BeginRedaction();
            // PdfVisualRectangle is measured from the top of the page. This area spans x 80–200
            // and y 20–60, which holds the text baseline at 200 − 150 = 50. The test needs "World"
            // inside the area and "Hello" left of it. No type argument is given here, unlike the
            // image call below.
            redactor.RedactArea(new PdfVisualRectangle(80, 20, 120, 40));
            // The area spans x 210–240 and y 90–150 from the top. That is PDF y 50–110, which lies
            // inside the image's blue right half (x 200–250). The green left half (x 150–200) is
            // outside the area.
            redactor.RedactArea(new PdfVisualRectangle(210, 90, 30, 60), null, PdfContentRedactType.Image);
            redactor.ApplyRedaction();
            byte[] pdf = TestPdf.Saved(document);

            var back = new PdfFixedDocument(new MemoryStream(pdf));
            // The text is checked two ways: by the library's own extractor and by ghostscript. The
            // two must agree.
            Assert.Equal("Hello", new PdfContentExtractor(back.Pages[0]).ExtractText().Trim());
            Assert.Equal("Hello", TestPdf.GhostscriptText(pdf).Trim());
            // The decoded content is searched for the literal "World", so the text operator must
            // really be gone and not just painted over.
            Assert.DoesNotContain("World", TestPdf.Latin1.GetString(Decoded(back)));
            Bitmap page = TestPdf.Rendered(pdf);
            // Bitmap (175,130) is PDF (175,70), in the green half and outside the area, so it
            // keeps its colour. Bitmap (225,130) lies inside the area, and the cleared samples
            // render black.
            AssertPixel(page, 175, 130, 0, 255, 0);
            AssertPixel(page, 225, 130, 0, 0, 0);
        }

        [Fact]
        public void RedactionOfAOneBitImageMaskClearsOnlyTheColumnsInItsArea()
        {
            // A 16x1 image mask, all samples 0 (painted), drawn over the whole 160x10 page: a column a 10 pt.
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 160 10", "q 160 0 0 10 0 0 cm /Im1 Do Q",
                "<< /XObject << /Im1 5 0 R >> >>", TestPdf.Stream("/Type /XObject /Subtype /Image /Width 16 /Height 1 /ImageMask true /BitsPerComponent 1", new byte[] { 0, 0 }))));
            // The mask has 16 one-bit samples, so its data is 2 bytes. Stretched over 160 pt, each
            // sample becomes a 10 pt column.
            var redactor = new PdfContentRedactor(document.Pages[0]);
            redactor.BeginRedaction();
            // The area x 30–40 covers only the fourth column, index 3.
            redactor.RedactArea(new PdfVisualRectangle(30, 0, 10, 10), null, PdfContentRedactType.Image);
            redactor.ApplyRedaction();

            Bitmap page = TestPdf.Rendered(TestPdf.Saved(document));
            // x 25 is in column 2 and x 55 in column 5, both still painted in the default black
            // fill. x 35 is in column 3, whose sample is cleared, so the white page shows through.
            AssertPixel(page, 25, 5, 0, 0, 0);
            AssertPixel(page, 35, 5, 255, 255, 255);
            AssertPixel(page, 55, 5, 0, 0, 0);
        }

        [Fact]
        public void RedactionRemovesTextDrawnOnALoadedPage()
        {
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 300 200", "BT /F1 20 Tf 20 150 Td (Hello) Tj ET",
                "<< /Font << /F1 5 0 R >> >>", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")));
            // This adds "Secret" on top of content that was loaded from bytes, so the redaction
            // has to reach both the loaded content and the newly drawn content.
            document.Pages[0].Graphics.DrawString("Secret", new PdfStandardFont(PdfStandardFontFace.Helvetica, 20), new PdfBrush(new PdfRgbColor(0, 0, 0)), 20, 100);
            var redactor = new PdfContentRedactor(document.Pages[0]);
            redactor.BeginRedaction();
            // The area spans y 80–140 from the top. It holds the text drawn at 100 but not the
            // loaded text, whose baseline is at 200 − 150 = 50.
            redactor.RedactArea(new PdfVisualRectangle(0, 80, 300, 60));
            redactor.ApplyRedaction();

            Assert.Equal("Hello", TestPdf.GhostscriptText(TestPdf.Saved(document)).Trim());
        }

        [Fact]
        public void LoadedPolylineWithAnOddVertexCountIsRedrawnWithItsWholePoints()
        {
            // /Vertices holds five numbers: two whole points, (20,20) and (180,180), plus a lone
            // 100 that forms no point.
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 200 200", "", "<< >> /Annots [5 0 R]",
                "<< /Type /Annot /Subtype /PolyLine /F 4 /Rect [0 0 200 200] /C [1 0 0] /Vertices [20 20 180 180 100] >>")));
            ((PdfPolylineAnnotation)document.Pages[0].Annotations[0]).LineWidth = 4;
            // Setting LineWidth on the loaded annotation makes it regenerate its appearance before
            // the save.
            byte[] pdf = TestPdf.Saved(document);

            Assert.Equal(4, ((PdfPolylineAnnotation)new PdfFixedDocument(new MemoryStream(pdf)).Pages[0].Annotations[0]).LineWidth);
            // PdfA point (100,100) lies on the line from (20,20) to (180,180). It renders red (the
            // /C colour) only if the appearance was redrawn from the two whole points despite the
            // odd count.
            AssertPixel(TestPdf.Rendered(pdf), 100, 100, 255, 0, 0);
        }

        [Fact]
        public void RedactionAnnotationGivenANewOverlayPictureShowsItOnRolloverAndDown()
        {
            var document = new PdfFixedDocument();
            var annotation = new PdfRedactionAnnotation();
            document.Pages.Add().Annotations.Add(annotation);
            // A 50×20 form filled with red serves as the new overlay picture.
            var overlay = new PdfFormXObject(50, 20);
            overlay.Graphics.DrawRectangle(new PdfBrush(new PdfRgbColor(255, 0, 0)), 0, 0, 50, 20);
            annotation.OverlayAppearance = overlay;

            var back = (PdfRedactionAnnotation)new PdfFixedDocument(new MemoryStream(TestPdf.Saved(document))).Pages[0].Annotations[0];
            // The appearance dictionary is read from the raw Cos dictionary of the reopened
            // annotation, not through a typed property.
            var appearances = (PdfCosDictionary)back.CosDict["/AP"];
            // /R is the rollover appearance and /D the down appearance. Both must invoke the
            // overlay.
            foreach (string state in new[] { "/R", "/D" })
            {
                var decoded = new MemoryStream();
                ((PdfCosStream)appearances[state]).DecodedStream.WriteTo(decoded);
                // The overlay has to be drawn by name with Do, so the form is expected to be
                // registered under /OverlayAppearance in each appearance's resources.
                Assert.Contains("/OverlayAppearance Do", TestPdf.Latin1.GetString(decoded.ToArray()));
            }
        }

        [Fact]
        public void RichMediaConfigurationInsertedFirstIsTheOneRemovedFirst()
        {
            var content = new PdfRichMediaContent();
            var configurations = new[] { new PdfRichMediaConfiguration(), new PdfRichMediaConfiguration(), new PdfRichMediaConfiguration() };
            content.Configurations.Add(configurations[0]);
            content.Configurations.Add(configurations[1]);
            // Inserting at index 0 puts configurations[2] first, so the RemoveAt(0) that follows
            // removes exactly that item. The underlying Cos array must mirror both edits.
            content.Configurations.Insert(0, configurations[2]);
            content.Configurations.RemoveAt(0);

            var array = (PdfCosArray)content.CosDictionary["/Configurations"];
            // The raw /Configurations array is compared element by element with the wrapped
            // dictionaries of the two configurations that remain.
            Assert.Equal(new[] { configurations[0].CosDictionary, configurations[1].CosDictionary }, Enumerable.Range(0, array.Length).Select(i => array[i]));
        }

        [Fact]
        public void RichMediaFlashFileNamedBeforeAnyPayloadIsKeptThroughASave()
        {
            var document = new PdfFixedDocument();
            var annotation = new PdfRichMediaAnnotation();
            document.Pages.Add().Annotations.Add(annotation);
            // The flash file name is set before any file data exists. The name alone must still be
            // written and read back.
            annotation.FlashFile = "intro.swf";

            var back = (PdfRichMediaAnnotation)new PdfFixedDocument(new MemoryStream(TestPdf.Saved(document))).Pages[0].Annotations[0];
            Assert.Equal("intro.swf", back.FlashFile);
        }

        [Fact]
        public void RichMediaInstanceInsertedFirstIsTheOneReplacedFirst()
        {
            var configuration = new PdfRichMediaConfiguration();
            var instances = new[] { new PdfRichMediaInstance(), new PdfRichMediaInstance(), new PdfRichMediaInstance() };
            configuration.Instances.Add(instances[0]);
            // After Add and then Insert(0), the list holds instances[1] followed by instances[0].
            // The indexer then replaces the first entry.
            configuration.Instances.Insert(0, instances[1]);
            configuration.Instances[0] = instances[2];

            var array = (PdfCosArray)configuration.CosDictionary["/Instances"];
            // The expected order is instances[2] followed by instances[0]. The replaced
            // instances[1] must no longer appear in /Instances.
            Assert.Equal(new[] { instances[2].CosDictionary, instances[0].CosDictionary }, Enumerable.Range(0, array.Length).Select(i => array[i]));
        }

        [Fact]
        public void New3DBackgroundIsOpaqueWhite()
        {
            PdfRgbColor color = new Pdf3DBackground().Color;

            // The default background colour must have all three components at 255.
            Assert.Equal(new byte[] { 255, 255, 255 }, new[] { color.R, color.G, color.B });
        }

        // The page's content streams, decoded, one after the other.
        private static byte[] Decoded(PdfFixedDocument document)
        {
            // This requires /Contents to be an array of streams; a single stream there would not
            // pass the cast.
            var contents = (PdfCosArray)document.Pages[0].ContentStreamContainer["/Contents"];
            var all = new MemoryStream();
            // Each decoded stream is appended in order, so an operator sequence split across
            // streams still reads as one text.
            for (int i = 0; i < contents.Length; i++) ((PdfCosStream)contents[i]).DecodedStream.WriteTo(all);
            return all.ToArray();
        }

        // A 200x100 page: the left half painted red (or CMYK red with cmyk), the right half the
        // image: green and blue (in CMYK too with cmyk).
        private static byte[] ColourPage(bool cmyk)
        {
            // The red rectangle covers x 0–100. The image is stretched over x 100–200, so each of
            // its two pixels is 50 pt wide. The tests sample x 50 for red, x 125 for green and x
            // 175 for blue.
            return TestPdf.OnePage("0 0 200 100", (cmyk ? "0 1 1 0 k" : "1 0 0 rg") + " 0 0 100 100 re f q 100 0 0 100 100 0 cm /Im1 Do Q",
                "<< /XObject << /Im1 5 0 R >> >>", GreenBlueImage(cmyk));
        }

        /// <summary>
        /// Each row gives the colour space the image must end in, followed by three RGB triples:
        /// the expected pixels at x 50, 125 and 175.
        /// </summary>
        [Theory]
        [InlineData("gray", PdfColorSpaceType.Gray, new[] { 54, 54, 54, 184, 184, 184, 18, 18, 18 })]
        [InlineData("cmyk", PdfColorSpaceType.Cmyk, new[] { 237, 28, 36, 0, 166, 80, 46, 48, 146 })]
        [InlineData("rgb", PdfColorSpaceType.Rgb, new[] { 237, 28, 36, 0, 166, 80, 46, 48, 146 })]
        public void ColourPageConvertedRendersInTheTargetColours(string target, PdfColorSpaceType imageColorSpace, int[] pixels)
        {
            // The source page is in CMYK only when the target is RGB. Otherwise it is in RGB, so
            // every transform has a colour space to convert away from.
            var document = new PdfFixedDocument(new MemoryStream(ColourPage(target == "rgb")));
            PdfPageTransform transform = target == "gray" ? new PdfConvertToGrayTransform()
                : target == "cmyk" ? (PdfPageTransform)new PdfConvertToCmykTransform() : new PdfConvertToRgbTransform();
            new PdfPageTransformer(document.Pages[0]).ApplyTransform(transform);
            byte[] pdf = TestPdf.Saved(document);

            var back = new PdfFixedDocument(new MemoryStream(pdf));
            // Single requires the reopened page to hold exactly one image, and that image's colour
            // space must be the target's.
            Assert.Equal(imageColorSpace, new PdfContentExtractor(back.Pages[0]).ExtractImages(false).Cast<PdfVisualImage>().Single().ColorSpace.Type);
            Bitmap page = TestPdf.Rendered(pdf);
            AssertPixel(page, 50, 50, pixels[0], pixels[1], pixels[2]);
            AssertPixel(page, 125, 50, pixels[3], pixels[4], pixels[5]);
            AssertPixel(page, 175, 50, pixels[6], pixels[7], pixels[8]);
        }

        [Fact]
        public void ColourSetAfterACmykOperatorIsConvertedFromCmykToRgb()
        {
            // The operator k makes DeviceCMYK the current fill space, so the four operands of sc
            // that follow are CMYK values. The transform must track that to convert them.
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 200 100", "0 1 1 0 k 0 0 1 0 sc 0 0 100 100 re f", "<< >>")));
            new PdfPageTransformer(document.Pages[0]).ApplyTransform(new PdfConvertToRgbTransform());

            AssertPixel(TestPdf.Rendered(TestPdf.Saved(document)), 50, 50, 255, 242, 0);
        }

        [Fact]
        public void OneBitRgbImageConvertedToGrayKeepsItsPixels()
        {
            // The 2x1 image at one bit a component: green (0 1 0), then blue (0 0 1).
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 200 100", "q 100 0 0 100 100 0 cm /Im1 Do Q", "<< /XObject << /Im1 5 0 R >> >>",
                TestPdf.Stream("/Type /XObject /Subtype /Image /Width 2 /Height 1 /ColorSpace /DeviceRGB /BitsPerComponent 1", new byte[] { 0x44 }))));
            // This converts only images. The expected grays match the 8-bit gray row of the
            // colour-page theory.
            new PdfPageTransformer(document.Pages[0]).ApplyTransform(new PdfConvertImagesToGrayTransform());
            Bitmap page = TestPdf.Rendered(TestPdf.Saved(document));

            AssertPixel(page, 125, 50, 184, 184, 184);
            AssertPixel(page, 175, 50, 18, 18, 18);
        }

        [Fact]
        public void ReplacedImageRendersInPlaceOfTheOldOne()
        {
            var document = new PdfFixedDocument(new MemoryStream(ColourPage(false)));
            var red = new PdfImage();
            // The new image is built by hand. It has one 8-bit RGB pixel, so it needs 3 bytes, and
            // its dictionary entries must agree with that data.
            red.ImageObject.InternalStream = new Mivoza.Pdf.Core.PdfBlockStream();
            red.ImageObject.InternalStream.Write(new byte[] { 255, 0, 0 }, 0, 3);
            red.ImageObject["/Width"] = new PdfCosNumber(1);
            red.ImageObject["/Height"] = new PdfCosNumber(1);
            red.ImageObject["/ColorSpace"] = new PdfCosName("/DeviceRGB");
            red.ImageObject["/BitsPerComponent"] = new PdfCosNumber(8);
            // DecodeOldImage is set so that the event arguments carry the old image, whose Width
            // the handler reads.
            var transform = new PdfReplaceImageTransform { DecodeOldImage = true };
            int oldWidth = 0;
            // The handler records the width of the old image and hands back the red one in its
            // place.
            transform.ReplaceImage += (sender, e) => { oldWidth = e.OldImage.Width; e.NewImage = red; };
            new PdfPageTransformer(document.Pages[0]).ApplyTransform(transform);
            byte[] pdf = TestPdf.Saved(document);

            // A width of 2 shows that the handler ran and saw the original 2×1 image.
            Assert.Equal(2, oldWidth);
            Assert.Equal(1, new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0]).ExtractImages(false).Cast<PdfVisualImage>().Single().Width);
            Bitmap page = TestPdf.Rendered(pdf);
            // The 1×1 replacement is stretched over the whole 100×100 image area, so both former
            // halves render red.
            AssertPixel(page, 125, 50, 255, 0, 0);
            AssertPixel(page, 175, 50, 255, 0, 0);
        }

        [Theory]
        [InlineData("gray", new[] { 184, 184, 184, 18, 18, 18 })]
        [InlineData("cmyk", new[] { 0, 166, 80, 46, 48, 146 })]
        public void UnfilteredInlineImageConvertedRendersInTheTargetColours(string target, int[] pixels)
        {
            // The 2x1 image, green then blue, inline with its bytes as they are (no filter).
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 200 100",
                "q 100 0 0 100 100 0 cm BI /W 2 /H 1 /CS /RGB /BPC 8 ID \u0000\u00ff\u0000\u0000\u0000\u00ff EI Q", "<< >>")));
            // The inline image has no filter, so the transform has to rewrite the raw sample bytes
            // in the content stream itself.
            new PdfPageTransformer(document.Pages[0]).ApplyTransform(target == "gray" ? new PdfConvertToGrayTransform() : (PdfPageTransform)new PdfConvertToCmykTransform());
            Bitmap page = TestPdf.Rendered(TestPdf.Saved(document));

            AssertPixel(page, 125, 50, pixels[0], pixels[1], pixels[2]);
            AssertPixel(page, 175, 50, pixels[3], pixels[4], pixels[5]);
        }

        [Theory]
        [InlineData("rgb", 1, false)]
        [InlineData("rgb", 16, false)]
        [InlineData("cmyk", 2, false)]
        [InlineData("cmyk", 4, true)]
        [InlineData("gray", 4, false)]
        [InlineData("gray", 16, true)]
        [InlineData("images to gray", 4, false)]
        public void ImageOfOtherBitsPerComponentConvertedRendersAsAtEightBits(string target, int bits, bool inline)
        {
            // The 8-bit render serves as the reference. The same image at the given depth must
            // produce the same pixels after conversion.
            Bitmap expected = ConvertedImagePage(target, 8, inline), page = ConvertedImagePage(target, bits, inline);

            foreach (int x in new[] { 125, 175 })
            {
                Color pixel = expected.GetPixel(x, 50);
                AssertPixel(page, x, 50, pixel.R, pixel.G, pixel.B);
            }
        }

        // The 2x1 image, green then blue, in CMYK (in RGB for the CMYK transform) at the bits a component, drawn
        // at 100,0 as 100x100, inline or as /Im1, converted by the target's transform and rendered.
        private static Bitmap ConvertedImagePage(string target, int bits, bool inline)
        {
            // Each component is either fully on (1) or off (0). Non-CMYK targets use a CMYK source
            // with 2 × 4 = 8 components; the CMYK target uses an RGB source with 2 × 3 = 6
            // components.
            int[] on = target == "cmyk" ? new[] { 0, 1, 0, 0, 0, 1 } : new[] { 1, 0, 1, 0, 1, 1, 0, 0 };
            // Each component becomes `bits` copies of one character, giving either the maximum
            // value at that depth or zero. At 4 bits, "1111" is 15.
            string samples = string.Concat(on.Select(s => new string(s == 1 ? '1' : '0', bits)));
            // The bit string is padded to whole bytes. For example, CMYK at 2 bits gives 6 × 2 =
            // 12 bits, which is padded to 16.
            samples = samples.PadRight((samples.Length + 7) / 8 * 8, '0');
            // Every 8-character chunk is parsed in base 2 into a byte. The bytes go through Latin1
            // so that they can sit in the inline content string.
            string data = TestPdf.Latin1.GetString(Enumerable.Range(0, samples.Length / 8).Select(i => Convert.ToByte(samples.Substring(8 * i, 8), 2)).ToArray());
            // The source space is always the opposite of the target, so each case gives the
            // transform something to convert.
            string entries = "/Width 2 /Height 1 /ColorSpace " + (target == "cmyk" ? "/DeviceRGB" : "/DeviceCMYK") + " /BitsPerComponent " + bits;
            var document = new PdfFixedDocument(new MemoryStream(inline
                ? TestPdf.OnePage("0 0 200 100", "q 100 0 0 100 100 0 cm BI " + entries + " ID " + data + " EI Q", "<< >>")
                : TestPdf.OnePage("0 0 200 100", "q 100 0 0 100 100 0 cm /Im1 Do Q", "<< /XObject << /Im1 5 0 R >> >>",
                    TestPdf.Stream("/Type /XObject /Subtype /Image " + entries, TestPdf.Latin1.GetBytes(data)))));
            // Any target that is not "rgb", "cmyk" or "gray" falls through to the images-only gray
            // transform.
            PdfPageTransform transform = target == "rgb" ? new PdfConvertToRgbTransform() : target == "cmyk" ? new PdfConvertToCmykTransform()
                : target == "gray" ? new PdfConvertToGrayTransform() : (PdfPageTransform)new PdfConvertImagesToGrayTransform();
            new PdfPageTransformer(document.Pages[0]).ApplyTransform(transform);
            return TestPdf.Rendered(TestPdf.Saved(document));
        }

        [Theory]
        [InlineData("gray", "", 51)]
        [InlineData("cmyk", "/DeviceCMYK cs", 89)]
        [InlineData("rgb", "/DeviceRGB cs", 51)]
        public void TransformAppliedToASecondPageConvertsItFromTheInitialColours(string target, string colourSpace, int gray)
        {
            // The first page leaves RGB the fill colour space of a state it does not restore; the second fills in
            // its initial DeviceGray.
            PdfPageTransform transform = target == "gray" ? new PdfConvertToGrayTransform()
                : target == "cmyk" ? (PdfPageTransform)new PdfConvertToCmykTransform() : new PdfConvertToRgbTransform();
            PdfFixedDocument document = null;
            // The first content opens a q with no matching Q after setting RGB. The loop keeps
            // only the second document for the checks.
            foreach (string content in new[] { "1 0 0 rg q 0 0 100 100 re f", "0.2 sc 0 0 100 100 re f" })
            {
                document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 200 100", content, "<< >>")));
                new PdfPageTransformer(document.Pages[0]).ApplyTransform(transform);
            }

            // For gray the expected text is empty, which any content contains. For the other
            // targets, an explicit colour-space operator must have been written.
            Assert.Contains(colourSpace, TestPdf.Latin1.GetString(Decoded(document)));
            // For the gray and RGB targets, the 0.2 gray becomes 0.2 × 255 = 51.
            AssertPixel(TestPdf.Rendered(TestPdf.Saved(document)), 50, 50, gray, gray, gray);
        }

        [Theory]
        [InlineData("gray", new[] { 184, 184, 184 })]
        [InlineData("cmyk", new[] { 0, 166, 80 })]
        [InlineData("rgb", new[] { 0, 255, 0 })]
        public void ColourAfterAFormIsConvertedFromTheSpaceItWasSetInBeforeTheForm(string target, int[] green)
        {
            // The form sets gray, which ends with the form; the page's green after it is still in RGB.
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 200 100", "/DeviceRGB cs /Fm1 Do 0 1 0 sc 0 0 100 100 re f",
                "<< /XObject << /Fm1 5 0 R >> >>", TestPdf.Stream("/Type /XObject /Subtype /Form /BBox [0 0 200 100]", TestPdf.Latin1.GetBytes("0.5 g 150 0 50 100 re f")))));
            PdfPageTransform transform = target == "gray" ? new PdfConvertToGrayTransform()
                : target == "cmyk" ? (PdfPageTransform)new PdfConvertToCmykTransform() : new PdfConvertToRgbTransform();
            new PdfPageTransformer(document.Pages[0]).ApplyTransform(transform);

            // The expected greens equal the green pixels of the colour-page theory for each
            // target.
            AssertPixel(TestPdf.Rendered(TestPdf.Saved(document)), 50, 50, green[0], green[1], green[2]);
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void PdfAFormatterSavesADocumentWithItsPdfAIdentification(bool withDocumentInformation)
        {
            var document = new PdfFixedDocument();
            // The 0.5 gray fill is expected to render as 128 at the sampled point.
            document.Pages.Add().Graphics.DrawRectangle(new PdfBrush(new PdfGrayColor(0.5)), 100, 100, 200, 100);
            if (withDocumentInformation) document.DocumentInformation = new PdfDocumentInformation { Title = "Archive" };
            // The packet's own title and creator are kept without document information; with it, the information's are written.
            document.XmpMetadata = new PdfXmpMetadata { Metadata = "<x:xmpmeta xmlns:x=\"adobe:ns:meta/\"><rdf:RDF xmlns:rdf=\"http://www.w3.org/1999/02/22-rdf-syntax-ns#\">" +
                "<rdf:Description rdf:about=\"\" xmlns:dc=\"http://purl.org/dc/elements/1.1/\"><dc:title><rdf:Alt><rdf:li xml:lang=\"x-default\">Minutes</rdf:li></rdf:Alt></dc:title>" +
                "<dc:creator><rdf:Seq><rdf:li>Ana</rdf:li></rdf:Seq></dc:creator></rdf:Description></rdf:RDF></x:xmpmeta>" };
            var stream = new MemoryStream();
            // The format PdfA2b is expected to write part 2 with conformance B into the XMP
            // packet.
            PdfAFormatter.Save(document, stream, PdfAFormat.PdfA2b);

            string metadata = new PdfFixedDocument(new MemoryStream(stream.ToArray())).XmpMetadata.Metadata;
            Assert.Contains("<pdfaid:part>2</pdfaid:part>", metadata);
            Assert.Contains("<pdfaid:conformance>B</pdfaid:conformance>", metadata);
            Assert.Contains(withDocumentInformation ? ">Archive<" : ">Minutes<", metadata);
            // The creator entry must survive only when no document information is set.
            Assert.Equal(!withDocumentInformation, metadata.Contains("<rdf:li>Ana</rdf:li>"));
            AssertPixel(TestPdf.Rendered(stream.ToArray()), 200, 150, 128, 128, 128);
        }

        [Fact]
        public void PdfAFormatterSavesAGrayShadingWithAnRgbOutputIntent()
        {
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 200 100", "/Sh1 sh", "<< /Shading << /Sh1 5 0 R >> >>",
                "<< /ShadingType 2 /ColorSpace /DeviceGray /Coords [0 0 200 0] /Function << /FunctionType 2 /Domain [0 1] /C0 [0] /C1 [1] /N 1 >> >>")));
            var profile = new PdfCosStream();
            // /N 3 declares a three-component profile, which makes this an RGB output intent for
            // the gray shading.
            profile["/N"] = new PdfCosNumber(3);
            var intent = new PdfCosDictionary();
            intent["/S"] = new PdfCosName("/GTS_PDFA1");
            intent["/DestOutputProfile"] = profile;
            var intents = new PdfCosArray();
            intents.Add(intent);
            document.CosDictionary["/OutputIntents"] = intents;
            document.XmpMetadata = new PdfXmpMetadata();
            var stream = new MemoryStream();
            PdfAFormatter.Save(document, stream, PdfAFormat.PdfA2b);

            // The only check is that the save completes and writes some bytes.
            Assert.NotEqual(0, stream.Length);
        }

        [Fact]
        public void PdfAFormatterReportsWhyADocumentCannotBeAndWritesNothing()
        {
            // The document uses an RGB fill, a standard Helvetica font with no font file, and no
            // XMP metadata.
            var document = new PdfFixedDocument(new MemoryStream(TestPdf.OnePage("0 0 200 100", "1 0 0 rg BT /F1 12 Tf 10 50 Td (Hello) Tj ET",
                "<< /Font << /F1 5 0 R >> >>", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>")));
            var stream = new MemoryStream();

            // Assert.Throws requires exactly this exception type. Its ErrorCode marks the whole
            // document as invalid.
            var error = Assert.Throws<PdfAAggregateException>(() => PdfAFormatter.Save(document, stream, PdfAFormat.PdfA1b));
            Assert.Equal(PdfAError.InvalidPdfADocument, error.ErrorCode);
            // The inner errors must arrive in this order, one for each problem.
            Assert.Equal(new[] { PdfAError.DocumentMetadataIsMissing, PdfAError.RgbCmykMixIsNotAllowed, PdfAError.StandardPdfFontIsNotAllowed },
                error.InnerExceptions.Select(e => e.ErrorCode).ToArray());
            // A failed validation must leave the output stream empty.
            Assert.Equal(0, stream.Length);
        }
    }
}
