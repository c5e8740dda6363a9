/*
 * Checks how FontTextDecoder turns the bytes of shown strings into text for font dictionaries
 * built by hand. Decode runs the decoder and joins each glyph's Text, so each test compares one
 * string. A simple font is tested with and without an /Encoding, and a Type0 font gets a ToUnicode
 * CMap with single codes, a range and an array range.
 */
using System.Linq;
using System.Text;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Encodings;
using Mivoza.Pdf.Pcl;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// The font decoder text extraction reads shown strings with: a simple font's encoding (base
    /// encoding plus /Differences through the glyph list) and a Type0 font's ToUnicode CMap.
    /// </summary>
    public class PdfFontDecoderTests
    {
        private static string Decode(PdfCosDictionary font, params byte[] shown)
        {
            var glyphs = new FontTextDecoder(font, new PdfEncodingCollection()).DecodeGlyphs(shown);
            return string.Concat(glyphs.Select(g => g.Text));
        }

        [Fact]
        public void SimpleFontUsesBaseEncodingAndDifferences()
        {
            var differences = new PdfCosArray();
            differences.Add(new PdfCosNumber(65));
            differences.Add(new PdfCosName("/B"));
            differences.Add(new PdfCosName("/quoteright"));
            var encoding = new PdfCosDictionary();
            encoding["/BaseEncoding"] = new PdfCosName("/WinAnsiEncoding");
            encoding["/Differences"] = differences;
            var font = new PdfCosDictionary();
            font["/Subtype"] = new PdfCosName("/Type1");
            font["/Encoding"] = encoding;

            // With Differences [65 /B /quoteright], 0x41 becomes B and 0x42 the right quote, while
            // 0x43, 0x80 and 0xE9 keep WinAnsi's C, euro sign and é.
            Assert.Equal("B\u2019C\u20AC\u00E9", Decode(font, 0x41, 0x42, 0x43, 0x80, 0xE9));

            var standard = new PdfCosDictionary();
            standard["/Subtype"] = new PdfCosName("/Type1");
            // With no /Encoding, 0x27 maps to U+2019, the right single quote, not to an ASCII
            // apostrophe.
            Assert.Equal("it\u2019s", Decode(standard, (byte)'i', (byte)'t', 0x27, (byte)'s'));
        }

        [Fact]
        public void Type0FontUsesToUnicodeCMap()
        {
            string cmap = "/CIDInit /ProcSet findresource begin 12 dict begin begincmap\n1 begincodespacerange <0000> <FFFF> endcodespacerange\n"
                + "2 beginbfchar <0003> <0048> <0010> <00660069> endbfchar\n"
                + "1 beginbfrange <0020> <0022> <0061> endbfrange\n"
                + "1 beginbfrange <0030> <0031> [<0058> <0059>] endbfrange\nendcmap end end";
            var toUnicode = new PdfCosStream();
            toUnicode.InternalStream = new PdfBlockStream();
            byte[] bytes = Encoding.ASCII.GetBytes(cmap);
            toUnicode.InternalStream.Write(bytes, 0, bytes.Length);
            var font = new PdfCosDictionary();
            font["/Subtype"] = new PdfCosName("/Type0");
            font["/ToUnicode"] = toUnicode;

            // The codespace makes codes two bytes wide: 0003 gives H, 0020 to 0022 count up from
            // 0061 to a, b and c, 0010 gives the two letters fi, and 0030 and 0031 take X and Y
            // from the array.
            Assert.Equal("Habcfi" + "XY", Decode(font, 0, 3, 0, 0x20, 0, 0x21, 0, 0x22, 0, 0x10, 0, 0x30, 0, 0x31));
            // Code 0099 has no mapping yet still counts as a glyph, so four bytes with a null
            // encoding collection give two glyphs.
            Assert.Equal(2, new FontTextDecoder(font, null).DecodeGlyphs(new byte[] { 0, 3, 0, 0x99 }).Count);
        }
    }
}
