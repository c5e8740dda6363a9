using System;
using System.Collections.Generic;
using System.Text;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// QR Code symbol encoder (ISO/IEC 18004, model 2). The data goes in one segment, in the
    /// densest mode that holds all of it (numeric, alphanumeric, Kanji for Shift JIS text, else
    /// 8-bit bytes), in the smallest version (1 to 40) that has room for it at the requested error
    /// correction level; the codewords get their Reed-Solomon blocks, are interleaved, placed
    /// around the function patterns and masked with the mask of the lowest penalty.
    /// </summary>
    internal class QrCodeEncoder
    {
        private const string AlphanumericCharacters = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ $%*+-./:";

        // Error correction codewords per block and number of blocks, by level (L, M, Q, H) and
        // version (index 0 unused).
        private static readonly int[][] EccCodewordsPerBlock =
        {
            new[] { 0, 7, 10, 15, 20, 26, 18, 20, 24, 30, 18, 20, 24, 26, 30, 22, 24, 28, 30, 28, 28, 28, 28, 30, 30, 26, 28, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30 },
            new[] { 0, 10, 16, 26, 18, 24, 16, 18, 22, 22, 26, 30, 22, 22, 24, 24, 28, 28, 26, 26, 26, 26, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28, 28 },
            new[] { 0, 13, 22, 18, 26, 18, 24, 18, 22, 20, 24, 28, 26, 24, 20, 30, 24, 28, 28, 26, 30, 28, 30, 30, 30, 30, 28, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30 },
            new[] { 0, 17, 28, 22, 16, 22, 28, 26, 26, 24, 28, 24, 28, 22, 24, 24, 30, 28, 28, 26, 28, 30, 24, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30 },
        };

        private static readonly int[][] ErrorCorrectionBlocks =
        {
            new[] { 0, 1, 1, 1, 1, 1, 2, 2, 2, 2, 4, 4, 4, 4, 4, 6, 6, 6, 6, 7, 8, 8, 9, 9, 10, 12, 12, 12, 13, 14, 15, 16, 17, 18, 19, 19, 20, 21, 22, 24, 25 },
            new[] { 0, 1, 1, 1, 2, 2, 4, 4, 4, 5, 5, 5, 8, 9, 9, 10, 10, 11, 13, 14, 16, 17, 17, 18, 20, 21, 23, 25, 26, 28, 29, 31, 33, 35, 37, 38, 40, 43, 45, 47, 49 },
            new[] { 0, 1, 1, 2, 2, 4, 4, 6, 6, 8, 8, 8, 10, 12, 16, 12, 17, 16, 18, 21, 20, 23, 23, 25, 27, 29, 34, 34, 35, 38, 40, 43, 45, 48, 51, 53, 56, 59, 62, 65, 68 },
            new[] { 0, 1, 1, 2, 4, 4, 4, 5, 6, 8, 8, 11, 11, 16, 16, 18, 16, 19, 21, 25, 25, 25, 34, 30, 32, 35, 37, 40, 42, 45, 48, 51, 54, 57, 60, 63, 66, 70, 74, 77, 81 },
        };

        // Format information bits of each level (L = 01, M = 00, Q = 11, H = 10).
        private static readonly int[] LevelFormatBits = { 1, 0, 3, 2 };

        private enum Mode { Numeric = 1, Alphanumeric = 2, Byte = 4, Kanji = 8 }

        /// <summary>
        /// Encodes bytes in byte mode.
        /// </summary>
        internal QrCodeSymbol DisableActivator(byte[] data, PdfQrBarcodeErrorCorrectionLevel level)
        {
            return Encode(Mode.Byte, data, data.Length, level, -1);
        }

        /// <summary>
        /// Encodes text: digits only in numeric mode, the 45 alphanumeric characters in
        /// alphanumeric mode, Shift JIS double-byte text in Kanji mode, anything else as bytes of
        /// the character set, led by its ECI designator unless it is the default ISO-8859-1.
        /// </summary>
        internal QrCodeSymbol DisableActivator(string data, PdfQrBarcodeErrorCorrectionLevel level, PdfQrBarcodeCharacterSet characterSet)
        {
            bool numeric = true, alphanumeric = true;
            foreach (char c in data)
            {
                numeric &= c >= '0' && c <= '9';
                alphanumeric &= AlphanumericCharacters.IndexOf(c) >= 0;
            }

            if (numeric)
                return Encode(Mode.Numeric, Encoding.ASCII.GetBytes(data), data.Length, level, -1);
            if (alphanumeric)
                return Encode(Mode.Alphanumeric, Encoding.ASCII.GetBytes(data), data.Length, level, -1);

            Encoding encoding;
            int eci;
            switch (characterSet)
            {
                case PdfQrBarcodeCharacterSet.Cp437: encoding = Encoding.GetEncoding(437); eci = 2; break;
                case PdfQrBarcodeCharacterSet.ShiftJIS: encoding = Encoding.GetEncoding(932); eci = 20; break;
                case PdfQrBarcodeCharacterSet.UTF8: encoding = Encoding.UTF8; eci = 26; break;
                default: encoding = Encoding.GetEncoding(28591); eci = -1; break;
            }
            byte[] bytes = encoding.GetBytes(data);

            if (characterSet == PdfQrBarcodeCharacterSet.ShiftJIS && IsKanji(bytes))
                return Encode(Mode.Kanji, bytes, bytes.Length / 2, level, -1);

            return Encode(Mode.Byte, bytes, bytes.Length, level, eci);
        }

        /// <summary>
        /// True when the bytes are all Shift JIS double-byte characters of the Kanji mode ranges
        /// (0x8140 to 0x9FFC and 0xE040 to 0xEBBF).
        /// </summary>
        private static bool IsKanji(byte[] bytes)
        {
            if (bytes.Length == 0 || bytes.Length % 2 != 0)
                return false;

            for (int i = 0; i < bytes.Length; i += 2)
            {
                int code = bytes[i] << 8 | bytes[i + 1];
                if (!((code >= 0x8140 && code <= 0x9FFC) || (code >= 0xE040 && code <= 0xEBBF)) || bytes[i + 1] < 0x40 || bytes[i + 1] == 0x7F)
                    return false;
            }

            return true;
        }

        private static int CharacterCountBits(Mode mode, int version)
        {
            int group = version <= 9 ? 0 : version <= 26 ? 1 : 2;
            switch (mode)
            {
                case Mode.Numeric: return new[] { 10, 12, 14 }[group];
                case Mode.Alphanumeric: return new[] { 9, 11, 13 }[group];
                case Mode.Byte: return new[] { 8, 16, 16 }[group];
                default: return new[] { 8, 10, 12 }[group];
            }
        }

        /// <summary>
        /// Modules left for data and error correction once the function patterns (and, from
        /// version 7, the version information) are placed.
        /// </summary>
        private static int RawDataModules(int version)
        {
            int result = (16 * version + 128) * version + 64;
            if (version >= 2)
            {
                int alignmentCount = version / 7 + 2;
                result -= (25 * alignmentCount - 10) * alignmentCount - 55;
                if (version >= 7)
                    result -= 36;
            }

            return result;
        }

        private static int DataCodewords(int version, int level)
        {
            return RawDataModules(version) / 8 - EccCodewordsPerBlock[level][version] * ErrorCorrectionBlocks[level][version];
        }

        private QrCodeSymbol Encode(Mode mode, byte[] data, int characterCount, PdfQrBarcodeErrorCorrectionLevel errorCorrectionLevel, int eci)
        {
            int level = (int)errorCorrectionLevel;
            int eciBits = eci < 0 ? 0 : 12;

            // The payload after the mode indicator and the count.
            var payload = new List<bool>();
            switch (mode)
            {
                case Mode.Numeric:
                    for (int i = 0; i < data.Length; i += 3)
                    {
                        int n = Math.Min(3, data.Length - i);
                        AppendBits(payload, int.Parse(Encoding.ASCII.GetString(data, i, n)), n * 3 + 1);
                    }
                    break;
                case Mode.Alphanumeric:
                    for (int i = 0; i < data.Length; i += 2)
                    {
                        int first = AlphanumericCharacters.IndexOf((char)data[i]);
                        if (i + 1 < data.Length)
                            AppendBits(payload, first * 45 + AlphanumericCharacters.IndexOf((char)data[i + 1]), 11);
                        else
                            AppendBits(payload, first, 6);
                    }
                    break;
                case Mode.Kanji:
                    for (int i = 0; i < data.Length; i += 2)
                    {
                        int code = (data[i] << 8 | data[i + 1]) - (data[i] <= 0x9F ? 0x8140 : 0xC140);
                        AppendBits(payload, (code >> 8) * 0xC0 + (code & 0xFF), 13);
                    }
                    break;
                default:
                    foreach (byte b in data)
                        AppendBits(payload, b, 8);
                    break;
            }

            int version = 1;
            for (; version <= 40; version++)
            {
                int countBits = CharacterCountBits(mode, version);
                if (characterCount < 1 << countBits && eciBits + 4 + countBits + payload.Count <= DataCodewords(version, level) * 8)
                    break;
            }

            if (version > 40)
                throw new PdfBarcodeException("The data is too long to be encoded as a QR code at this error correction level.");

            var bits = new List<bool>();
            if (eci >= 0)
            {
                // ECI mode indicator 0111 and a one-byte designator.
                AppendBits(bits, 7, 4);
                AppendBits(bits, eci, 8);
            }
            AppendBits(bits, (int)mode, 4);
            AppendBits(bits, characterCount, CharacterCountBits(mode, version));
            bits.AddRange(payload);

            // Terminator of up to four zero bits, zero bits to the byte boundary, then the
            // alternating pad codewords 0xEC and 0x11.
            int capacityBits = DataCodewords(version, level) * 8;
            AppendBits(bits, 0, Math.Min(4, capacityBits - bits.Count));
            AppendBits(bits, 0, (8 - bits.Count % 8) % 8);
            for (int pad = 0xEC; bits.Count < capacityBits; pad ^= 0xEC ^ 0x11)
                AppendBits(bits, pad, 8);

            var codewords = new byte[bits.Count / 8];
            for (int i = 0; i < bits.Count; i++)
            {
                if (bits[i])
                    codewords[i >> 3] |= (byte)(0x80 >> (i & 7));
            }

            return new QrCodeSymbol(version, level, AddErrorCorrection(codewords, version, level));
        }

        private static void AppendBits(List<bool> bits, int value, int count)
        {
            for (int i = count - 1; i >= 0; i--)
                bits.Add(((value >> i) & 1) != 0);
        }

        /// <summary>
        /// Splits the data codewords into the version's blocks (the shorter blocks first), adds
        /// each block's Reed-Solomon codewords and interleaves data then error correction
        /// codewords, block by block.
        /// </summary>
        private static byte[] AddErrorCorrection(byte[] data, int version, int level)
        {
            int blockCount = ErrorCorrectionBlocks[level][version];
            int eccLength = EccCodewordsPerBlock[level][version];
            int rawCodewords = RawDataModules(version) / 8;
            int shortBlockCount = blockCount - rawCodewords % blockCount;
            int shortBlockLength = rawCodewords / blockCount;

            var dataBlocks = new byte[blockCount][];
            var eccBlocks = new byte[blockCount][];
            for (int i = 0, k = 0; i < blockCount; i++)
            {
                int length = shortBlockLength - eccLength + (i < shortBlockCount ? 0 : 1);
                dataBlocks[i] = new byte[length];
                Array.Copy(data, k, dataBlocks[i], 0, length);
                k += length;
                eccBlocks[i] = ReedSolomonRemainder(dataBlocks[i], eccLength);
            }

            var result = new List<byte>(rawCodewords);
            for (int i = 0; i <= shortBlockLength - eccLength; i++)
            {
                foreach (byte[] block in dataBlocks)
                {
                    if (i < block.Length)
                        result.Add(block[i]);
                }
            }

            for (int i = 0; i < eccLength; i++)
            {
                foreach (byte[] block in eccBlocks)
                    result.Add(block[i]);
            }

            return result.ToArray();
        }

        /// <summary>
        /// Product in GF(256) with the QR field polynomial x^8 + x^4 + x^3 + x^2 + 1.
        /// </summary>
        private static int Multiply(int x, int y)
        {
            int z = 0;
            for (int i = 7; i >= 0; i--)
            {
                z = (z << 1) ^ ((z >> 7) * 0x11D);
                z ^= ((y >> i) & 1) * x;
            }

            return z;
        }

        /// <summary>
        /// Error correction codewords: the remainder of the data polynomial times x^n divided by
        /// the generator polynomial (x - 1)(x - a)...(x - a^(n-1)).
        /// </summary>
        private static byte[] ReedSolomonRemainder(byte[] data, int degree)
        {
            // Generator coefficients, highest power first, the leading 1 left out.
            var generator = new int[degree];
            generator[degree - 1] = 1;
            for (int i = 0, root = 1; i < degree; i++, root = Multiply(root, 2))
            {
                for (int j = 0; j < degree; j++)
                {
                    generator[j] = Multiply(generator[j], root);
                    if (j + 1 < degree)
                        generator[j] ^= generator[j + 1];
                }
            }

            var remainder = new int[degree];
            foreach (byte b in data)
            {
                int factor = b ^ remainder[0];
                Array.Copy(remainder, 1, remainder, 0, degree - 1);
                remainder[degree - 1] = 0;
                for (int j = 0; j < degree; j++)
                    remainder[j] ^= Multiply(generator[j], factor);
            }

            var result = new byte[degree];
            for (int i = 0; i < degree; i++)
                result[i] = (byte)remainder[i];

            return result;
        }

        internal static int[] AlignmentPatternPositions(int version)
        {
            if (version == 1)
                return new int[0];

            int count = version / 7 + 2;
            int step = (version * 8 + count * 3 + 5) / (count * 4 - 4) * 2;
            var result = new int[count];
            result[0] = 6;
            for (int i = count - 1, position = version * 4 + 10; i >= 1; i--, position -= step)
                result[i] = position;

            return result;
        }

        internal static int FormatBits(int level, int mask)
        {
            int data = LevelFormatBits[level] << 3 | mask;
            int remainder = data;
            for (int i = 0; i < 10; i++)
                remainder = (remainder << 1) ^ ((remainder >> 9) * 0x537);

            return (data << 10 | remainder) ^ 0x5412;
        }
    }

    /// <summary>
    /// A QR Code symbol: its square module matrix (rows of columns; 0 is a dark module, 1 a light
    /// one), without the quiet zone.
    /// </summary>
    internal class QrCodeSymbol
    {
        private readonly int version;
        private readonly int size;
        private readonly bool[,] dark;
        private readonly bool[,] function;
        private readonly sbyte[][] modules;

        internal QrCodeSymbol(int version, int level, byte[] codewords)
        {
            this.version = version;
            size = version * 4 + 17;
            dark = new bool[size, size];
            function = new bool[size, size];

            DrawFunctionPatterns(level);
            PlaceCodewords(codewords);

            // The mask of the lowest penalty is kept; masking twice undoes it.
            int bestMask = 0;
            int lowestPenalty = int.MaxValue;
            for (int mask = 0; mask < 8; mask++)
            {
                ApplyMask(mask);
                DrawFormatBits(level, mask);
                int penalty = Penalty();
                if (penalty < lowestPenalty)
                {
                    bestMask = mask;
                    lowestPenalty = penalty;
                }
                ApplyMask(mask);
            }

            ApplyMask(bestMask);
            DrawFormatBits(level, bestMask);

            modules = new sbyte[size][];
            for (int y = 0; y < size; y++)
            {
                modules[y] = new sbyte[size];
                for (int x = 0; x < size; x++)
                    modules[y][x] = (sbyte)(dark[y, x] ? 0 : 1);
            }
        }

        /// <summary>
        /// Rows of modules (the symbol's height in modules).
        /// </summary>
        internal int DisconnectEditor()
        {
            return size;
        }

        /// <summary>
        /// Columns of modules (the symbol's width in modules).
        /// </summary>
        internal int QuoteOptions()
        {
            return size;
        }

        /// <summary>
        /// The module matrix, indexed [row][column]: 0 for a dark module, 1 for a light one.
        /// </summary>
        internal sbyte[][] CleanWindow()
        {
            return modules;
        }

        private void SetFunction(int x, int y, bool isDark)
        {
            dark[y, x] = isDark;
            function[y, x] = true;
        }

        private void DrawFunctionPatterns(int level)
        {
            // Timing patterns on row 6 and column 6.
            for (int i = 0; i < size; i++)
            {
                SetFunction(6, i, i % 2 == 0);
                SetFunction(i, 6, i % 2 == 0);
            }

            // Finder patterns with their separators in three corners.
            foreach (int[] corner in new[] { new[] { 3, 3 }, new[] { size - 4, 3 }, new[] { 3, size - 4 } })
            {
                for (int dy = -4; dy <= 4; dy++)
                {
                    for (int dx = -4; dx <= 4; dx++)
                    {
                        int x = corner[0] + dx, y = corner[1] + dy;
                        int distance = Math.Max(Math.Abs(dx), Math.Abs(dy));
                        if (x >= 0 && x < size && y >= 0 && y < size)
                            SetFunction(x, y, distance != 2 && distance != 4);
                    }
                }
            }

            // Alignment patterns, except where they would overlap the finder patterns.
            int[] positions = QrCodeEncoder.AlignmentPatternPositions(version);
            int last = positions.Length - 1;
            for (int i = 0; i <= last; i++)
            {
                for (int j = 0; j <= last; j++)
                {
                    if ((i == 0 && j == 0) || (i == 0 && j == last) || (i == last && j == 0))
                        continue;

                    for (int dy = -2; dy <= 2; dy++)
                    {
                        for (int dx = -2; dx <= 2; dx++)
                            SetFunction(positions[i] + dx, positions[j] + dy, Math.Max(Math.Abs(dx), Math.Abs(dy)) != 1);
                    }
                }
            }

            // Format areas are reserved now and written once the mask is chosen.
            DrawFormatBits(level, 0);

            // Version information, from version 7 on.
            if (version >= 7)
            {
                int remainder = version;
                for (int i = 0; i < 12; i++)
                    remainder = (remainder << 1) ^ ((remainder >> 11) * 0x1F25);

                int bits = version << 12 | remainder;
                for (int i = 0; i < 18; i++)
                {
                    bool bit = ((bits >> i) & 1) != 0;
                    int a = size - 11 + i % 3, b = i / 3;
                    SetFunction(a, b, bit);
                    SetFunction(b, a, bit);
                }
            }
        }

        private void DrawFormatBits(int level, int mask)
        {
            int bits = QrCodeEncoder.FormatBits(level, mask);

            // Around the top left finder pattern.
            for (int i = 0; i <= 5; i++)
                SetFunction(8, i, ((bits >> i) & 1) != 0);
            SetFunction(8, 7, ((bits >> 6) & 1) != 0);
            SetFunction(8, 8, ((bits >> 7) & 1) != 0);
            SetFunction(7, 8, ((bits >> 8) & 1) != 0);
            for (int i = 9; i < 15; i++)
                SetFunction(14 - i, 8, ((bits >> i) & 1) != 0);

            // Split between the other two finder patterns, with the dark module.
            for (int i = 0; i < 8; i++)
                SetFunction(size - 1 - i, 8, ((bits >> i) & 1) != 0);
            for (int i = 8; i < 15; i++)
                SetFunction(8, size - 15 + i, ((bits >> i) & 1) != 0);
            SetFunction(8, size - 8, true);
        }

        /// <summary>
        /// Places the codeword bits, most significant first, in two-module columns from the
        /// bottom right corner, upward and downward in turn, skipping the function modules and
        /// the vertical timing pattern.
        /// </summary>
        private void PlaceCodewords(byte[] codewords)
        {
            int bit = 0;
            for (int right = size - 1; right >= 1; right -= 2)
            {
                if (right == 6)
                    right = 5;

                for (int vertical = 0; vertical < size; vertical++)
                {
                    for (int j = 0; j < 2; j++)
                    {
                        int x = right - j;
                        int y = ((right + 1) & 2) == 0 ? size - 1 - vertical : vertical;
                        if (!function[y, x] && bit < codewords.Length * 8)
                        {
                            dark[y, x] = ((codewords[bit >> 3] >> (7 - (bit & 7))) & 1) != 0;
                            bit++;
                        }
                    }
                }
            }
        }

        private void ApplyMask(int mask)
        {
            for (int y = 0; y < size; y++)
            {
                for (int x = 0; x < size; x++)
                {
                    if (function[y, x])
                        continue;

                    bool invert;
                    switch (mask)
                    {
                        case 0: invert = (x + y) % 2 == 0; break;
                        case 1: invert = y % 2 == 0; break;
                        case 2: invert = x % 3 == 0; break;
                        case 3: invert = (x + y) % 3 == 0; break;
                        case 4: invert = (x / 3 + y / 2) % 2 == 0; break;
                        case 5: invert = x * y % 2 + x * y % 3 == 0; break;
                        case 6: invert = (x * y % 2 + x * y % 3) % 2 == 0; break;
                        default: invert = ((x + y) % 2 + x * y % 3) % 2 == 0; break;
                    }

                    dark[y, x] ^= invert;
                }
            }
        }

        /// <summary>
        /// Penalty of the masked symbol: runs of five or more modules of one colour, 2x2 blocks,
        /// finder-like 1:1:3:1:1 patterns beside four light modules, and the distance of the dark
        /// share from one half.
        /// </summary>
        private int Penalty()
        {
            int penalty = 0;
            int darkCount = 0;
            for (int pass = 0; pass < 2; pass++)
            {
                for (int a = 0; a < size; a++)
                {
                    int run = 0;
                    bool previous = false;
                    for (int b = 0; b < size; b++)
                    {
                        bool module = Module(pass, a, b);
                        if (b > 0 && module == previous)
                        {
                            run++;
                            if (run == 5)
                                penalty += 3;
                            else if (run > 5)
                                penalty++;
                        }
                        else
                        {
                            run = 1;
                        }

                        previous = module;

                        if (b + 6 < size && IsFinderLike(pass, a, b) && (IsLight(pass, a, b - 4, 4) || IsLight(pass, a, b + 7, 4)))
                            penalty += 40;
                    }
                }
            }

            for (int y = 0; y < size; y++)
            {
                for (int x = 0; x < size; x++)
                {
                    if (dark[y, x])
                        darkCount++;
                    if (x + 1 < size && y + 1 < size && dark[y, x] == dark[y, x + 1] && dark[y, x] == dark[y + 1, x] && dark[y, x] == dark[y + 1, x + 1])
                        penalty += 3;
                }
            }

            int total = size * size;
            penalty += Math.Abs(darkCount * 20 - total * 10) / total * 10;
            return penalty;
        }

        private bool Module(int pass, int a, int b)
        {
            return pass == 0 ? dark[a, b] : dark[b, a];
        }

        private bool IsFinderLike(int pass, int a, int b)
        {
            bool[] pattern = { true, false, true, true, true, false, true };
            for (int i = 0; i < 7; i++)
            {
                if (Module(pass, a, b + i) != pattern[i])
                    return false;
            }

            return true;
        }

        /// <summary>
        /// True when the count modules from b on are light; outside the symbol counts as light.
        /// </summary>
        private bool IsLight(int pass, int a, int b, int count)
        {
            for (int i = b; i < b + count; i++)
            {
                if (i >= 0 && i < size && Module(pass, a, i))
                    return false;
            }

            return true;
        }
    }
}
