/*
 * Draws a DataMatrix barcode: the barcode data is turned into codewords, fitted to a symbol size,
 * extended with padding and Reed-Solomon error-correction codewords, and painted module by module.
 * GenerateCodeWord picks an encoding and runs the matching encoder.
 * GetDataMatrixDescriptionElement then chooses a row of the Descriptor table, and
 * InterleaveCodeWords builds the final codeword stream. Render combines that stream with the
 * module map from DataMatrixPlacement. GetActualWidth and GetActualHeight repeat the encoding and
 * size choice on their own, so the BarcodeSize and DataEncoding settings decide both the reported
 * size and the drawn symbol.
 */
using System;
using Mivoza.Pdf.Pcl;

// ReSharper disable CheckNamespace
namespace Mivoza.Pdf.Graphics
// ReSharper restore CheckNamespace
{
    /// <summary>
    /// Represents the DataMatrix barcode.
    /// </summary>
    public class PdfDataMatrixBarcode : Pdf2DBarcode
    {
        #region Constructors and Destructor

        public PdfDataMatrixBarcode()
        {
            _barcodeSize = DataMatrixBarcodeSize.Auto;
            // With ASCII as the default, GetDataEncoding skips its content scan; the scan runs
            // only if DataEncoding is set to Auto.
            _dataEncoding = DataMatrixEncoding.ASCII;

            // Quiet zones are counted in modules, since every use multiplies them by xDimension;
            // each side gets one module.
            QuietZones.Left = QuietZones.Right = QuietZones.Top = QuietZones.Bottom = 1.0;
        }

        #endregion

        #region Static Fields

        /// <summary>
        /// GetDataMatrixDescriptionElement indexes this table by the cast value of
        /// DataMatrixBarcodeSize, and in Auto mode it scans the rows in this order. Reordering,
        /// inserting or removing rows therefore changes which symbol an enum value selects and
        /// which symbol Auto picks first.
        /// </summary>
        private static readonly DataMatrixDescriptionElement[] Descriptor = new []
        {
            new DataMatrixDescriptionElement(10, 10, 1, 1, 3, 5, 1, 3),
            new DataMatrixDescriptionElement(12, 12, 1, 1, 5, 7, 1, 5),
            new DataMatrixDescriptionElement(14, 14, 1, 1, 8, 10, 1, 8),
            new DataMatrixDescriptionElement(16, 16, 1, 1, 12, 12, 1, 12),
            new DataMatrixDescriptionElement(18, 18, 1, 1, 18, 14, 1, 18),
            new DataMatrixDescriptionElement(20, 20, 1, 1, 22, 18, 1, 22),
            new DataMatrixDescriptionElement(22, 22, 1, 1, 30, 20, 1, 30),
            new DataMatrixDescriptionElement(24, 24, 1, 1, 36, 24, 1, 32),
            new DataMatrixDescriptionElement(26, 26, 1, 1, 44, 28, 1, 44),
            new DataMatrixDescriptionElement(32, 32, 2, 2, 62, 36, 1, 62),
            new DataMatrixDescriptionElement(36, 36, 2, 2, 86, 42, 1, 86),
            new DataMatrixDescriptionElement(40, 40, 2, 2, 114, 48, 1, 114),
            new DataMatrixDescriptionElement(44, 44, 2, 2, 144, 56, 1, 144),
            new DataMatrixDescriptionElement(48, 48, 2, 2, 174, 68, 1, 174),
            new DataMatrixDescriptionElement(52, 52, 2, 2, 204, 84, 2, 102),
            new DataMatrixDescriptionElement(64, 64, 4, 4, 280, 112, 2, 140),
            new DataMatrixDescriptionElement(72, 72, 4, 4, 368, 144, 4, 92),
            new DataMatrixDescriptionElement(80, 80, 4, 4, 456, 192, 4, 114),
            new DataMatrixDescriptionElement(88, 88, 4, 4, 576, 224, 4, 144),
            new DataMatrixDescriptionElement(96, 96, 4, 4, 696, 272, 4, 174),
            new DataMatrixDescriptionElement(104, 104, 4, 4, 816, 336, 6, 136),
            new DataMatrixDescriptionElement(120, 120, 6, 6, 1050, 408, 6, 175),
            new DataMatrixDescriptionElement(132, 132, 6, 6, 1304, 496, 8, 163),
            new DataMatrixDescriptionElement(144, 144, 6, 6, 1558, 620, 10, 156),
            new DataMatrixDescriptionElement(8, 18, 1, 1, 5, 7, 1, 5),
            new DataMatrixDescriptionElement(8, 32, 2, 1, 10, 11, 1, 10),
            new DataMatrixDescriptionElement(12, 26, 1, 1, 16, 14, 1, 16),
            new DataMatrixDescriptionElement(12, 36, 2, 1, 22, 18, 1, 22),
            new DataMatrixDescriptionElement(16, 36, 2, 1, 32, 24, 1, 32),
            new DataMatrixDescriptionElement(16, 48, 2, 1, 49, 28, 1, 49)
        };

        /// <summary>
        /// Passed with 256 to every ReedSolomonEncoder call, so all error-correction blocks share
        /// the same field settings.
        /// </summary>
        private const int GaloisFieldPolynomial = 301;

        #endregion

        #region Fields

        private DataMatrixBarcodeSize _barcodeSize;
        private DataMatrixEncoding _dataEncoding;

        #endregion

        #region Public Properties

        public DataMatrixBarcodeSize BarcodeSize
        {
            get { return _barcodeSize; }
            set { _barcodeSize = value; }
        }

        public DataMatrixEncoding DataEncoding
        {
            get { return _dataEncoding; }
            set { _dataEncoding = value; }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Gets the actual width of the barcode.
        /// </summary>
        /// <returns>The actual width of the barcode.</returns>
        protected override double GetActualWidth()
        {
            double result = 0.0;
            var codeWordBytes = GenerateCodeWord();
            var descElement = GetDataMatrixDescriptionElement(codeWordBytes);
            if (descElement != null)
            {
                // The width is symbol columns plus left and right quiet zones, all in modules,
                // times xDimension. If the data fits no size, the width is 0.
                result = descElement.Columns * xDimension + (QuietZoneLeft + QuietZoneRight) * xDimension;
            }
            return result;
        }

        /// <summary>
        /// Gets the actual height of the barcode.
        /// </summary>
        /// <returns>The actual height of the barcode.</returns>
        protected override double GetActualHeight()
        {
            double result = 0.0;
            var codeWordBytes = GenerateCodeWord();
            var descElement = GetDataMatrixDescriptionElement(codeWordBytes);
            if (descElement != null)
            {
                // The height is symbol rows plus top and bottom quiet zones, times xDimension, and
                // it is 0 when no size fits the data.
                result = descElement.Rows * xDimension + (QuietZoneTop + QuietZoneBottom) * xDimension;
            }
            return result;
        }

        /// <summary>
        /// Calculates the value for padding codeword n using the randomising 253-state.
        /// </summary>
        /// <param name="padCodeword"> The 1st padding codeword of the data field.</param>
        /// <param name="position">The codeword position in the encoding data stream (0-based).</param>
        /// <returns>The value for padding codeword n.</returns>
        public byte Randomize253State(int padCodeword, int position)
        {
            // For example, a pad value of 129 at position 5 gives (149*6)%253+1 = 136. Then
            // 129+136 = 265 exceeds 254 and wraps to 11, so the result stays in 1..254 for pad
            // values in that range.
            int pseudoRandomCodeword = ((149 * (position + 1)) % 253) + 1;
            int tmp = padCodeword + pseudoRandomCodeword;
            return (byte) (tmp <= 254 ? tmp : tmp - 254);
        }

        #endregion

        #region Private Methods

        private DataMatrixEncoding GetDataEncoding()
        {
            DataMatrixEncoding result = DataMatrixEncoding.ASCII;

            if (_dataEncoding != DataMatrixEncoding.Auto)
            {
                result = _dataEncoding;
            }
            else
            {
                // All three values are only needed for Auto detection. Empty data leaves isNumeric
                // true, so it is treated as Numeric.
                bool isNumeric = true;
                bool containsRequredUnicodeCharsForBase256 = false;
                int unicodeCount = 0;
                var data = GetData();
                for (int i = 0; i < data.Length; i++)
                {
                    // Any element outside '0'..'9' (48..57) rules out Numeric.
                    if (data[i] < 48 || data[i] > 57)
                    {
                        isNumeric = false;
                    }
                    if (data[i] > 127)
                    {
                        unicodeCount++;
                        // Base256 is chosen once a fourth element above 127 appears; the early
                        // break is harmless because such an element has already cleared isNumeric.
                        if (unicodeCount > 3)
                        {
                            containsRequredUnicodeCharsForBase256 = true;
                            break;
                        }
                    }
                }

                if (isNumeric)
                {
                    result = DataMatrixEncoding.Numeric;
                }
                else
                {
                    if (containsRequredUnicodeCharsForBase256)
                    {
                        result = DataMatrixEncoding.Base256;
                    }
                    else
                    {
                        result = DataMatrixEncoding.ASCII;
                    }
                }
            }

            return result;
        }

        private DataMatrixEncoder CreateEncoder(DataMatrixEncoding encoding)
        {
            DataMatrixEncoder result = null;
            // Every value other than Numeric and Base256, including Auto, falls through to the
            // ASCII encoder.
            switch (encoding)
            {
                case DataMatrixEncoding.Numeric:
                    result = new DataMatrixNumericEncoder();
                    break;
                case DataMatrixEncoding.Base256:
                    result = new DataMatrixBase256Encoder();
                    break;
                default:
                    result = new DataMatrixAsciiEncoder();
                    break;
            }
            return result;
        }

        /// <summary>
        /// Each call encodes the data again from scratch. Render, GetActualWidth and
        /// GetActualHeight each call it, so all three see the same codewords as long as the data
        /// and settings do not change between calls.
        /// </summary>
        private byte[] GenerateCodeWord()
        {
            var encoding = GetDataEncoding();
            var plugin = CreateEncoder(encoding);
            var codeWordBytes = plugin.ToData(GetData());
            return codeWordBytes;
        }

        private DataMatrixDescriptionElement GetDataMatrixDescriptionElement(byte[] codeWordBytes)
        {
            DataMatrixDescriptionElement result = null;
            // A fixed size is used only if the codewords fit its DataCapacity; otherwise the
            // result is null, and Render turns that into an exception.
            if (_barcodeSize != DataMatrixBarcodeSize.Auto)
            {
                result = Descriptor[(int) _barcodeSize];
                if (codeWordBytes.Length > result.DataCapacity)
                {
                    result = null;
                }
            }
            else
            {
                // Auto takes the first row in table order whose DataCapacity holds the codewords,
                // and it returns null when no row is large enough.
                for (int i = 0; i < Descriptor.Length; i++)
                {
                    if (codeWordBytes.Length <= Descriptor[i].DataCapacity)
                    {
                        result = Descriptor[i];
                        break;
                    }
                }
            }
            return result;
        }

        private byte[] AddPadCodeWords(byte[] codeWordBytes, DataMatrixDescriptionElement descElement)
        {
            byte[] result = codeWordBytes;
            // When the codewords already fill the capacity, the same array is returned without a
            // copy. For example, 3 codewords with a capacity of 5 give 129 at index 3 and
            // Randomize253State(129, 4) = 115 at index 4.
            if (codeWordBytes.Length < descElement.DataCapacity)
            {
                result = new byte[descElement.DataCapacity];
                Array.Copy(codeWordBytes, 0, result, 0, codeWordBytes.Length);
                for (int i = codeWordBytes.Length; i < result.Length; i++)
                {
                    if (i == codeWordBytes.Length)
                    {
                        result[i] = (byte) (129 & 0xFF);
                    }
                    else
                    {
                        result[i] = Randomize253State(129, i);
                    }
                }
            }
            return result;
        }

        private byte[] InterleaveCodeWords(byte[] codeWordBytes, DataMatrixDescriptionElement descriptor)
        {
            byte[] result = null;
            // Add pad code words to the data cell capacity.
            codeWordBytes = AddPadCodeWords(codeWordBytes, descriptor);
            if (descriptor.InterleavedBlocks == 1)
            {
                // For a single block, the data is followed by the error-correction result with its
                // last element left out, so the result length is data length plus ecBytes.Length
                // minus 1.
                var ecBytes = ReedSolomonEncoder.DisableActivator(codeWordBytes, descriptor.ErrorCorrectionBlockSize, 256,
                                                            GaloisFieldPolynomial);
                result = new byte[codeWordBytes.Length + ecBytes.Length - 1];
                Array.Copy(codeWordBytes, 0, result, 0, codeWordBytes.Length);
                Array.Copy(ecBytes, 0, result, codeWordBytes.Length, ecBytes.Length - 1);
            }
            else
            {
                // Only the 144x144 row takes this path: its last two blocks pass one fewer data
                // codeword to the encoder.
                bool lastSmall = descriptor.Rows == 144 && descriptor.Columns == 144;
                var dBytes = new byte[descriptor.InterleavedBlocks][];
                var ecBytes = new byte[descriptor.InterleavedBlocks][];
                var dBlockSize = descriptor.InterleavedData;
                // Integer division; each block gets an equal share of the error-correction
                // codewords.
                var ecBlockSize = descriptor.ErrorCorrectionBlockSize / descriptor.InterleavedBlocks;

                for (int i = 0; i < descriptor.InterleavedBlocks; i++)
                {
                    dBytes[i] = new byte[dBlockSize];
                }

                // Codewords are dealt round-robin: codeword i*blocks+j goes to position i of block
                // j. With 2 blocks, even indices fill block 0 and odd indices fill block 1.
                // Positions past the padded data stay zero.
                for (int i = 0; i < dBlockSize; i++)
                {
                    for (int j = 0; j < descriptor.InterleavedBlocks; j++)
                    {
                        var loc = i * descriptor.InterleavedBlocks + j;
                        if (loc < codeWordBytes.Length)
                        {
                            dBytes[j][i] = codeWordBytes[loc];
                        }
                    }
                }

                for (int i = 0; i < descriptor.InterleavedBlocks; i++)
                {
                    var ecLen = dBytes[i].Length;
                    if (lastSmall)
                    {
                        if (i >= descriptor.InterleavedBlocks - 2)
                        {
                            ecLen--;
                        }
                    }
                    ecBytes[i] = ReedSolomonEncoder.DisableActivator(dBytes[i], ecLen, ecBlockSize, 256, GaloisFieldPolynomial);
                }

                var interleavedEcBytes = new byte[descriptor.ErrorCorrectionBlockSize];
                // The error-correction codewords are merged in the same round-robin pattern as the
                // data. Byte i of block j lands at i*blocks+j, after all the data codewords.
                for (int i = 0; i < ecBlockSize; i++)
                {
                    for (int j = 0; j < descriptor.InterleavedBlocks; j++)
                    {
                        interleavedEcBytes[i * descriptor.InterleavedBlocks + j] = ecBytes[j][i];
                    }
                }

                result = new byte[codeWordBytes.Length + interleavedEcBytes.Length];
                Array.Copy(codeWordBytes, 0, result, 0, codeWordBytes.Length);
                Array.Copy(interleavedEcBytes, 0, result, codeWordBytes.Length, interleavedEcBytes.Length);
            }
            return result;
        }

        #endregion

        #region Override Methods

        /// <summary>
        /// Renders
        /// </summary>
        protected internal override void Render()
        {
            var codeWordBytes = GenerateCodeWord();
            var descElement = GetDataMatrixDescriptionElement(codeWordBytes);
            if (descElement == null)
            {
                throw new PdfBarcodeException("The data can not be encoded as a DataMatrix barcode.");
            }

            // Add Error Correction Code Words
            var newCodeWordBytes2 = InterleaveCodeWords(codeWordBytes, descElement);

            var modulePlacement = new DataMatrixPlacement();
            // The map is a flat array indexed row*SymbolColumns+col. Render reads 0 as an empty
            // module, 1 as an always-dark module, and any other value as a codeword and bit
            // reference.
            var modulesMatrix = modulePlacement.GetPlacement(descElement.SymbolRows, descElement.SymbolColumns);
            modulePlacement = null;

            double width = xDimension;
            double height = xDimension;
            double x = left;
            double y = top;

            // The background covers the full Width and Height, quiet zones included, and is drawn
            // before the bars so the bars paint over it.
            if (backgroundColor != null)
            {
                painter.BuildNode(x, y, Width, Height, backgroundColor);
            }

            x += QuietZoneLeft * xDimension;
            y += QuietZoneTop * xDimension;
            // Each data region is drawn with its cells plus a two-module border, one module on
            // each side, so consecutive regions are offset by rw and rh.
            double rw = (descElement.CellColumns + 2) * width;
            double rh = (descElement.CellRows + 2) * height;
            for (int row = 0; row < descElement.HorizontalDataRegions; row++)
            {
                for (int col = 0; col < descElement.VerticalDataRegions; col++)
                {
                    // For each region, a solid bar is drawn down the left edge and another along
                    // the bottom edge.
                    painter.BuildNode(x + col * rw, y + row * rh, width, rh, barColor);
                    painter.BuildNode(x + col * rw, y + row * rh + rh - height, rw, height, barColor);
                    for (int j = 0; j < descElement.CellColumns; j++)
                    {
                        // Along the top, every other module is dark, starting one module in from
                        // the left corner; the right edge follows the same alternation.
                        if (j % 2 == 1)
                        {
                            painter.BuildNode(x + col * rw + width + j * width, y + row * rh, width, height,
                                                                        barColor);
                        }
                    }
                    for (int i = 0; i < descElement.CellRows; i++)
                    {
                        if (i % 2 == 1)
                        {
                            painter.BuildNode(x + col * rw + rw - width, y + row * rh + i * height, width, height,
                                                                        barColor);
                        }
                    }
                }
            }

            // Data modules start one module inside the quiet zone, past the left and top border of
            // the first region.
            x = left + QuietZoneLeft * xDimension + width;
            y = top + QuietZoneTop * xDimension + height;
            for (int row = 0; row < descElement.SymbolRows; row++)
            {
                for (int col = 0; col < descElement.SymbolColumns; col++)
                {
                    int module = modulesMatrix[row * descElement.SymbolColumns + col];
                    if (module != 0)
                    {
                        double realX = x + col * width;
                        double realY = y + row * height;
                        // Integer division counts the regions already crossed and skips two border
                        // modules for each one. For example, with 14 cell columns, column 15 is
                        // moved right by 2 modules.
                        realX += col / (descElement.CellColumns) * 2 * width;
                        realY += row / (descElement.CellRows) * 2 * height;

                        if (module == 1)
                        {
                            painter.BuildNode(realX, realY, width, height, barColor);
                        }
                        else
                        {
                            // A value of 23, for example, means codeword 1, bit 3. The shift by 5
                            // brings that bit to the low position, so bit 1 is the most
                            // significant bit and bit 8 the least significant.
                            var byteIndex = (module / 10) - 1;
                            var bitIndex = module % 10;
                            var value = newCodeWordBytes2[byteIndex];
                            value >>= (8 - bitIndex);
                            if ((value & 1) == 1)
                            {
                                painter.BuildNode(realX, realY, width, height, barColor);
                            }
                        }
                    }
                }
            }
        }

        #endregion
    }
}
