/*
 * Draws text and images onto pages with Mivoza.Pdf, then checks the saved bytes by reopening them
 * with the library and by running ghostscript. Ghostscript is read either as text lines or as a
 * rendered page whose pixels are sampled. Picture, Tiff and Group3Tiff build image files in
 * memory, so each image test knows which colour should land where. AssertColor compares pixels
 * with a tolerance because compression and rendering shift colours. Further tests cover the text
 * engine's wrapping, shading domains, standard and composite font details taken from existing
 * pages, and inline image data read back as raw samples.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Mivoza.Pdf;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Graphics.Text;
using Xunit;
using LibTiff = BitMiracle.LibTiff.Classic;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// Mivoza.Pdf fonts, images and page drawing: text in TrueType (Unicode and ANSI) and Type 3 fonts, JPEG, PNG,
    /// TIFF, raw and colour-masked images, text wrapped by the text engine and a page's operators rewritten through
    /// PdfContentStream. Each saved file is opened again by the library and read by ghostscript (text with
    /// txtwrite, pixels with png16m at 72 dpi: one pixel a point, from the top left as the page draws).
    /// </summary>
    public class PdfFontImageTests
    {
        private static readonly PdfBrush Black = new PdfBrush(new PdfRgbColor(0, 0, 0));

        private static string[] GhostscriptLines(byte[] pdf)
        {
            // Splits ghostscript's output into lines, trims them and drops empty ones, so tests
            // can compare exact line arrays.
            return TestPdf.GhostscriptText(pdf).Split('\n').Select(l => l.Trim()).Where(l => l.Length > 0).ToArray();
        }

        private static void AssertColor(Bitmap page, int x, int y, Color expected)
        {
            Color pixel = page.GetPixel(x, y);
            // Each channel may be off by up to 39, which allows for JPEG artefacts and edge
            // smoothing while still telling red, blue, green, white and black apart.
            Assert.True(Math.Abs(pixel.R - expected.R) < 40 && Math.Abs(pixel.G - expected.G) < 40 && Math.Abs(pixel.B - expected.B) < 40,
                "pixel " + x + "," + y + " is " + pixel + ", not " + expected);
        }

        private static string RepositoryFile(string path)
        {
            // Walks up from the test assembly's folder until the relative path exists under some
            // ancestor; reaching the root without a match throws FileNotFoundException.
            for (var dir = new DirectoryInfo(Path.GetDirectoryName(typeof(PdfFontImageTests).Assembly.Location)); dir != null; dir = dir.Parent)
                if (File.Exists(Path.Combine(dir.FullName, path)))
                    return Path.Combine(dir.FullName, path);
            throw new FileNotFoundException(path);
        }

        /// <summary>
        /// A 40 x 40 picture: red on the left half, blue on the right half; with alpha the blue half is transparent.
        /// </summary>
        private static byte[] Picture(ImageFormat format, bool alpha = false)
        {
            using (var bitmap = new Bitmap(40, 40, alpha ? PixelFormat.Format32bppArgb : PixelFormat.Format24bppRgb))
            {
                for (int y = 0; y < 40; y++)
                    for (int x = 0; x < 40; x++)
                        bitmap.SetPixel(x, y, x < 20 ? Color.Red : alpha ? Color.FromArgb(0, 0, 0, 255) : Color.Blue);
                var stream = new MemoryStream();
                bitmap.Save(stream, format);
                return stream.ToArray();
            }
        }

        [Fact]
        public void TextInUnicodeAndAnsiTrueTypeFontsOnTwoPages()
        {
            var document = new PdfFixedDocument();
            // The Unicode font is read from a fixed system path, so the test needs that font
            // installed.
            var unicode = new PdfUnicodeTrueTypeFont(File.OpenRead("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"), 24, true);
            var ansi = new PdfAnsiTrueTypeFont(File.OpenRead(RepositoryFile("010_ZenbetraWindowsForms/src/Aprecu_Font_Files/Lato-Regular.ttf")), 24, true);
            document.Pages.Add().Graphics.DrawString("Unicode Ωmega text", unicode, Black, 50, 100);
            // The ANSI font writes WinAnsiEncoding, whose codes 0x80 to 0x9F hold € – “ ” • ™ ….
            document.Pages.Add().Graphics.DrawString("Ansi café: 1) € – “text” • ™ …", ansi, Black, 50, 100);

            byte[] pdf = TestPdf.Saved(document);

            // Both the library's page text and ghostscript's lines must match, one string per
            // page, including the Greek letter and the WinAnsi symbols.
            Assert.Equal(new[] { "Unicode Ωmega text", "Ansi café: 1) € – “text” • ™ …" }, TestPdf.PageTexts(new PdfFixedDocument(new MemoryStream(pdf))));
            Assert.Equal(new[] { "Unicode Ωmega text", "Ansi café: 1) € – “text” • ™ …" }, GhostscriptLines(pdf));
            // For each reopened page, takes the first entry of its /Resources /Font dictionary,
            // since each page draws with one font.
            var fonts = new PdfFixedDocument(new MemoryStream(pdf)).Pages.Cast<PdfPage>()
                .Select(p => ((PdfCosDictionary)p.CosDictionary["/Resources"])["/Font"] as PdfCosDictionary)
                .Select(f => (PdfCosDictionary)f[f.Keys[0]]).ToArray();
            // Both fonts are embedded: the Unicode one as a Type0 font, the ANSI one as a simple TrueType font.
            Assert.Equal(new[] { "/Type0", "/TrueType" }, fonts.Select(f => f.GetKeyValueAsString("/Subtype", "")));
            // The Type0 font's embedded program hangs under its first descendant font's
            // descriptor, not under the Type0 dictionary itself.
            var cidFont = (PdfCosDictionary)((PdfCosArray)fonts[0]["/DescendantFonts"])[0];
            Assert.NotNull(((PdfCosDictionary)cidFont["/FontDescriptor"])["/FontFile2"]);
            Assert.NotNull(((PdfCosDictionary)fonts[1]["/FontDescriptor"])["/FontFile2"]);
        }

        [Fact]
        public void Type3FontWithTwoGlyphs()
        {
            // The 0.001 matrix turns 1000 glyph units into one text unit, so at size 100 each
            // 1000-unit glyph is 100 points square.
            var font = new PdfType3Font("Boxes") { FontMatrix = new PdfMatrix(0.001, 0, 0, 0.001, 0, 0), FontBBox = new PdfStandardRectangle(0, 0, 1000, 1000) };
            var widths = new double[256];
            // Widths are indexed by character code; only A and B get advances, 1000 units each, so
            // B starts 100 points to the right of A.
            widths['A'] = widths['B'] = 1000;
            font.Widths = widths;
            // Glyph A fills the upper half of its square, glyph B the lower half (glyph drawings run from the top left).
            var a = new PdfType3Glyph((byte)'A', new PdfSize(1000, 1000), new PdfStandardRectangle(0, 0, 1000, 1000));
            a.Graphics.DrawRectangle(Black, 0, 0, 1000, 500);
            var b = new PdfType3Glyph((byte)'B', new PdfSize(1000, 1000), new PdfStandardRectangle(0, 0, 1000, 1000));
            b.Graphics.DrawRectangle(Black, 0, 500, 1000, 500);
            font.Glyphs.Add(a);
            font.Glyphs.Add(b);
            font.Size = 100;
            var document = new PdfFixedDocument();
            document.Pages.Add().Graphics.DrawString("AB", font, new PdfBrush(new PdfRgbColor(255, 0, 0)), 0, 100);

            byte[] pdf = TestPdf.Saved(document);

            Assert.Equal(new[] { "AB" }, TestPdf.PageTexts(new PdfFixedDocument(new MemoryStream(pdf))));
            using (var page = TestPdf.Rendered(pdf))
            {
                // The baseline is 100 points under the top of the text: A covers 100-150 left, B 150-200 right.
                AssertColor(page, 50, 125, Color.Red);
                // Areas the glyphs did not paint keep the page's white background.
                AssertColor(page, 150, 125, Color.White);
                AssertColor(page, 50, 175, Color.White);
                AssertColor(page, 150, 175, Color.Red);
            }
        }

        [Fact]
        public void JpegPngTiffRawAndColorMaskedImages()
        {
            var raw = new MemoryStream();
            for (int i = 0; i < 16; i++)
                raw.Write(i % 4 < 2 ? new byte[] { 255, 0, 0 } : new byte[] { 0, 0, 255 }, 0, 3);
            // Each call builds a new image over a copy of the bytes, so the plain raw image and
            // the masked one don't share a stream.
            PdfImage Raw()
            {
                var image = new PdfRawImage(new MemoryStream(raw.ToArray())) { Width = 4, Height = 4, BitsPerComponent = 8, ColorSpace = new PdfRgbColorSpace() };
                return image;
            }
            var masked = Raw();
            // A colour mask whose low and high bounds are both pure blue hides the blue pixels,
            // which leaves the right half transparent.
            masked.Mask = new PdfColorMask(new PdfRgbColor(0, 0, 255), new PdfRgbColor(0, 0, 255));
            PdfImage[] images =
            {
                new PdfJpegImage(new MemoryStream(Picture(ImageFormat.Jpeg))),
                new PdfPngImage(new MemoryStream(Picture(ImageFormat.Png, alpha: true))),
                new PdfTiffImage(new MemoryStream(Picture(ImageFormat.Tiff))),
                Raw(),
                masked,
            };
            var document = new PdfFixedDocument();
            PdfPageGraphics graphics = document.Pages.Add().Graphics;
            for (int i = 0; i < images.Length; i++)
            {
                // A green square is drawn under each image so that any hidden part shows green
                // (Color.Lime) in the rendered page.
                graphics.DrawRectangle(new PdfBrush(new PdfRgbColor(0, 255, 0)), 100 * i, 0, 80, 80);
                graphics.DrawImage(images[i], 100 * i, 0, 80, 80);
            }

            byte[] pdf = TestPdf.Saved(document);

            Assert.Single(new PdfFixedDocument(new MemoryStream(pdf)).Pages);
            using (var page = TestPdf.Rendered(pdf))
            {
                // Left half red everywhere; the right half blue, or the green under it where the PNG's alpha or the mask hides it.
                Color[] right = { Color.Blue, Color.Lime, Color.Blue, Color.Blue, Color.Lime };
                for (int i = 0; i < images.Length; i++)
                {
                    // Images are 80 wide and placed every 100 points; 20 past the start lies in
                    // the left half and 60 in the right half, both at mid height.
                    AssertColor(page, 100 * i + 20, 40, Color.Red);
                    AssertColor(page, 100 * i + 60, 40, right[i]);
                }
            }
        }

        /// <summary>
        /// A little-endian TIFF of one 40 x 40 strip.
        /// </summary>
        private static byte[] Tiff(int compression, int predictor, int samplesPerPixel, int photometric, byte[] strip, int bitsPerSample = 8)
        {
            // Each entry is a tag, a field type (3 for short, 4 for long) and a value; the strip
            // offset is 8 because the strip follows the 8-byte header.
            var entries = new System.Collections.Generic.List<int[]>
            {
                new[] { 256, 3, 40 }, new[] { 257, 3, 40 }, new[] { 258, 3, bitsPerSample }, new[] { 259, 3, compression },
                new[] { 262, 3, photometric }, new[] { 273, 4, 8 }, new[] { 277, 3, samplesPerPixel }, new[] { 278, 3, 40 },
                new[] { 279, 4, strip.Length }, new[] { 317, 3, predictor },
            };
            var tiff = new BinaryWriter(new MemoryStream());
            tiff.Write(new byte[] { (byte)'I', (byte)'I', 42, 0 });
            // The last four header bytes point past the strip, where the directory is written.
            tiff.Write(8 + strip.Length);
            tiff.Write(strip);
            tiff.Write((short)entries.Count);
            // Bits per sample of an RGB image are three shorts: they stand after the directory.
            int bitsOffset = 8 + strip.Length + 2 + 12 * entries.Count + 4;
            foreach (int[] entry in entries)
            {
                // Only the bits-per-sample entry of a three-sample image changes: it becomes a
                // count of three shorts stored at bitsOffset instead of an inline value.
                bool bits = entry[0] == 258 && samplesPerPixel == 3;
                tiff.Write((short)entry[0]);
                tiff.Write((short)(bits ? 3 : entry[1]));
                tiff.Write(bits ? 3 : 1);
                // A short goes in the first two bytes of the four-byte value field and is padded
                // with a zero short; a long fills the whole field.
                if (bits) tiff.Write(bitsOffset);
                else if (entry[1] == 3) { tiff.Write((short)entry[2]); tiff.Write((short)0); }
                else tiff.Write(entry[2]);
            }
            // A zero next-directory offset ends the directory chain.
            tiff.Write(0);
            // Three shorts of 8 are always appended; only RGB images point at them, and
            // single-sample files carry them as unused trailing bytes.
            tiff.Write(new short[] { 8, 8, 8 }.SelectMany(BitConverter.GetBytes).ToArray());
            return ((MemoryStream)tiff.BaseStream).ToArray();
        }

        /// <summary>
        /// A Group 3 (1-D) TIFF of 40 bilevel rows of 5 bytes in strips of 16 rows: the last strip holds 8.
        /// </summary>
        private static byte[] Group3Tiff(byte[] bilevel)
        {
            var data = new MemoryStream();
            // LibTiff's writer encodes the strips as CCITT Group 3, and rows per strip is set
            // before the first scanline is written.
            using (LibTiff.Tiff tiff = Mivoza.Pdf.Pcl.CcittFaxDecoder.OpenBilevelWriter(data, 40, 40, LibTiff.Compression.CCITTFAX3))
            {
                tiff.SetField(LibTiff.TiffTag.ROWSPERSTRIP, 16);
                // Forty rows at 16 per strip give strips of 16, 16 and 8 rows.
                for (int y = 0; y < 40; y++)
                    tiff.WriteScanline(bilevel.Skip(5 * y).Take(5).ToArray(), y);
            }

            return data.ToArray();
        }

        [Theory]
        [InlineData("deflate with predictor")]
        [InlineData("group 4")]
        [InlineData("deflate written at save")]
        [InlineData("white-is-zero gray")]
        [InlineData("white-is-zero bilevel")]
        [InlineData("group 3 with a short last strip")]
        public void TiffStrips(string kind)
        {
            // Rows of 20 red and 20 blue pixels; for CCITT and white-is-zero, 20 white (0 samples) and 20 black pixels.
            byte[] rgb = Enumerable.Range(0, 40 * 40).SelectMany(i => i % 40 < 20 ? new byte[] { 255, 0, 0 } : new byte[] { 0, 0, 255 }).ToArray();
            // These are differences for horizontal prediction. Each row starts with red, and at
            // column 20, adding 1,0,255 to 255,0,0 wraps modulo 256 to 0,0,255, which is blue.
            // Zero differences repeat the pixel before.
            byte[] differences = Enumerable.Range(0, 40 * 40).SelectMany(i => i % 40 == 0 ? new byte[] { 255, 0, 0 } : i % 40 == 20 ? new byte[] { 1, 0, 255 } : new byte[3]).ToArray();
            // A row's 5 bytes are 40 one-bit pixels: 20 zero bits, then 20 one bits, because 0x0F
            // begins with four zeros.
            byte[] bilevel = Enumerable.Range(0, 40).SelectMany(i => new byte[] { 0, 0, 0x0F, 0xFF, 0xFF }).ToArray();
            // With white-is-zero, sample 0 is white and 255 is black, which gives the same
            // white-then-black split as the bilevel rows.
            byte[] gray = Enumerable.Range(0, 40 * 40).Select(i => i % 40 < 20 ? (byte)0 : (byte)255).ToArray();
            var bilevelData = new Mivoza.Pdf.Core.PdfBlockStream();
            bilevelData.Write(bilevel, 0, bilevel.Length);
            var group4 = new MemoryStream();
            // The Group 4 data comes from the library's own CCITT encoder, fed the bilevel rows.
            new Mivoza.Pdf.Core.Filters.CcittEncoder(40, 40, bilevelData).Encode().CopyTo(group4);
            // The last branch serves "deflate written at save": deflated RGB rows with no
            // predictor, given to PdfXLTiffImage.
            PdfImage image =
                kind == "deflate with predictor" ? new PdfTiffImage(new MemoryStream(Tiff(8, 2, 3, 2, TestPdf.Zlib(differences)))) :
                kind == "group 4" ? new PdfTiffImage(new MemoryStream(Tiff(4, 1, 1, 0, group4.ToArray(), 1))) :
                kind == "white-is-zero gray" ? new PdfXLTiffImage(new MemoryStream(Tiff(8, 1, 1, 0, TestPdf.Zlib(gray)))) :
                kind == "white-is-zero bilevel" ? new PdfTiffImage(new MemoryStream(Tiff(1, 1, 1, 0, bilevel, 1))) :
                kind == "group 3 with a short last strip" ? new PdfTiffImage(new MemoryStream(Group3Tiff(bilevel))) :
                (PdfImage)new PdfXLTiffImage(new MemoryStream(Tiff(8, 1, 3, 2, TestPdf.Zlib(rgb))));
            var document = new PdfFixedDocument();
            document.Pages.Add().Graphics.DrawImage(image, 0, 0, 80, 80);

            byte[] pdf = TestPdf.Saved(document);

            Assert.Single(new PdfFixedDocument(new MemoryStream(pdf)).Pages);
            using (var page = TestPdf.Rendered(pdf))
            {
                // Deflate kinds hold red and blue halves; every other kind holds white and black.
                AssertColor(page, 20, 40, kind.StartsWith("deflate") ? Color.Red : Color.White);
                AssertColor(page, 60, 40, kind.StartsWith("deflate") ? Color.Blue : Color.Black);
            }
        }

        [Fact]
        public void TextEngineWrapsTextIntoABox()
        {
            var font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 12);
            const string text = "The quick brown fox jumps over the lazy dog and keeps running far away";

            PdfTextLineCollection lines = PdfTextEngine.WrapString(text, font, 150);

            Assert.Equal(new[] { "The quick brown fox jumps", "over the lazy dog and", "keeps running far away" }, lines.Select(l => l.Text));
            Assert.All(lines, l => Assert.InRange(l.Rectangle.Width, 100, 150));
            // Three lines at 12 points each give 36.
            Assert.Equal(36, PdfTextEngine.GetStringHeight(text, font, 150));
            // A box 30 high holds two 12-point lines but not a third, so only the first two lines'
            // text comes back, trailing space included.
            Assert.Equal("The quick brown fox jumps over the lazy dog and ", PdfTextEngine.GetStringInBox(text, font, 150, 30));
            var document = new PdfFixedDocument();
            PdfPageGraphics graphics = document.Pages.Add().Graphics;
            for (int i = 0; i < lines.Count; i++)
                graphics.DrawString(lines[i].Text, font, Black, 50, 100 + i * lines[i].Rectangle.Height);
            byte[] pdf = TestPdf.Saved(document);
            // The library's extractor joins the page's three lines with no separator, giving one
            // string.
            Assert.Equal(new[] { string.Concat(lines.Select(l => l.Text)) }, TestPdf.PageTexts(new PdfFixedDocument(new MemoryStream(pdf))));
            Assert.Equal(lines.Select(l => l.Text), GhostscriptLines(pdf));
        }

        [Fact]
        public void ShadingDomainsWiderThanTheUnitRangeAreKept()
        {
            // ISO 32000 sets no bounds on a shading's Domain; the caller's array stays as given.
            var domain = new double[] { 0, 10, 0, 10 };
            var shading = new PdfFunctionShading { Domain = domain };

            Assert.Equal(new double[] { 0, 10, 0, 10 }, shading.Domain);
            // Checks that the caller's array still holds its values after it is assigned.
            Assert.Equal(new double[] { 0, 10, 0, 10 }, domain);
            Assert.Equal(new double[] { -1, 2 }, new PdfAxialShading { Domain = new double[] { -1, 2 } }.Domain);
            Assert.Equal(new double[] { 0, 5 }, new PdfRadialShading { Domain = new double[] { 0, 5 } }.Domain);
        }

        [Fact]
        public void StandardFontChangedFromACjkFaceToHelvetica()
        {
            // The face is switched after construction, so the base font, widths and encoding
            // checked below must all follow the new face.
            var font = new PdfStandardFont(PdfStandardFontFace.HeiseiMinchoW3, 10) { FontFace = PdfStandardFontFace.Helvetica };
            var document = new PdfFixedDocument();
            document.Pages.Add().Graphics.DrawString("Hello", font, Black, 50, 100);

            byte[] pdf = TestPdf.Saved(document);

            Assert.Equal("/Helvetica", font.CosDictionary.GetKeyValueAsString("/BaseFont", ""));
            // Helvetica's W is 944 units wide, and "Hello" is written in its single-byte encoding.
            Assert.Equal(944, font.GetCharacterWidth('W'));
            Assert.Equal(new[] { "Hello" }, TestPdf.PageTexts(new PdfFixedDocument(new MemoryStream(pdf))));
            Assert.Equal(new[] { "Hello" }, GhostscriptLines(pdf));
        }

        [Fact]
        public void CjkStandardFontResized()
        {
            var font = new PdfStandardFont(PdfStandardFontFace.HeiseiMinchoW3, 10) { Size = 20 };

            // Lines step by the font's height, and the first baseline sits its cap height under the top.
            Assert.Equal(20, font.Height);
            // Doubling the size from 10 to 20 doubles Extra, compared to six decimal places.
            Assert.Equal(2 * new PdfStandardFont(PdfStandardFontFace.HeiseiMinchoW3, 10).Extra, font.Extra, 6);
        }

        [Fact]
        public void SimpleTrueTypeFontLoadedFromAPageEncodesInItsOwnEncoding()
        {
            // The font dictionary names MacRomanEncoding and has no font file.
            byte[] pdf = TestPdf.OnePage("0 0 200 200", "BT /F1 12 Tf (x) Tj ET", "<< /Font << /F1 << /Type /Font /Subtype /TrueType /BaseFont /Arial /Encoding /MacRomanEncoding >> >> >>");
            PdfFont font = new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0]).ExtractContentStreamOperators().OfType<PdfSetTextFontAndSizeOperator>().First().Font;

            // MacRomanEncoding places é at 0x8E, so encoding follows the font's own table rather
            // than WinAnsi, where é is 0xE9.
            Assert.Equal(new byte[] { 0x8E }, font.EncodeString("\u00E9"));
        }

        [Fact]
        public void JustifiedTextInACompositeFontLoadedFromAPage()
        {
            var source = new PdfFixedDocument();
            source.Pages.Add().Graphics.DrawString("Hello world", new PdfUnicodeTrueTypeFont(File.OpenRead("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"), 12, true), Black, 50, 100);
            var page = new PdfFixedDocument(new MemoryStream(TestPdf.Saved(source))).Pages[0];
            // The font of the page's Tf operator is built from its dictionary, with no font file loaded.
            PdfFont font = new PdfContentExtractor(page).ExtractContentStreamOperators().OfType<PdfSetTextFontAndSizeOperator>().First().Font;
            // The size is set by hand before the font is used for layout.
            font.Size = 12;
            var document = new PdfFixedDocument();
            var layout = new PdfStringLayoutOptions { X = 50, Y = 100, Width = 150, Height = 200, HorizontalAlign = PdfStringHorizontalAlign.Justified };

            document.Pages.Add().Graphics.DrawString("Hello world and more", new PdfStringAppearanceOptions { Font = font, Brush = Black }, layout);
            byte[] pdf = TestPdf.Saved(document);

            // The wrapped first line is spread to the box width by an adjustment before its space; the last line is not.
            PdfCosArray[] lines = new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0]).ExtractContentStreamOperators()
                .OfType<PdfShowText2Operator>().Select(op => op.Text).ToArray();
            // The first line's TJ array holds text, an adjustment and text, while the last line is
            // a single string.
            Assert.Equal(new[] { 3, 1 }, lines.Select(l => l.Length));
            // A negative number in a TJ array moves the next glyph right, which widens the space
            // so the line reaches the box width.
            Assert.True(lines[0].GetElementAsNumber(1) < 0);
        }

        [Fact]
        public void PageOperatorsRewrittenThroughContentStream()
        {
            var source = new PdfFixedDocument();
            source.Pages.Add().Graphics.DrawString("Hello world", new PdfStandardFont(PdfStandardFontFace.Helvetica, 12), Black, 50, 100);
            var page = new PdfFixedDocument(new MemoryStream(TestPdf.Saved(source))).Pages[0];
            PdfContentStreamOperatorCollection operators = new PdfContentExtractor(page).ExtractContentStreamOperators();
            var document = new PdfFixedDocument();
            var content = new PdfContentStream(document.Pages.Add().Graphics);

            // The operators are in PDF coordinates; the font operator takes a font of this document.
            content.ResetPdfCoordinateSystem();
            foreach (PdfContentStreamOperator op in operators)
            {
                var fontOperator = op as PdfSetTextFontAndSizeOperator;
                if (fontOperator != null)
                    content.SetTextFontAndSize(new PdfStandardFont(PdfStandardFontFace.Courier, fontOperator.FontSize), fontOperator.FontSize);
                else
                    content.AddOperator(op);
            }
            content.RestoreVisualCoordinateSystem();
            byte[] pdf = TestPdf.Saved(document);

            Assert.Equal(new[] { "Hello world" }, TestPdf.PageTexts(new PdfFixedDocument(new MemoryStream(pdf))));
            Assert.Equal(new[] { "Hello world" }, GhostscriptLines(pdf));
        }

        [Fact]
        public void InlineImageDataBeginningWithANewlineByte()
        {
            // Run-length data of an 11 x 1 gray inline image: its length byte 10, the newline byte, copies the 11 samples
            // after it; the data follows the single space that ends ID.
            byte[] samples = Enumerable.Range(0, 11).Select(i => (byte)(i * 25)).ToArray();
            // The cm matrix stretches the unit image square to 110 by 10 points at 10,10; the byte
            // 0x80 after the samples is the run-length end-of-data mark.
            byte[] pdf = TestPdf.OnePage("0 0 100 100", "q 110 0 0 10 10 10 cm BI /W 11 /H 1 /CS /G /BPC 8 /F /RL ID \n" +
                TestPdf.Latin1.GetString(samples) + "\u0080 EI Q", "<< >>");
            var extractor = new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0]);
            PdfVisualImage[] images =
            {
                extractor.ExtractImages(true).Cast<PdfVisualImage>().Single(),
                extractor.ExtractVisualObjects(true).OfType<PdfImageVisualObject>().Single().Image,
            };

            // Both extraction paths must give the decoded samples unchanged when the image is
            // saved in native format.
            foreach (PdfVisualImage image in images)
            {
                var native = new MemoryStream();
                image.Save(native, PdfVisualImageSaveFormat.Native);
                Assert.Equal(samples, native.ToArray());
            }
        }

        [Fact]
        public void UnfilteredInlineImageGivesItsOwnSamples()
        {
            byte[] samples = { 40, 120, 200 };
            // Without an /F filter, the three bytes after the single space that ends ID are the
            // samples themselves.
            byte[] pdf = TestPdf.OnePage("0 0 100 100", "q 30 0 0 10 10 10 cm BI /W 3 /H 1 /CS /G /BPC 8 ID " +
                TestPdf.Latin1.GetString(samples) + " EI Q", "<< >>");
            PdfVisualImage image = new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0])
                .ExtractImages(true).Cast<PdfVisualImage>().Single();

            var native = new MemoryStream();
            image.Save(native, PdfVisualImageSaveFormat.Native);
            Assert.Equal(samples, native.ToArray());
        }
    }
}
