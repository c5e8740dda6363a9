/*
 * Builds one-page PDFs around a coded image stream, reads them back and compares the decoded
 * pixels with patterns computed in the tests themselves. BuildPdf wraps the image entries and data
 * as object 5, with an optional second stream as object 6. ExtractImage or ImageStream reopen the
 * bytes and pick out that image. PngPixels and TiffPixels save it and read it back as row-major
 * Color arrays. AssertGradient and the checkerboard and symbol expressions describe the expected
 * pixels, and IsBlack turns bilevel output into booleans. Truncated data is expected to raise
 * PdfInvalidDataException, either during extraction or only when the image is saved.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using BitMiracle.LibTiff.Classic;
using Mivoza.Pdf;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Pcl;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// The image codecs of Mivoza.Pdf: a gray, JPEG, CCITT, JBIG2 or JPEG 2000 image of a page comes out as pixels
    /// through PdfContentExtractor.ExtractImages and PdfVisualImage.Save (PNG and TIFF, bilevel TIFF as Group 4, which
    /// PdfTiffImage places again as it was); broken data gives PdfInvalidDataException. The coded images were made
    /// with Debian's tools: an 8x6 red-to-blue gradient (convert -quality 95; opj_compress), a 16x8 checkerboard of
    /// 2x2 squares (convert -compress Group4, and Fax for Group 3), and a JBIG2 page of two symbols from a symbol
    /// dictionary in its globals (Huffman-coded, checked with jbig2dec -e).
    /// </summary>
    public class PdfCodecTests
    {
        private const string Jpeg = "/9j/4AAQSkZJRgABAQAAAQABAAD/2wBDAAIBAQEBAQIBAQECAgICAgQDAgICAgUEBAMEBgUGBgYFBgYGBwkIBgcJBwYGCAsICQoKCgoKBggLDAsKDAkKCgr/2wBDAQICAgICAgUDAwUKBwYHCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgoKCgr/wAARCAAGAAgDAREAAhEBAxEB/8QAFAABAAAAAAAAAAAAAAAAAAAACf/EABsQAAAHAQAAAAAAAAAAAAAAAAABAwUYUZHR/8QAFAEBAAAAAAAAAAAAAAAAAAAACP/EABsRAAAHAQAAAAAAAAAAAAAAAAABAgYYUZHR/9oADAMBAAIRAxEAPwAupDPtK6XQ/YGMm0YfAi5qO6l6XR//2Q==";
        private const string Jpeg2000 = "AAAADGpQICANCocKAAAAFGZ0eXBqcDIgAAAAAGpwMiAAAAAtanAyaAAAABZpaGRyAAAABgAAAAgAAwcHAAAAAAAPY29scgEAAAAAABAAAADEanAyY/9P/1EALwAAAAAACAAAAAYAAAAAAAAAAAAAAAgAAAAGAAAAAAAAAAAAAwcBAQcBAQcBAf9SAAwAAAABAQEEBAAB/1wAB0BASEhQ/2QAJQABQ3JlYXRlZCBieSBPcGVuSlBFRyB2ZXJzaW9uIDIuNS4w/5AACgAAAAAASQAB/5PPtCAI7JtJvYAAH9+AUAzDP3Ss2cDm8fvfgGgBdTlfDJYVR1fIyT6PgKH1AoAMvbMd86H1AoAOPl6O+f/Z";
        /// <summary>
        /// Hex digits for 30 bytes of data that decode to the 16 by 8 checkerboard; Hex turns them
        /// into bytes before they go into the stream.
        /// </summary>
        private const string Group4 = "26b97cbe5fffc3082082082ff8410410410417fe18410410417fc0040040";
        private const string Group3 = "000135df7df7000135df7df700017df7df00017df7df000135df7df7000135df7df700017df7df00017df7df";
        /// <summary>
        /// BuildPdf stores this as object 6, which the JBIG2 tests reach through /JBIG2Globals 6 0
        /// R.
        /// </summary>
        private const string Jbig2Globals = "000000000000000000002500010000000200000002e5cdfc0a23b23a5455a23a4b820b6bffc74104ad24e00200200080";
        private const string Jbig2Page = "00000001300001000000130000001000000008000000000000000001000000000002062000010000002e00000010000000080000000000000000000011000000000002010000000000000000000000000000000000400baa0000000331000100000000";
        /// <summary>
        /// Entries shared by the JPEG and JPEG 2000 tests; AssertGradient expects exactly these 8
        /// by 6 pixels.
        /// </summary>
        private const string Gradient = "/Width 8 /Height 6 /ColorSpace /DeviceRGB /BitsPerComponent 8";
        /// <summary>
        /// One bit per pixel at width 16 gives 2 bytes per row, so 16 bytes for all 8 rows once
        /// decoded.
        /// </summary>
        private const string Bilevel = "/Width 16 /Height 8 /ColorSpace /DeviceGray /BitsPerComponent 1";

        [Fact]
        public void JpegImageGivesItsPixels()
        {
            PdfVisualImage image = ExtractImage(BuildPdf(Gradient + " /Filter /DCTDecode", Convert.FromBase64String(Jpeg)));

            Assert.Equal(PdfVisualImageFormat.Jpeg, image.ImageFormat);
            // JPEG is lossy, so each channel may be off by up to 6 from the exact gradient; the
            // TIFF is made from the same decode and gets the same tolerance.
            AssertGradient(PngPixels(image), 6);
            AssertGradient(TiffPixels(image, Compression.NONE), 6);
        }

        [Fact]
        public void JpegHeaderAndDecodingForRendering()
        {
            // An Exif orientation (6) and an Adobe marker go in after the start of image.
            byte[] jpeg = Convert.FromBase64String(Jpeg);
            byte[] exif = Hex("ffe10022457869660000" + "4d4d002a00000008" + "0001" + "011200030000000100060000" + "00000000");
            byte[] adobe = Hex("ffee000e41646f626500640000000001");
            // The two segments go right after the first two bytes, the start-of-image marker, so
            // the decoder meets them before any segment of the original file.
            jpeg = jpeg.Take(2).Concat(exif).Concat(adobe).Concat(jpeg.Skip(2)).ToArray();

            var header = new JpegDecoder(new MemoryStream(jpeg));
            header.ReadHeader();
            // ReadHeader alone fills these fields: 8 wide, 6 high, 3 components, and orientation 6
            // from the inserted segment.
            Assert.Equal(new[] { 8, 6, 3, 6 }, new[] { header.Width, header.Height, header.ComponentCount, header.Orientation });
            Assert.True(header.HasAdobeMarker);

            PdfCosStream stream = ImageStream(BuildPdf(Gradient + " /Filter /DCTDecode", jpeg));
            // The rendering decode gives ARGB ints. AssertGradient still expects 48 pixels in
            // 8-pixel rows, so the orientation read above must not turn the pixels here.
            var argb = (PdfArgbStream)PdfImageDecoder.Decode(stream, false, false, new PdfImageDecoderContext { DecodeForRendering = true }).ImageStream;
            AssertGradient(argb.Buffer.Select(p => Color.FromArgb(p)).ToArray(), 6);
        }

        [Theory]
        [InlineData("/K -1 /Columns 16 /Rows 8", Group4)]
        [InlineData("/K -1 /Columns 16", Group4)]
        [InlineData("/K 0 /Columns 16 /EncodedByteAlign true", Group3)]
        public void CcittImageGivesItsPixelsAndBilevelTiffIsGroup4(string parameters, string data)
        {
            // /K -1 selects Group 4 coding and /K 0 one-dimensional Group 3 coding. The second
            // case leaves out /Rows and must still yield all 8 rows.
            PdfVisualImage image = ExtractImage(BuildPdf(Bilevel + " /Filter /CCITTFaxDecode /DecodeParms << " + parameters + " >>", Hex(data)));

            // Pixel i sits at x = i % 16, y = i / 16 and is black when x/2 + y/2 is even. So i = 0
            // is black, i = 2 (x 2) is white, i = 16 (row 1) is black and i = 32 (row 2) is white.
            bool[] black = Enumerable.Range(0, 16 * 8).Select(i => (i % 16 / 2 + i / 16 / 2) % 2 == 0).ToArray();
            Assert.Equal(black, PngPixels(image).Select(IsBlack));
            // A bilevel image is expected to leave Save as a TIFF compressed with CCITTFAX4.
            Assert.Equal(black, TiffPixels(image, Compression.CCITTFAX4).Select(IsBlack));
        }

        [Fact]
        public void BilevelTiffSavedByTheLibraryIsPlacedAsItWas()
        {
            var tiff = new MemoryStream();
            // The saved TIFF is the library's own Group 4 output, which is fed back into
            // PdfTiffImage below.
            ExtractImage(BuildPdf(Bilevel + " /Filter /CCITTFaxDecode /DecodeParms << /K -1 /Columns 16 /Rows 8 >>", Hex(Group4))).Save(tiff, PdfVisualImageSaveFormat.Tiff);
            var document = new PdfFixedDocument();
            PdfPage page = document.Pages.Add();
            // The page is as large as the image, and DrawImage fills it, so the rendering is read
            // on the same 16 by 8 grid as the checkerboard.
            page.Width = 16;
            page.Height = 8;
            page.Graphics.DrawImage(new PdfTiffImage(new MemoryStream(tiff.ToArray())), 0, 0, 16, 8);
            byte[] pdf = TestPdf.Saved(document);

            bool[] black = Enumerable.Range(0, 16 * 8).Select(i => (i % 16 / 2 + i / 16 / 2) % 2 == 0).ToArray();
            // TestPdf.Ghostscript is given the saved PDF and "pnggray", and the bytes it returns
            // are opened as a Bitmap.
            using (var rendered = new Bitmap(new MemoryStream(TestPdf.Ghostscript(pdf, "pnggray"))))
                Assert.Equal(black, Enumerable.Range(0, 16 * 8).Select(i => IsBlack(rendered.GetPixel(i % 16, i / 16))));
        }

        [Fact]
        public void GrayImageGivesItsPixels()
        {
            // Row-major 4 by 2 samples; the second row mirrors the first.
            byte[] samples = { 0, 64, 128, 255, 255, 128, 64, 0 };
            PdfVisualImage image = ExtractImage(BuildPdf("/Width 4 /Height 2 /ColorSpace /DeviceGray /BitsPerComponent 8", samples));

            // Only the R channel is compared, and it must equal each sample exactly, with no
            // tolerance as in the JPEG tests.
            Assert.Equal(samples, PngPixels(image).Select(pixel => pixel.R));
            Assert.Equal(samples, TiffPixels(image, Compression.NONE).Select(pixel => pixel.R));
        }

        [Fact]
        public void Jbig2ImageWithGlobalsGivesItsPixels()
        {
            // The page data refers to symbols defined in the globals stream, which BuildPdf places
            // in object 6.
            PdfVisualImage image = ExtractImage(BuildPdf(Bilevel + " /Filter /JBIG2Decode /DecodeParms << /JBIG2Globals 6 0 R >>", Hex(Jbig2Page), Hex(Jbig2Globals)));

            string[] ring = { "011110", "100001", "101101", "101101", "100001", "011110" };
            string[] cross = { "100001", "010010", "001100", "001100", "010010", "100001" };
            bool[] black = Enumerable.Range(0, 16 * 8).Select(i =>
            {
                // y is shifted down by one, so the 6-row symbols fill rows 1 to 6, and rows 0 and
                // 7 stay white.
                int x = i % 16, y = i / 16 - 1;
                // The ring covers x 1 to 6 and the cross x 9 to 14. For i = 18 (x 2, first symbol
                // row), ring[0][1] is '1', so the pixel is black; for i = 17 (x 1), ring[0][0] is
                // '0', so it is white.
                return y >= 0 && y < 6 && (x >= 1 && x < 7 && ring[y][x - 1] == '1' || x >= 9 && x < 15 && cross[y][x - 9] == '1');
            }).ToArray();
            Assert.Equal(black, PngPixels(image).Select(IsBlack));
            // Bilevel JBIG2 output is also expected to be saved as a Group 4 TIFF.
            Assert.Equal(black, TiffPixels(image, Compression.CCITTFAX4).Select(IsBlack));
        }

        [Fact]
        public void Jpeg2000ImageGivesItsPixels()
        {
            // ExtractImages hands JPEG 2000 data on as it is (Save takes it only as Raw); decoding the stream gives
            // the pixels.
            byte[] data = Convert.FromBase64String(Jpeg2000);
            PdfVisualImage image = ExtractImage(BuildPdf(Gradient + " /Filter /JPXDecode", data));
            Assert.Equal(PdfVisualImageFormat.Jpeg2000, image.ImageFormat);
            var raw = new MemoryStream();
            image.Save(raw, PdfVisualImageSaveFormat.Raw);
            // A Raw save must give back the input bytes unchanged.
            Assert.Equal(data, raw.ToArray());

            PdfVisualImage decoded = PdfImageDecoder.ShowTemplate(image.ClearPartition, true);
            // Tolerance 0: the decoded JPEG 2000 pixels must match the gradient exactly.
            AssertGradient(PngPixels(decoded), 0);
            AssertGradient(TiffPixels(decoded, Compression.NONE), 0);
        }

        [Theory]
        [InlineData("jpeg")]
        [InlineData("ccitt")]
        [InlineData("jbig2")]
        [InlineData("jpx")]
        public void BrokenDataGivesPdfInvalidDataException(string codec)
        {
            switch (codec)
            {
                case "jpeg":
                    // The first 250 bytes of the JPEG still extract; the failure is expected only
                    // when Save decodes them.
                    PdfVisualImage jpeg = ExtractImage(BuildPdf(Gradient + " /Filter /DCTDecode", Convert.FromBase64String(Jpeg).Take(250).ToArray()));
                    Assert.Throws<PdfInvalidDataException>(() => jpeg.Save(new MemoryStream(), PdfVisualImageSaveFormat.Png));
                    break;
                case "ccitt":
                    // Only 12 of the 30 bytes are kept, and the error is expected during
                    // extraction itself.
                    Assert.Throws<PdfInvalidDataException>(() => ExtractImage(BuildPdf(Bilevel + " /Filter /CCITTFaxDecode /DecodeParms << /K -1 /Columns 16 /Rows 8 >>", Hex(Group4).Take(12).ToArray())));
                    break;
                case "jbig2":
                    // Without its globals the page refers to a symbol dictionary that is not there.
                    Assert.Throws<PdfInvalidDataException>(() => ExtractImage(BuildPdf(Bilevel + " /Filter /JBIG2Decode", Hex(Jbig2Page))));
                    break;
                case "jpx":
                    // Extraction does not decode JPEG 2000 data, so the decoder is called directly
                    // on the first 150 bytes.
                    byte[] truncated = Convert.FromBase64String(Jpeg2000).Take(150).ToArray();
                    Assert.Throws<PdfInvalidDataException>(() => new Jpeg2000Decoder().Decode(new MemoryStream(truncated), new PdfBlockStream()));
                    break;
            }
        }

        /// <summary>
        /// Expects 48 pixels in row-major order. Red falls and blue rises by 51 per row, and green
        /// stays near 0; row 5 gives R 0 and B 255. The tolerance widens each range on both sides.
        /// </summary>
        private static void AssertGradient(Color[] pixels, int tolerance)
        {
            Assert.Equal(8 * 6, pixels.Length);
            for (int i = 0; i < pixels.Length; i++)
            {
                int y = i / 8;
                Assert.InRange(pixels[i].R, 255 - 51 * y - tolerance, 255 - 51 * y + tolerance);
                Assert.InRange(pixels[i].G, 0, tolerance);
                Assert.InRange(pixels[i].B, 51 * y - tolerance, 51 * y + tolerance);
            }
        }

        /// <summary>
        /// A pixel is black when its channel sum is under 384, that is, when the mean channel is
        /// below 128.
        /// </summary>
        private static bool IsBlack(Color pixel) => pixel.R + pixel.G + pixel.B < 3 * 128;

        [Fact]
        public void FlateWithPngPredictorGivesEachRowOnce()
        {
            // A Sub row and an Up row of a 3x2 gray image.
            byte[] rows = TestPdf.Zlib(new byte[] { 1, 10, 5, 5, 2, 1, 1, 1 });
            // Predictor 12 with /Columns 3 gives rows of one tag byte plus 3 samples. Tag 1 (Sub)
            // adds the byte to the left, so 10, 5, 5 becomes 10, 15, 20. Tag 2 (Up) adds the byte
            // above, so 1, 1, 1 becomes 11, 16, 21.
            PdfCosStream stream = ImageStream(BuildPdf("/Width 3 /Height 2 /ColorSpace /DeviceGray /BitsPerComponent 8 /Filter /FlateDecode /DecodeParms << /Predictor 12 /Columns 3 >>", rows));

            var decoded = new MemoryStream();
            stream.DecodedStream.CopyTo(decoded);
            // Exactly six bytes are expected, so the tag bytes are dropped and no row appears
            // twice.
            Assert.Equal(new byte[] { 10, 15, 20, 11, 16, 21 }, decoded.ToArray());
        }

        [Theory]
        [InlineData("800b6050220c0c8501", "-----A---B")]
        [InlineData("209088644229188e48", "ABCDEFGH")]
        public void LzwStreamGivesAllItsBytesWithOrWithoutAnEndOfDataCode(string codes, string text)
        {
            // The PDF reference's example, ending in the end-of-data code, and eight 9-bit codes without one, whose
            // last code ends on the last byte.
            PdfCosStream stream = ImageStream(BuildPdf("/Width " + text.Length + " /Height 1 /ColorSpace /DeviceGray /BitsPerComponent 8 /Filter /LZWDecode", Hex(codes)));

            var decoded = new MemoryStream();
            stream.DecodedStream.CopyTo(decoded);
            // Latin1 maps each byte to one character, so the text is compared byte for byte.
            Assert.Equal(text, TestPdf.Latin1.GetString(decoded.ToArray()));
        }

        private static PdfVisualImage ExtractImage(byte[] pdf)
        {
            // Each test page draws one image, so any other count fails here before pixels are
            // read.
            PdfVisualImageCollection images = new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0]).ExtractImages(true);
            Assert.Equal(1, images.Count);
            return images[0];
        }

        private static PdfCosStream ImageStream(byte[] pdf)
        {
            // Reads the undecoded image stream straight from the page's /Resources, /XObject, /Im0
            // entry, without going through content extraction.
            var resources = (PdfCosDictionary)new PdfFixedDocument(new MemoryStream(pdf)).Pages[0].CosDictionary["/Resources"];
            return (PdfCosStream)((PdfCosDictionary)resources["/XObject"])["/Im0"];
        }

        private static Color[] PngPixels(PdfVisualImage image)
        {
            var png = new MemoryStream();
            image.Save(png, PdfVisualImageSaveFormat.Png);
            // The PNG is copied into a fresh stream so Bitmap reads it from the start. Pixels are
            // listed row by row, with index i at (i % width, i / width).
            using (var bitmap = new Bitmap(new MemoryStream(png.ToArray())))
                return Enumerable.Range(0, bitmap.Width * bitmap.Height).Select(i => bitmap.GetPixel(i % bitmap.Width, i / bitmap.Width)).ToArray();
        }

        private static Color[] TiffPixels(PdfVisualImage image, Compression compression)
        {
            var tiff = new MemoryStream();
            image.Save(tiff, PdfVisualImageSaveFormat.Tiff);
            // Rewind after Save so LibTiff reads the TIFF from its first byte.
            tiff.Position = 0;
            using (Tiff reader = Tiff.ClientOpen("image.tif", "r", tiff, new TiffStream()))
            {
                // The compression tag is checked before any pixel is read.
                Assert.Equal(compression, (Compression)reader.GetField(TiffTag.COMPRESSION)[0].ToInt());
                int width = reader.GetField(TiffTag.IMAGEWIDTH)[0].ToInt(), height = reader.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
                var raster = new int[width * height];
                // TOPLEFT puts row 0 first, giving the same row-major order as PngPixels.
                Assert.True(reader.ReadRGBAImageOriented(width, height, raster, Orientation.TOPLEFT));
                return raster.Select(p => Color.FromArgb(Tiff.GetR(p), Tiff.GetG(p), Tiff.GetB(p))).ToArray();
            }
        }

        /// <summary>
        /// Two hex digits make one byte; an odd last digit is dropped because the count is
        /// hex.Length / 2.
        /// </summary>
        private static byte[] Hex(string hex) => Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(2 * i, 2), 16)).ToArray();

        /// <summary>
        /// One page that draws the image /Im0 (object 5); a second stream, if given, is object 6.
        /// </summary>
        private static byte[] BuildPdf(string imageEntries, byte[] imageData, byte[] otherStream = null)
        {
            // /Type /XObject /Subtype /Image is put in front of the caller's entries, which supply
            // size, color space, bit depth and filter.
            string image = TestPdf.Stream("/Type /XObject /Subtype /Image " + imageEntries, imageData);
            // The content draws /Im0 scaled to 80 by 60 at (10, 10) on a 100 by 100 page, and the
            // resources name it by reference 5 0 R.
            return TestPdf.OnePage("0 0 100 100", "q 80 0 0 60 10 10 cm /Im0 Do Q", "<< /XObject << /Im0 5 0 R >> >>",
                otherStream == null ? new[] { image } : new[] { image, TestPdf.Stream("", otherStream) });
        }
    }
}
