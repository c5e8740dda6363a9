using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Mivoza.Pdf;
using Mivoza.Pdf.Graphics;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// Mivoza.Pdf barcodes drawn on a page: the bars read back from the page's content stream are
    /// checked against each symbology's own tables (written here from the standards: start/stop
    /// symbols, check digits), the 2D module matrices against ISO/IEC 18004 and 16022 (size, format
    /// information, data regions); ghostscript's rendering is read by zbarimg and dmtxread for the
    /// EAN/Code 128 families and for damaged QR and DataMatrix symbols.
    /// </summary>
    public class PdfBarcodeTests
    {
        // Two-of-five digit code (bars of Industrial/IATA/Interleaved, elements of Matrix 2 of 5).
        private static readonly string[] TwoOfFive = { "nnwwn", "wnnnw", "nwnnw", "wwnnn", "nnwnw", "wnwnn", "nwwnn", "nnnww", "wnnwn", "nwnwn" };

        /// <summary>
        /// Draws the barcode at 0,0 with a module of 1 point, no background and no caption (or the
        /// one given), and returns the rectangles filled in the page's content stream (x, y, width,
        /// height).
        /// </summary>
        private static List<double[]> Fills(PdfBarcode barcode, PdfBarcodeTextPosition caption = PdfBarcodeTextPosition.None)
        {
            barcode.BackgroundColor = null;
            barcode.XDimension = 1;
            if (barcode is Pdf1DBarcode)
                ((Pdf1DBarcode)barcode).BarcodeTextPosition = caption;

            PdfGraphics graphics = new PdfFixedDocument().Pages.Add().Graphics;
            graphics.DrawBarcode(barcode, 0, 0);
            var content = new StreamReader(graphics.ContentStream.DecodedStream, Encoding.ASCII).ReadToEnd();

            var fills = new List<double[]>();
            var points = new List<double>();
            var operands = new List<double>();
            foreach (string token in content.Split((char[])null, StringSplitOptions.RemoveEmptyEntries))
            {
                double number;
                if (double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
                {
                    operands.Add(number);
                    continue;
                }

                if (token == "m" || token == "l")
                    points.AddRange(operands);
                else if (token == "re")
                    points.AddRange(new[] { operands[0], operands[1], operands[0] + operands[2], operands[1] + operands[3] });
                else if (token == "f" && points.Count > 0)
                {
                    var xs = points.Where((v, i) => i % 2 == 0).ToList();
                    var ys = points.Where((v, i) => i % 2 == 1).ToList();
                    fills.Add(new[] { xs.Min(), ys.Min(), xs.Max() - xs.Min(), ys.Max() - ys.Min() });
                    points.Clear();
                }

                operands.Clear();
            }

            return fills.OrderBy(f => f[0]).ThenBy(f => f[1]).ToList();
        }

        /// <summary>
        /// Widths in modules of a 1D barcode's bars and spaces, left to right from the first bar.
        /// </summary>
        private static string Elements(PdfBarcode barcode)
        {
            List<double[]> bars = Fills(barcode);
            var widths = new StringBuilder();
            for (int i = 0; i < bars.Count; i++)
            {
                if (i > 0)
                    widths.Append(Math.Round(bars[i][0] - bars[i - 1][0] - bars[i - 1][2]));
                widths.Append(Math.Round(bars[i][2]));
            }

            return widths.ToString();
        }

        /// <summary>
        /// The symbols' patterns from the table, joined by the intercharacter gap; in "n"/"w"
        /// patterns a wide element is wide modules.
        /// </summary>
        private static string Pattern(Func<char, string> table, string symbols, string gap, int wide = 2)
        {
            return string.Join(gap, symbols.Select(table)).Replace("n", "1").Replace("w", wide.ToString());
        }

        /// <summary>
        /// Dark modules of a 2D barcode, [row, column], quiet zones included.
        /// </summary>
        private static bool[,] Modules(Pdf2DBarcode barcode)
        {
            List<double[]> fills = Fills(barcode);
            var modules = new bool[(int)Math.Round(barcode.Height), (int)Math.Round(barcode.Width)];
            foreach (double[] f in fills)
            {
                for (int y = (int)Math.Round(f[1]); y < Math.Round(f[1] + f[3]); y++)
                {
                    for (int x = (int)Math.Round(f[0]); x < Math.Round(f[0] + f[2]); x++)
                        modules[y, x] = true;
                }
            }

            return modules;
        }

        /// <summary>
        /// Renders the page with ghostscript (pnggray, 300 dpi) and returns what the reader
        /// (zbarimg or dmtxread) reads from it, one symbol a line.
        /// </summary>
        private static string[] Read(PdfFixedDocument document, string reader)
        {
            string png = Path.GetTempFileName();
            try
            {
                File.WriteAllBytes(png, TestPdf.Ghostscript(TestPdf.Saved(document), "pnggray", 300));
                string output = Run(reader, reader == "zbarimg" ? $"-q \"{png}\"" : $"-n -N 1 \"{png}\"");
                return output.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries).OrderBy(s => s).ToArray();
            }
            finally
            {
                File.Delete(png);
            }
        }

        private static string Run(string file, string arguments)
        {
            var start = new ProcessStartInfo(file, arguments) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, StandardOutputEncoding = Encoding.UTF8 };
            using (Process process = Process.Start(start))
            {
                process.ErrorDataReceived += (s, e) => { };
                process.BeginErrorReadLine();
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                return output;
            }
        }

        [Fact]
        public void Code11CarriesCheckSymbolCAndFromTenCharactersK()
        {
            var code11 = new Dictionary<char, string> { { '0', "11112" }, { '1', "21112" }, { '2', "12112" }, { '3', "22111" }, { '4', "11212" }, { '5', "21211" }, { '6', "12211" }, { '7', "11122" }, { '8', "21121" }, { '9', "21111" }, { '-', "11211" }, { '*', "11221" } };

            // "123-45": C = (5 + 4*2 + 10*3 + 3*4 + 2*5 + 1*6) mod 11 = 5; under ten characters, no K.
            Assert.Equal(Pattern(c => code11[c], "*123-455*", "1"), Elements(new PdfCode11Barcode("123-45")));
            // "0123456789": C = 165 mod 11 = 0, K over the eleven characters = 201 mod 11 = 3.
            Assert.Equal(Pattern(c => code11[c], "*012345678903*", "1"), Elements(new PdfCode11Barcode("0123456789")));
            Assert.Throws<ArgumentOutOfRangeException>(() => new PdfCode11Barcode("12A"));
        }

        [Fact]
        public void CodabarIsFramedByStartAAndStopB()
        {
            var codabar = new Dictionary<char, string> { { '0', "1111122" }, { '1', "1111221" }, { '4', "1121121" }, { '5', "2111121" }, { '6', "1211112" }, { 'A', "1122121" }, { 'B', "1212112" } };

            Assert.Equal(Pattern(c => codabar[c], "A40156B", "1"), Elements(new PdfCodabarBarcode("40156")));
            Assert.Throws<ArgumentOutOfRangeException>(() => new PdfCodabarBarcode("4A"));
        }

        [Fact]
        public void TwoOfFiveCodesStartStopPairsAndCheckDigits()
        {
            // Industrial: the digit in bars 3:1 with narrow spaces, start wwn, stop wnw, check digit
            // weights 3,1 from the right: 1234 -> 22 -> 8. IATA: the same digits 2:1, start nn, stop wn.
            Func<char, string> bars = c => string.Join("n", TwoOfFive[c - '0'].Select(e => e.ToString()));
            Assert.Equal(Pattern(c => c == 's' ? "wnwnn" : c == 'e' ? "wnnnw" : bars(c), "s12348e", "n", 3), Elements(new PdfCode25Barcode("1234") { EnableCheckSum = true }));
            Assert.Equal(Pattern(c => c == 's' ? "nnn" : c == 'e' ? "wnn" : bars(c), "s12e", "n"), Elements(new PdfIata25Barcode("12")));

            // Interleaved: an odd count gets a leading 0; each pair draws the first digit in bars and
            // the second in spaces, between start nnnn and stop wnn.
            Func<string, string> pair = p => string.Concat(Enumerable.Range(0, 5).Select(i => TwoOfFive[p[0] - '0'][i] + "" + TwoOfFive[p[1] - '0'][i]));
            Assert.Equal("nnnn" + pair("01") + pair("23") + pair("45") + "wnn", Elements(new PdfCode25InterleavedBarcode("12345")).Replace("1", "n").Replace("3", "w"));

            // Matrix: the five elements alternate bar and space, framed by wnnnn; COOP: its own digit
            // table, start wnw, stop nww.
            Assert.Equal(Pattern(c => c == 's' ? "wnnnn" : TwoOfFive[c - '0'], "s12s", "n"), Elements(new PdfMatrix25Barcode("12")));
            string[] coop = { "wwnnn", "nnnww", "nnwnw", "nnwwn", "nwnnw", "nwnwn", "nwwnn", "wnnnw", "wnnwn", "wnwnn" };
            Assert.Equal(Pattern(c => c == 's' ? "wnw" : c == 'e' ? "nww" : coop[c - '0'], "s12e", "n"), Elements(new PdfCoop25Barcode("12")));

            // Deutsche Post Identcode and Leitcode: weights 4 and 9 from the left, check digit to the next ten.
            Assert.Equal(new[] { '3' }, new PdfIdentcodeBarcode("56310243031").GetCheckSumSymbols());
            Assert.Equal(new[] { '3' }, new PdfLeitcodeBarcode("2104712304504").GetCheckSumSymbols());
            Assert.Throws<ArgumentOutOfRangeException>(() => new PdfIdentcodeBarcode("5631024303"));
        }

        [Fact]
        public void Code39FamilyFullAsciiShiftsAndCode32BaseThirtyTwo()
        {
            var code39 = new Dictionary<char, string> { { '*', "nwnnwnwnn" }, { '+', "nwnnnwnwn" }, { 'A', "wnnnnwnnw" }, { '3', "wnwwnnnnn" }, { 'P', "nnwnwnnwn" }, { 'R', "wnnnnnwwn" }, { 'M', "wnwnnnnwn" }, { '8', "wnnwnnwnn" }, { 'N', "nnnnwnnww" }, { '0', "nnnwwnwnn" } };

            // Lower case goes as + and its capital.
            Assert.Equal(Pattern(c => code39[c], "*+AA*", "n"), Elements(new PdfCode39ExtendedBarcode("aA")));
            // Code 32: 12345678 and its check digit 8 (odd places plus the digit sums of the doubled
            // even places, mod 10) are 123456788 = "3PRM8N" in base 32, six characters, bars 3:1.
            Assert.Equal(Pattern(c => code39[c], "*3PRM8N*", "n", 3), Elements(new PdfCode32Barcode("12345678")));
            Assert.Equal(Pattern(c => code39[c], "*000000*", "n", 3), Elements(new PdfCode32Barcode("00000000")));
            Assert.Throws<ArgumentOutOfRangeException>(() => new PdfCode32Barcode("1234567"));
        }

        [Fact]
        public void Code93FamilyCarriesCheckSymbolsCAndKAndFullAsciiShifts()
        {
            var code93 = new Dictionary<char, string> { { '*', "111141" }, { 'X', "112221" }, { '0', "131112" }, { ' ', "311211" }, { '$', "121221" }, { 'G', "112113" }, { '+', "122211" }, { 'A', "211113" }, { '4', "121113" }, { 'L', "111123" }, { '8', "131211" }, { '|', "1" } };

            // "X0 ": C = (38 + 0*2 + 33*3) mod 47 = 43, the ($) shift; K = (43 + 38*2 + 0 + 33*4) mod 47 = 16, G.
            Assert.Equal(Pattern(c => code93[c], "*X0 $G*|", ""), Elements(new PdfCode93Barcode("X0 ")));
            // Extended "a4": a is (+)A; C = (4 + 10*2 + 46*3) mod 47 = 21, L; K = (21 + 4*2 + 10*3 + 46*4) mod 47 = 8.
            Assert.Equal(Pattern(c => code93[c], "*+A4L8*|", ""), Elements(new PdfCode93ExtendedBarcode("a4")));
            Assert.Throws<ArgumentOutOfRangeException>(() => new PdfCode93Barcode("x"));
        }

        [Fact]
        public void MsiPlesseyBitsWithModElevenCheckAndPharmacodeBars()
        {
            // MSI: start wide bar, each digit four bits (0 = narrow bar wide space, 1 = wide bar narrow
            // space), stop; check weights 2..7 from the right: "1234" -> 30 -> 11 - 8 = 3; "6" -> 12
            // -> 11 - 1 = 10, written as the digits 1 and 0.
            Func<string, string> msi = digits => "21" + string.Concat(digits.Select(d => string.Concat(Convert.ToString(d - '0', 2).PadLeft(4, '0').Select(b => b == '1' ? "21" : "12")))) + "121";
            Assert.Equal(msi("12343"), Elements(new PdfMsiPlesseyBarcode("1234")));
            Assert.Equal(msi("610"), Elements(new PdfMsiPlesseyBarcode("6")));

            // Pharmacode 1234: from the last bar on, an even value draws a wide bar and takes (n - 2) / 2,
            // an odd one a narrow bar and takes (n - 1) / 2.
            Assert.Equal(new double[] { 1, 1, 3, 3, 1, 3, 1, 1, 3, 3 }, Fills(new PdfPharmacodeBarcode("1234")).Select(f => Math.Round(f[2])));
            Assert.Throws<ArgumentOutOfRangeException>(() => new PdfPharmacodeBarcode("2"));
        }

        [Fact]
        public void PostalBarsPlanetDigitsAndKixFourStates()
        {
            // PLANET: a tall frame bar each end, five bars a digit with three tall, check digit to the
            // next ten (digit sum 49 -> 1).
            string[] planet = { "SSTTT", "TTTSS", "TTSTS", "TTSST", "TSTTS", "TSTST", "TSSTT", "STTTS", "STTST", "STSTT" };
            List<double[]> bars = Fills(new PdfPlanetBarcode("40123456789"));
            double tall = bars.Max(b => b[3]);
            Assert.Equal("T" + string.Concat("401234567891".Select(c => planet[c - '0'])) + "T", string.Concat(bars.Select(b => b[3] > tall * 0.75 ? 'T' : 'S')));
            Assert.Throws<ArgumentOutOfRangeException>(() => new PdfPlanetBarcode("401234567890"));

            // KIX (RM4SCC without start, stop and check): a character's row of the 6x6 table sets
            // the two bars with ascenders, its column the two with descenders.
            string[] halves = { "0011", "0101", "0110", "1001", "1010", "1100" };
            const string alphabet = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";
            string expected = string.Concat("1231FZ13XHS".Select(c => string.Concat(Enumerable.Range(0, 4).Select(i =>
                "TDAF"[(halves[alphabet.IndexOf(c) / 6][i] - '0') * 2 + halves[alphabet.IndexOf(c) % 6][i] - '0']))));
            bars = Fills(new PdfKixBarcode("1231FZ13XHS"));
            double top = bars.Min(b => b[1]), bottom = bars.Max(b => b[1] + b[3]);
            Func<double[], bool> up = b => b[1] - top < 0.01, down = b => bottom - b[1] - b[3] < 0.01;
            Assert.Equal(expected, string.Concat(bars.Select(b => up(b) ? (down(b) ? 'F' : 'A') : down(b) ? 'D' : 'T')));
        }

        [Fact]
        public void PostalBarsUnderATopCaptionStartBelowTheTopZoneAndTheCaption()
        {
            // Top zone 3 modules of 1 point, the caption of 10 points, a gap of 1: the bars start at 14.
            Assert.Equal(14, Fills(new PdfPlanetBarcode("40123456789"), PdfBarcodeTextPosition.Top).Min(b => b[1]), 3);
        }

        [Fact]
        public void EanAndCode128FamiliesReadBackWithTheirCheckDigits()
        {
            var document = new PdfFixedDocument();
            PdfGraphics graphics = document.Pages.Add().Graphics;
            var barcodes = new PdfBarcode[]
            {
                new PdfEan13Barcode("400638133393"), new PdfEan8Barcode("9638507"), new PdfIsbnBarcode("306406152"), new PdfIsmnBarcode("023012349"),
                new PdfIssnBarcode("123456700"), new PdfJan13Barcode("1234567890"), new PdfEan128Barcode("09501101020917") { ApplicationIdentifier = "01" },
                new PdfFedExGround96Barcode("961234567890123456789"), new PdfScc14Barcode("1234567890123"), new PdfSscc18Barcode("01234567890123456"),
                new PdfUspsPicBarcode("912345678901234567890"),
            };
            for (int i = 0; i < barcodes.Length; i++)
                graphics.DrawBarcode(barcodes[i], 40 + i % 2 * 280, 30 + i / 2 * 100);

            // zbarimg checks the EAN check digits and the Code 128 check symbol; FedEx adds a mod 10
            // check digit over its last 14 digits (weights 1 and 3: 3) behind FNC1, SCC-14 (AI 01),
            // SSCC-18 (AI 00) and USPS PIC one over their data digits (1, 0 and 3).
            Assert.Equal(new[] { "CODE-128:00012345678901234560", "CODE-128:0109501101020917", "CODE-128:0112345678901231", "CODE-128:9123456789012345678903",
                "CODE-128:9612345678901234567893", "EAN-13:4006381333931", "EAN-13:4912345678904", "EAN-13:9771234567003", "EAN-13:9783064061521", "EAN-13:9790230123495", "EAN-8:96385074" },
                Read(document, "zbarimg"));
        }

        [Fact]
        public void Code128CTakesFnc1AsASymbolOfItsOwnBetweenItsDigitPairs()
        {
            var document = new PdfFixedDocument();
            document.Pages.Add().Graphics.DrawBarcode(new PdfCode128CBarcode("ð0109501101020917ð3103000123"), 40, 30);

            // FNC1 ('ð', value 102) ahead of the first digit pair marks GS1 data; between pairs it
            // reads as the field separator GS.

            Assert.Equal(new[] { "CODE-128:0109501101020917\u001d3103000123" }, Read(document, "zbarimg"));
        }

        [Fact]
        public void UspsPicOfTwentyTwoDigitsShowsItsTextInGroupsOfFour()
        {
            var document = new PdfFixedDocument();
            document.Pages.Add().Graphics.DrawBarcode(new PdfUspsPicBarcode("920123456789012345678"), 40, 30);

            Assert.Equal("9201 2345 6789 0123 4567 80", TestPdf.PageText(new PdfFixedDocument(new MemoryStream(TestPdf.Saved(document))).Pages[0]));
        }

        [Fact]
        public void QrCodeVersionFollowsDataAndLevelAndTheFormatInformationCarriesTheLevel()
        {
            var levels = new[] { PdfQrBarcodeErrorCorrectionLevel.L, PdfQrBarcodeErrorCorrectionLevel.M, PdfQrBarcodeErrorCorrectionLevel.Q, PdfQrBarcodeErrorCorrectionLevel.H };
            foreach (PdfQrBarcodeErrorCorrectionLevel level in levels)
            {
                // "HELLO WORLD" in alphanumeric mode is 74 bits: version 1 (21 modules) holds it up
                // to level Q (104 bits), level H needs version 2 (25 modules).
                bool[,] modules = Modules(new PdfQrBarcode { Data = "HELLO WORLD", ErrorCorrectionLevel = level });
                Assert.Equal(level == PdfQrBarcodeErrorCorrectionLevel.H ? 25 : 21, modules.GetLength(0));

                // Format information around the top left finder: 15 bits, a BCH (15,5) code word
                // masked with 0x5412, whose first two bits give the level (L 01, M 00, Q 11, H 10).
                int format = 0;
                int[][] places = Enumerable.Range(0, 6).Select(i => new[] { i, 8 }).Concat(new[] { new[] { 7, 8 }, new[] { 8, 8 }, new[] { 8, 7 } })
                    .Concat(Enumerable.Range(9, 6).Select(i => new[] { 8, 14 - i })).ToArray();
                for (int i = 0; i < 15; i++)
                    format |= (modules[places[i][0], places[i][1]] ? 1 : 0) << i;
                format ^= 0x5412;
                int remainder = format;
                for (int i = 14; i >= 10; i--)
                    remainder ^= ((remainder >> i) & 1) * (0x537 << (i - 10));
                Assert.Equal(0, remainder);
                Assert.Equal(new[] { 1, 0, 3, 2 }[(int)level], format >> 13);
            }

            // 7089 digits fill version 40 (177 modules) at level L; one more is refused.
            Assert.Equal(177, new PdfQrBarcode { Data = new string('7', 7089), XDimension = 1 }.Width);
            Assert.Throws<PdfBarcodeException>(() => Fills(new PdfQrBarcode { Data = new string('7', 7090) }));
        }

        [Fact]
        public void DataMatrixSizeFollowsTheCodewordsAndEachDataRegionHasItsFinderAndTiming()
        {
            // Digit pairs take one codeword: "123456" is 3 codewords, the 10x10 symbol; "Hello" is 5,
            // the 12x12 one (one-module quiet zones around).
            Assert.Equal(12, new PdfDataMatrixBarcode { Data = "123456", XDimension = 1 }.Width);
            Assert.Equal(14, new PdfDataMatrixBarcode { Data = "Hello", XDimension = 1 }.Width);

            // 8x32: two data regions of 6x14 modules, each framed by a solid left column and bottom
            // row and by alternating top row and right column.
            bool[,] modules = Modules(new PdfDataMatrixBarcode { Data = "ABC", BarcodeSize = DataMatrixBarcodeSize.Rows8Columns32 });
            Assert.Equal(new[] { 10, 34 }, new[] { modules.GetLength(0), modules.GetLength(1) });
            for (int region = 0; region < 2; region++)
            {
                int left = 1 + region * 16;
                for (int i = 0; i < 16; i++)
                {
                    Assert.Equal(i % 2 == 0, modules[1, left + i]);
                    Assert.True(modules[8, left + i]);
                }
                for (int i = 0; i < 8; i++)
                {
                    Assert.True(modules[1 + i, left]);
                    Assert.Equal(i % 2 == 1, modules[1 + i, left + 15]);
                }
            }

            Assert.Throws<PdfBarcodeException>(() => Fills(new PdfDataMatrixBarcode { Data = "ABCD", BarcodeSize = DataMatrixBarcodeSize.Rows10Columns10 }));
            Assert.Throws<PdfBarcodeException>(() => Fills(new PdfDataMatrixBarcode { Data = "12A4", DataEncoding = DataMatrixEncoding.Numeric }));
        }

        [Fact]
        public void DamagedQrAndDataMatrixSymbolsReadBackThroughTheirErrorCorrection()
        {
            var document = new PdfFixedDocument();
            PdfGraphics graphics = document.Pages.Add().Graphics;
            var white = new PdfBrush(new PdfRgbColor(255, 255, 255));

            // QR level H (about 30% of the codewords restorable) and DataMatrix 16x16 (6 of its 24
            // codewords; the digits go in its Numeric encodation, the odd last one alone), each
            // with a block of data modules painted over.
            graphics.DrawBarcode(new PdfQrBarcode { Data = "https://example.org/zenmetro?id=12345", ErrorCorrectionLevel = PdfQrBarcodeErrorCorrectionLevel.H, XDimension = 3 }, 40, 40);
            graphics.DrawRectangle(white, 40 + 3 * 12, 40 + 3 * 12, 3 * 6, 3 * 6);
            graphics.DrawBarcode(new PdfDataMatrixBarcode { Data = "1234567", DataEncoding = DataMatrixEncoding.Numeric, BarcodeSize = DataMatrixBarcodeSize.Rows16Columns16, XDimension = 4 }, 40, 300);
            graphics.DrawRectangle(white, 40 + 4 * 8, 300 + 4 * 8, 4 * 3, 4 * 3);

            Assert.Equal(new[] { "QR-Code:https://example.org/zenmetro?id=12345" }, Read(document, "zbarimg"));
            Assert.Equal(new[] { "1234567" }, Read(document, "dmtxread"));
        }
    }
}
