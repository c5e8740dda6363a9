/*
 * Draws EAN-style 1D barcodes, with an optional two- or five-digit add-on placed to the right of
 * the main symbol. Initialize fills the firstName table with bar/space patterns keyed by
 * character, and also fills the parity rows. GetBarcodeText builds prefix + data + check digit.
 * GetDataToEncode turns that text into table keys, adding 0x10 to a digit to reach the alternate
 * pattern set. GetBarcodeSymbols then wraps the result in start and stop keys. Render either
 * defers to the base renderer or, for embedded captions, draws every symbol through DrawSymbol
 * with guard bars taller than data bars. The add-on passes through GetSupplementParity,
 * GetSupplementSymbols, GetSupplementWidth and RenderSupplement, all reading the same supplement
 * string.
 */
using System;
using System.Text;
using Mivoza.Pdf.Graphics.Text;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Base class for EAN barcodes.
    /// </summary>
    public abstract class PdfEanBarcode : Pdf1DBarcode
    {
        #region Members

        /// <summary>
        /// When true, Render draws the leading digit over the full inner height; otherwise its text
        /// box is inset by half the font size at the top and shortened by the font size.
        /// </summary>
        private bool firstDigitOnSameBaseline;
        /// <summary>
        /// Add-on digits. Null or empty means no add-on, and the width and drawing methods check
        /// for that before using it. The setter only accepts two or five characters from
        /// allowedSymbols.
        /// </summary>
        protected string supplement;
        protected PdfBarcodeTextPosition supplementTextPosition;
        /// <summary>
        /// Bar height of the add-on. RenderSupplement adds the font size to it when a supplement
        /// caption is shown.
        /// </summary>
        protected double supplementYDimension;
        /// <summary>
        /// Width shifted between bars and spaces of a few symbols in DrawSymbol. Both constructors
        /// set it to 0.0 and this class never changes it, so the adjustment term is zero.
        /// </summary>
        private double barWidthAdjustment;

        /// <summary>
        /// Symbols per half when splitData is set. Render multiplies this by modulesPerCharacter to
        /// size each caption segment, e.g. 6 × 7 = 42 modules for EAN13.
        /// </summary>
        protected int groupEncodeCount;
        /// <summary>
        /// Caption characters drawn in each group, taken from the barcode text after the optional
        /// leading digit.
        /// </summary>
        protected int groupDisplayCount;
        private int modulesPerCharacter;
        /// <summary>
        /// When true, the check digit is drawn as separate text right of the bars and dropped from
        /// the caption groups, and GetActualWidth reserves its width instead of a second
        /// first-digit width.
        /// </summary>
        protected bool separateCheckDigit;
        /// <summary>
        /// When true, the caption is drawn in two groups and the symbol at the centre of the
        /// encoded string keeps full height.
        /// </summary>
        protected bool splitData;
        /// <summary>
        /// Key of the centre separator pattern; GetDataToEncode inserts it between the two halves.
        /// </summary>
        protected char middleSymbol;
        /// <summary>
        /// Indexed by the numeric value of the first barcode digit. Each row holds six offsets (0
        /// or 0x10), one for each following digit.
        /// </summary>
        private byte[][] firstDigitParities;
        /// <summary>
        /// Indexed by the two-digit add-on value mod 4, so rows 0 to 3.
        /// </summary>
        private byte[][] supplement2Parities;
        /// <summary>
        /// Indexed by the five-digit add-on weighted sum mod 10, so rows 0 to 9.
        /// </summary>
        private byte[][] supplement5Parities;
        /// <summary>
        /// Gap between the main symbol and the add-on, in modules; it is always multiplied by
        /// xDimension.
        /// </summary>
        private double supplementGap;

        #endregion Members

        #region Construction

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfEanBarcode class.
        /// </summary>
        public PdfEanBarcode()
        {
            // Only these two fields are set here; the remaining configuration comes from
            // Initialize.
            barWidthAdjustment = 0.0;
            firstDigitOnSameBaseline = false;
        }

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfEanBarcode class.
        /// </summary>
        /// <param name="data">The data to encode.</param>
        /// <exception cref="System.ArgumentOutOfRangeException">The data to encode is null or empty.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">Invalid characters in data to encode.</exception>
        public PdfEanBarcode(string data)
            : base(data)
        {
            barWidthAdjustment = 0.0;
            firstDigitOnSameBaseline = false;
        }

        #endregion Construction

        #region Public Properties

        /// <summary>
        /// Gets or sets whether the first digit of barcode data will rendered on the same baseline as the barcode.
        /// </summary>
        public bool FirstDigitOnSameBaseline
        {
            get
            {
                return firstDigitOnSameBaseline;
            }
            set
            {
                firstDigitOnSameBaseline = value;
            }
        }

        /// <summary>
        /// Gets or sets the UPC supplement.
        /// </summary>
        /// <exception cref="System.ArgumentOutOfRangeException">The data to encode is null or empty.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">Invalid characters in data supplement.</exception>
        public string Supplement
        {
            get
            {
                return supplement;
            }
            set
            {
                // Null or empty skips validation and clears the add-on.
                if ((value != null) && (value.Length > 0))
                {
                    for (int i = 0; i < value.Length; i++)
                    {
                        // Characters are checked before length, so "1a" fails with the character
                        // message rather than the length one. allowedSymbols is the digit set
                        // assigned in Initialize.
                        if (allowedSymbols.IndexOf(value[i]) == -1)
                        {
                            throw new System.ArgumentOutOfRangeException("Supplement", "Invalid characters in data supplement");
                        }
                    }
                    // Only lengths 2 and 5 pass, matching the two add-on parity tables; "123"
                    // throws.
                    if ((value.Length != 2) && (value.Length != 5))
                    {
                        throw new System.ArgumentOutOfRangeException("Supplement", "Supplement allows only 2 or 5 digits.");
                    }
                }
                supplement = value;
            }
        }

        /// <summary>
        /// Gets or sets where to render the supplement number.
        /// </summary>
        public PdfBarcodeTextPosition SupplementTextPosition
        {
            get
            {
                return supplementTextPosition;
            }
            set
            {
                supplementTextPosition = value;
            }
        }

        /// <summary>
        /// Gets or sets the height of the supplement bars.
        /// </summary>
        public double SupplementYDimension
        {
            get
            {
                return supplementYDimension;
            }
            set
            {
                // Zero and negative values are rejected, so a value set here always gives add-on
                // bars of positive height.
                if (value <= 0.0)
                {
                    throw new ArgumentOutOfRangeException("SupplementYDimension", "SupplementYDimension can not be less than or equal to zero.");
                }
                supplementYDimension = value;
            }
        }

        #endregion Public Properties

        #region Protected Methods

        /// <summary>
        /// Initialize core members.
        /// </summary>
        protected override void Initialize()
        {
            // Sets the defaults shared by the EAN variants. The subclasses in this document call
            // this first and then set lengths, grouping and splitting.
            this.modulesPerCharacter = 7;
            this.supplementGap = 10;
            this.font.Size = 8.0;
            // Start, middle and stop keys lie above every digit key used below ('\0'–'\t',
            // '\x0010'–'\x0019', '0'–'9'), so they cannot collide with an encoded digit.
            this.startSymbol = '\xFD';
            this.middleSymbol = '\xFE';
            this.stopSymbol = '\xFF';
            // Restricts the data and the Supplement setter to decimal digits, which the char − 48
            // arithmetic throughout this class relies on.
            this.allowedSymbols = "0123456789";
            this.intercharacterGapSize = 0.0;
            // The check digit is computed and shown by default; GetBarcodeText appends it only
            // while enableCheckSum is true.
            this.enableCheckSum = true;
            this.showCheckSum = true;
            // The embedded default sends Render down its own drawing path instead of base.Render.
            this.barcodeTextPosition = PdfBarcodeTextPosition.BottomEmbedded;
            this.supplementTextPosition = PdfBarcodeTextPosition.Top;
            // GetDataToEncode adds each row value to one digit, so 0x10 moves digit d to key
            // '\x0010' + d, which selects the second digit pattern set. Row 0 is all zeros and
            // leaves all six digits on the first set.
            this.firstDigitParities = new byte[10][];
            this.firstDigitParities[0] = new byte[6];
            this.firstDigitParities[1] = new byte[6]
            {
                0x00,
                0x00,
                0x10,
                0x00,
                0x10,
                0x10
            };
            this.firstDigitParities[2] = new byte[6]
            {
                0x00,
                0x00,
                0x10,
                0x10,
                0x00,
                0x10
            };
            this.firstDigitParities[3] = new byte[6]
            {
                0x00,
                0x00,
                0x10,
                0x10,
                0x10,
                0x00
            };
            this.firstDigitParities[4] = new byte[6]
            {
                0x00,
                0x10,
                0x00,
                0x00,
                0x10,
                0x10
            };
            this.firstDigitParities[5] = new byte[6]
            {
                0x00,
                0x10,
                0x10,
                0x00,
                0x00,
                0x10
            };
            this.firstDigitParities[6] = new byte[6]
            {
                0x00,
                0x10,
                0x10,
                0x10,
                0x00,
                0x00
            };
            this.firstDigitParities[7] = new byte[6]
            {
                0x00,
                0x10,
                0x00,
                0x10,
                0x00,
                0x10
            };
            this.firstDigitParities[8] = new byte[6]
            {
                0x00,
                0x10,
                0x00,
                0x10,
                0x10,
                0x00
            };
            this.firstDigitParities[9] = new byte[6]
            {
                0x00,
                0x10,
                0x10,
                0x00,
                0x10,
                0x00
            };
            // Row 0 is all zeros. GetSupplementParity picks the row, and each value is added to
            // one add-on digit in the same way as the first-digit rows.
            this.supplement2Parities = new byte[4][];
            this.supplement2Parities[0] = new byte[2];
            this.supplement2Parities[1] = new byte[2]
            {
                0x00,
                0x10
            };
            this.supplement2Parities[2] = new byte[2]
            {
                0x10,
                0x00
            };
            this.supplement2Parities[3] = new byte[2]
            {
                0x10,
                0x10
            };
            // Five offsets per row, one for each add-on digit.
            this.supplement5Parities = new byte[10][];
            this.supplement5Parities[0] = new byte[5]
            {
                0x10,
                0x10,
                0x00,
                0x00,
                0x00
            };
            this.supplement5Parities[1] = new byte[5]
            {
                0x10,
                0x00,
                0x10,
                0x00,
                0x00
            };
            this.supplement5Parities[2] = new byte[5]
            {
                0x10,
                0x00,
                0x00,
                0x10,
                0x00
            };
            this.supplement5Parities[3] = new byte[5]
            {
                0x10,
                0x00,
                0x00,
                0x00,
                0x10
            };
            this.supplement5Parities[4] = new byte[5]
            {
                0x00,
                0x10,
                0x10,
                0x00,
                0x00
            };
            this.supplement5Parities[5] = new byte[5]
            {
                0x00,
                0x00,
                0x10,
                0x10,
                0x00
            };
            this.supplement5Parities[6] = new byte[5]
            {
                0x00,
                0x00,
                0x00,
                0x10,
                0x10
            };
            this.supplement5Parities[7] = new byte[5]
            {
                0x00,
                0x10,
                0x00,
                0x10,
                0x00
            };
            this.supplement5Parities[8] = new byte[5]
            {
                0x00,
                0x10,
                0x00,
                0x00,
                0x10
            };
            this.supplement5Parities[9] = new byte[5]
            {
                0x00,
                0x00,
                0x10,
                0x00,
                0x10
            };
            // Pattern table. '\0'–'\t' and '\x0010'–'\x0019' are the two digit sets reached
            // through the parity offsets, and '0'–'9' serve the plain second half. '\xF0' and
            // '\xF1' are the add-on lead and separator; '\xFD'–'\xFF' are start, middle and stop.
            // DrawSymbol reads even positions as bars and odd positions as spaces, in modules, so
            // a leading 0 makes a symbol begin with a space.
            this.firstName['\0'] = new Pcl.BarcodeCharacter('\0', 0, new byte[5] { 0x00, 0x03, 0x02, 0x01, 0x01 });
            this.firstName['\x0001'] = new Pcl.BarcodeCharacter('\x0001', 1, new byte[5] { 0x00, 0x02, 0x02, 0x02, 0x01 });
            this.firstName['\x0002'] = new Pcl.BarcodeCharacter('\x0002', 2, new byte[5] { 0x00, 0x02, 0x01, 0x02, 0x02 });
            this.firstName['\x0003'] = new Pcl.BarcodeCharacter('\x0003', 3, new byte[5] { 0x00, 0x01, 0x04, 0x01, 0x01 });
            this.firstName['\x0004'] = new Pcl.BarcodeCharacter('\x0004', 4, new byte[5] { 0x00, 0x01, 0x01, 0x03, 0x02 });
            this.firstName['\x0005'] = new Pcl.BarcodeCharacter('\x0005', 5, new byte[5] { 0x00, 0x01, 0x02, 0x03, 0x01 });
            this.firstName['\x0006'] = new Pcl.BarcodeCharacter('\x0006', 6, new byte[5] { 0x00, 0x01, 0x01, 0x01, 0x04 });
            this.firstName['\x0007'] = new Pcl.BarcodeCharacter('\x0007', 7, new byte[5] { 0x00, 0x01, 0x03, 0x01, 0x02 });
            this.firstName['\b'] = new Pcl.BarcodeCharacter('\b', 8, new byte[5] { 0x00, 0x01, 0x02, 0x01, 0x03 });
            this.firstName['\t'] = new Pcl.BarcodeCharacter('\t', 9, new byte[5] { 0x00, 0x03, 0x01, 0x01, 0x02 });
            this.firstName['\x0010'] = new Pcl.BarcodeCharacter('\x0010', 0, new byte[5] { 0x00, 0x01, 0x01, 0x02, 0x03 });
            this.firstName['\x0011'] = new Pcl.BarcodeCharacter('\x0011', 1, new byte[5] { 0x00, 0x01, 0x02, 0x02, 0x02 });
            this.firstName['\x0012'] = new Pcl.BarcodeCharacter('\x0012', 2, new byte[5] { 0x00, 0x02, 0x02, 0x01, 0x02 });
            this.firstName['\x0013'] = new Pcl.BarcodeCharacter('\x0013', 3, new byte[5] { 0x00, 0x01, 0x01, 0x04, 0x01 });
            this.firstName['\x0014'] = new Pcl.BarcodeCharacter('\x0014', 4, new byte[5] { 0x00, 0x02, 0x03, 0x01, 0x01 });
            this.firstName['\x0015'] = new Pcl.BarcodeCharacter('\x0015', 5, new byte[5] { 0x00, 0x01, 0x03, 0x02, 0x01 });
            this.firstName['\x0016'] = new Pcl.BarcodeCharacter('\x0016', 6, new byte[5] { 0x00, 0x04, 0x01, 0x01, 0x01 });
            this.firstName['\x0017'] = new Pcl.BarcodeCharacter('\x0017', 7, new byte[5] { 0x00, 0x02, 0x01, 0x03, 0x01 });
            this.firstName['\x0018'] = new Pcl.BarcodeCharacter('\x0018', 8, new byte[5] { 0x00, 0x03, 0x01, 0x02, 0x01 });
            this.firstName['\x0019'] = new Pcl.BarcodeCharacter('\x0019', 9, new byte[5] { 0x00, 0x02, 0x01, 0x01, 0x03 });
            this.firstName['0'] = new Pcl.BarcodeCharacter('0', 0, new byte[4] { 0x03, 0x02, 0x01, 0x01 });
            this.firstName['1'] = new Pcl.BarcodeCharacter('1', 1, new byte[4] { 0x02, 0x02, 0x02, 0x01 });
            this.firstName['2'] = new Pcl.BarcodeCharacter('2', 2, new byte[4] { 0x02, 0x01, 0x02, 0x02 });
            this.firstName['3'] = new Pcl.BarcodeCharacter('3', 3, new byte[4] { 0x01, 0x04, 0x01, 0x01 });
            this.firstName['4'] = new Pcl.BarcodeCharacter('4', 4, new byte[4] { 0x01, 0x01, 0x03, 0x02 });
            this.firstName['5'] = new Pcl.BarcodeCharacter('5', 5, new byte[4] { 0x01, 0x02, 0x03, 0x01 });
            this.firstName['6'] = new Pcl.BarcodeCharacter('6', 6, new byte[4] { 0x01, 0x01, 0x01, 0x04 });
            this.firstName['7'] = new Pcl.BarcodeCharacter('7', 7, new byte[4] { 0x01, 0x03, 0x01, 0x02 });
            this.firstName['8'] = new Pcl.BarcodeCharacter('8', 8, new byte[4] { 0x01, 0x02, 0x01, 0x03 });
            this.firstName['9'] = new Pcl.BarcodeCharacter('9', 9, new byte[4] { 0x03, 0x01, 0x01, 0x02 });
            this.firstName['\xF0'] = new Pcl.BarcodeCharacter('\xF0', 0, new byte[3] { 0x01, 0x01, 0x02 });
            this.firstName['\xF1'] = new Pcl.BarcodeCharacter('\xF1', 1, new byte[3] { 0x00, 0x01, 0x01 });
            this.firstName['\xFD'] = new Pcl.BarcodeCharacter('\xFD', 0, new byte[3] { 0x01, 0x01, 0x01 });
            this.firstName['\xFE'] = new Pcl.BarcodeCharacter('\xFE', 0, new byte[6] { 0x00, 0x01, 0x01, 0x01, 0x01, 0x01 });
            this.firstName['\xFF'] = new Pcl.BarcodeCharacter('\xFF', 0, new byte[3] { 0x01, 0x01, 0x01 });
        }

        /// <summary>
        /// Gets the function used to render the first digit of the barcode.
        /// </summary>
        /// <returns>Returns the function used to render the first digit of the barcode.</returns>
        protected virtual string GetFirstDigit()
        {
            // Uses the first character of the full barcode text, which also runs the check-digit
            // computation. PdfEan8Barcode returns an empty string instead, so GetActualWidth adds
            // nothing for it.
            string text = GetBarcodeText();
            return text.Substring(0, 1);
        }

        /// <summary>
        /// Gets actual barcode width.
        /// </summary>
        /// <returns>Returns actual barcode width.</returns>
        protected override double GetActualWidth()
        {
            double width = base.GetActualWidth();
            // For embedded captions the first digit's width is added once. Then either the check
            // digits' width (separateCheckDigit) or the first digit's width again is added. With a
            // digit width of 5 and no separate check digit, the total grows by 10.
            if ((barcodeTextPosition == PdfBarcodeTextPosition.TopEmbedded) || (barcodeTextPosition == PdfBarcodeTextPosition.BottomEmbedded))
            {
                string firstDigit = GetFirstDigit();
                if (firstDigit.Length > 0)
                {
                    width += font.GetTextWidth(firstDigit);
                }
                if (separateCheckDigit)
                {
                    char[] checkSumSymbols = GetCheckSumSymbols();
                    width += font.GetTextWidth(new string(checkSumSymbols));
                }
                else if (firstDigit.Length > 0)
                {
                    width += font.GetTextWidth(firstDigit);
                }
            }

            // Zero without a supplement; otherwise the add-on symbols plus the gap and the right
            // quiet zone.
            width += GetSupplementWidth(); //This is for the 2 or 5 digit add-on number

            return width;
        }

        /// <summary>
        /// Gets actual barcode height.
        /// </summary>
        protected override double GetActualHeight()
        {
            // Example: yDimension 50, top and bottom quiet zones of 1 module each, xDimension 1,
            // font size 8. BottomEmbedded gives 50 + 2 + 4 = 56, Bottom gives 60, and None gives
            // 52.
            double actualHeight = yDimension + ((QuietZoneTop + QuietZoneBottom) * xDimension);
            if (barcodeTextPosition != PdfBarcodeTextPosition.None)
            {
                double fontHeight = font.Size;
                if ((barcodeTextPosition == PdfBarcodeTextPosition.Top) || (barcodeTextPosition == PdfBarcodeTextPosition.Bottom))
                {
                    actualHeight += fontHeight;
                }
                if ((barcodeTextPosition == PdfBarcodeTextPosition.TopEmbedded) || (barcodeTextPosition == PdfBarcodeTextPosition.BottomEmbedded))
                {
                    actualHeight += (fontHeight / 2.0);
                }
            }
            return actualHeight;
        }

        /// <summary>
        /// Gets check sum symbols.
        /// </summary>
        /// <returns>Returna a character array representing checksum.</returns>
        protected internal override char[] GetCheckSumSymbols()
        {
            // Checks the current data; the overload lets a subclass compute a check digit for
            // another string.
            return GetCheckSumSymbols(data);
        }

        protected char[] GetCheckSumSymbols(string data)
        {
            char[] checksum = new char[1];

            int sum = 0;
            bool withMultiplier3 = true;

            // The prefix is included, so prefix digits from a subclass take part in the weighting.
            string wholeData = GetDataPrefix() + data;

            // Weights run from the rightmost digit as 3, 1, 3, …, so the result does not depend on
            // whether the length is odd or even. Example: "123" gives 3×3 + 2×1 + 1×3 = 14, then
            // 14 % 10 = 4, so the check digit is '6'.
            for (int i = wholeData.Length - 1; i >= 0; i--)
            {
                int currentMultiplier = (withMultiplier3) ? 3 : 1;

                // Precondition: digits only. This step does no validation of its own.
                int digit = wholeData[i] - 48;

                sum += digit * currentMultiplier;
                withMultiplier3 = !withMultiplier3;
            }
            // A sum ending in 0 must give '0' rather than 10 − 0. "1234567" sums to
            // 21+6+15+4+9+2+3 = 60 and takes this branch.
            if ((sum % 10) == 0)
            {
                checksum[0] = '0';
            }
            else
            {
                checksum[0] = (char)(48 + (10 - sum % 10));
            }
            return checksum;
        }

        /// <summary>
        /// Gets barcode text.
        /// </summary>
        /// <returns>Returns barcode text.</returns>
        protected override string GetBarcodeText()
        {
            // With enableCheckSum false the text is only prefix + data, one character shorter, and
            // GetDataToEncode's halving sees that shorter text.
            char[] checkSum = null;
            string checkSumString = "";
            if (enableCheckSum)
            {
                checkSum = GetCheckSumSymbols();
                for (int i = 0; i < checkSum.Length; i++)
                {
                    checkSumString += checkSum[i];
                }
            }
            // Example: data "400638133393" has a weighted sum of 89 and check digit '1', giving
            // "4006381333931" (13 characters).
            return (GetDataPrefix() + this.data + checkSumString);
        }

        /// <summary>
        /// Gets the prefix placed in front of the data.
        /// </summary>
        /// <returns>Returns the data prefix.</returns>
        protected virtual string GetDataPrefix()
        {
            return "";
        }

        /// <summary>
        /// Gets barcode symbols.
        /// </summary>
        protected override string GetBarcodeSymbols()
        {
            // Start and stop are added only when showStartStopCharacters is set and the key is
            // nonzero. Render's full-height tests at the first and last index assume both are
            // present.
            String start = startSymbol > 0 && showStartStopCharacters ? new string(startSymbol, 1) : "";
            String stop = stopSymbol > 0 && showStartStopCharacters ? new string(stopSymbol, 1) : "";

            string fullText = GetBarcodeText();

            // The full text, check digit included, is encoded. GetDataToEncode consumes its
            // leading digit as a parity selector rather than drawing it.
            string encodeString = start + GetDataToEncode(fullText) + stop;
            return encodeString;
        }

        protected override string GetDataToEncode(string originalData)
        {

            StringBuilder builder = new StringBuilder();
            // Traced for "4006381333931": row 4 is selected, and digitsCount = 12 / 2 = 6. Digits
            // 0,0,6,3,8,1 become '\0', '\x0010', '\x0006', '\x0003', '\x0018', '\x0011'.
            // middleSymbol and the plain text "333931" follow.
            int firstDigitValue = (originalData[0] - 48);
            byte[] addOnGraph = firstDigitParities[firstDigitValue];
            // Integer halving of the characters after the first. With the check sum disabled, 12
            // characters give 5 here, moving one more digit into the plain second half.
            int digitsCount = (originalData.Length - 1) / 2;
            for (int i = 1; i <= digitsCount; i++)
            {
                int digitvalue = originalData[i] - 48;
                digitvalue += addOnGraph[i - 1];
                builder.Append((char)digitvalue);
            }

            builder.Append(middleSymbol);

            // The second half stays as ASCII digits, which select the '0'–'9' patterns.
            builder.Append(originalData.Substring(digitsCount + 1));

            return builder.ToString();
        }



        /// <summary>
        /// Returns the parity row index. Two digits: value mod 4, e.g. "53" → 1. Five digits:
        /// positions 1, 3 and 5 are weighted 3 and positions 2 and 4 are weighted 9, then mod 10.
        /// For "52495": (5+4+5)×3 = 42 and (2+9)×9 = 99, so 141 % 10 = 1. Any other length returns
        /// 0. Expects supplement to be non-null.
        /// </summary>
        private int GetSupplementParity()
        {
            int reduction = 0;
            if (supplement.Length == 2)
            {
                int parseToNumber = int.Parse(supplement);
                reduction = parseToNumber % 4;
            }

            if (supplement.Length == 5)
            {
                int first = (int)(supplement[0] - 48);
                int second = (int)(supplement[1] - 48);
                int third = (int)(supplement[2] - 48);
                int forth = (int)(supplement[3] - 48);
                int fifth = (int)(supplement[4] - 48);

                int odds = (first + third + fifth) * 3;
                int even = (second + forth) * 9;

                reduction = (odds + even) % 10;
            }

            return reduction;
        }


        /// <summary>
        /// Builds '\xF0', then each add-on digit plus its parity offset, with '\xF1' between
        /// digits. "53" with row 1 gives '\xF0', '\x0005', '\xF1', '\x0013', which is four symbols;
        /// five digits give ten.
        /// </summary>
        private string GetSupplementSymbols()
        {
            StringBuilder builder = new StringBuilder();

            builder.Append('\xF0');

            int reductionValue = GetSupplementParity();

            // Reads supplement directly, so callers check it for null or empty first.
            byte[] add = supplement.Length == 2 ? supplement2Parities[reductionValue] : supplement5Parities[reductionValue];
            for (int i = 0; i < supplement.Length; i++)
            {
                int digitvalue = supplement[i] - 48;
                digitvalue += add[i];
                builder.Append((char)digitvalue);

                if (i != supplement.Length - 1)
                {
                    builder.Append('\xF1');
                }
            }

            return builder.ToString();
        }


        /// <summary>
        /// Sums the width each add-on symbol reports for GetWidth(1), scaled by xDimension, then
        /// adds the gap and right quiet zone. RenderSupplement subtracts the gap again to get the
        /// drawn block width.
        /// </summary>
        private double GetSupplementWidth()
        {
            double calc = 0;
            if ((supplement != null) && (supplement.Length > 0))
            {
                string extensionBars = GetSupplementSymbols();
                for (int i = 0; i < extensionBars.Length; i++)
                {
                    Pcl.BarcodeCharacter symbol = this.firstName[extensionBars[i]];
                    calc += symbol.GetWidth(1) * xDimension;
                }

                calc += supplementGap * xDimension + (QuietZoneRight * xDimension);
            }

            return calc;
        }

        /// <summary>
        /// Renders a barcode.
        /// </summary>        
        protected internal override void Render()
        {
            // Non-embedded caption positions use base.Render plus the add-on. The embedded
            // positions draw bars and caption here so data bars can be shortened to make room for
            // text inside the barcode area.
            double barWidth = xDimension;

            double height = yDimension;

            double actualHeight = GetActualHeight();


            // Width and GetActualHeight together size the background rectangle.
            double actualWidth = Width;

            double startX = 0.0;
            double startY = 0.0;

            string entireText = GetBarcodeText();


            startX = font.GetTextWidth(entireText);

            // The font size serves as the caption band height; data bars lose half of it.
            startY = font.Size;

            if ((barcodeTextPosition != PdfBarcodeTextPosition.TopEmbedded) && (barcodeTextPosition != PdfBarcodeTextPosition.BottomEmbedded))
            {
                base.Render();
                // Passes the barcode height without the quiet zones.
                RenderSupplement(actualHeight - ((QuietZoneTop + QuietZoneBottom) * barWidth), startY);
                return;
            }

            string encodedString = GetBarcodeSymbols();
            double barcodeWidth = GetBarcodeWidth();
            // When the encoded symbols have zero width nothing is drawn, not even the background.
            if (barcodeWidth == 0)
            {
                return;
            }

            double startPoint = Top + (QuietZoneTop * barWidth);
            if (backgroundColor != null)
            {
                painter.BuildNode(left, Top, actualWidth, actualHeight,
                                       backgroundColor);
            }

            // From here on actualHeight is the height inside the quiet zones and serves as the
            // text box height.
            actualHeight -= ((QuietZoneTop + QuietZoneBottom) * barWidth);

            double firstDigitWidth = font.GetTextWidth(GetFirstDigit());


            double checkDigitWidth = 0.0;

            if (separateCheckDigit)
            {
                char[] checks = GetCheckSumSymbols();
                checkDigitWidth = font.GetTextWidth(new string(checks));
            }

            // Bars begin after the left quiet zone and the space reserved for the leading digit.
            double currentX = firstDigitWidth + (QuietZoneLeft * barWidth);


            double correctionY = 0.0;
            double corrYHt = 0.0;

            for (int i = 0; i < encodedString.Length; i++)
            {
                // Start, stop and, with splitData, the middle symbol keep full height. With start
                // and stop present the middle symbol sits at Length / 2: index 7 of 15 symbols for
                // EAN13, index 5 of 11 for EAN8. Every other symbol loses startY / 2 of height.
                if ((i == 0) || (i == (encodedString.Length - 1)) || (splitData && i == (encodedString.Length / 2)))
                {
                    correctionY = 0.0;
                }
                else
                {
                    correctionY = startY / 2.0;
                }
                // TopEmbedded moves guard bars down by startY / 2 and data bars by startY, so all
                // bar bottoms line up with the text above them. For BottomEmbedded corrYHt stays
                // 0, and the shortened data bars leave room below.
                if (barcodeTextPosition == PdfBarcodeTextPosition.TopEmbedded)
                {
                    corrYHt = (correctionY) + (startY / 2.0);
                }

                // DrawSymbol returns its advance, so symbols sit edge to edge with no
                // intercharacter gap.
                double width = DrawSymbol(encodedString[i], currentX, startPoint + corrYHt, height - correctionY, barWidth);
                currentX += width;
            }

            PdfStringVerticalAlign align = barcodeTextPosition == PdfBarcodeTextPosition.TopEmbedded ? PdfStringVerticalAlign.Top : PdfStringVerticalAlign.Bottom;



            if (firstDigitWidth > 0)
            {
                // Unless FirstDigitOnSameBaseline is set, the digit's box is inset by startY / 2
                // at the top and shortened by startY.
                double offsetFrom = (firstDigitOnSameBaseline) ? startPoint : startPoint + (startY / 2.0);
                double offSetTo = (firstDigitOnSameBaseline) ? actualHeight : actualHeight - startY;
                painter.DrawString(GetFirstDigit(), font, left + (QuietZoneLeft * barWidth),
                    offsetFrom, firstDigitWidth, offSetTo, firstDigitWidth, PdfStringHorizontalAlign.Left, align, textColor, null);
            }

            // Caption groups begin three modules to the right of the bars' left edge.
            double extraLeft = (3 * barWidth);
            if (splitData)
            {
                // The leading character is skipped in the caption only when it was drawn
                // separately; EAN8's empty first digit keeps this at 0.
                int initiatorDigit = (firstDigitWidth > 0.0) ? 1 : 0;

                double actualSegmentWidth = modulesPerCharacter * barWidth * groupEncodeCount;

                // For EAN13 "4006381333931" the groups are "006381" and "333931"; for EAN8
                // "12345670" they are "1234" and "5670".
                string firstPart = entireText.Substring(initiatorDigit, groupDisplayCount);

                startX = font.GetTextWidth(firstPart);
                painter.DrawString(firstPart, font,
                    left + (QuietZoneLeft * barWidth) + firstDigitWidth + extraLeft, startPoint,
                    actualSegmentWidth, actualHeight, startX, align, textColor, null);

                string secondPart = entireText.Substring(groupDisplayCount + initiatorDigit);

                if (separateCheckDigit)
                {
                    secondPart = secondPart.Substring(0, secondPart.Length - 1);
                }
                startX = font.GetTextWidth(secondPart);
                // The second group starts one segment width, three more modules and one extra
                // module past the first group's start.
                painter.DrawString(secondPart, font,
                    left + (QuietZoneLeft * barWidth) + firstDigitWidth + extraLeft + actualSegmentWidth + extraLeft + barWidth,
                    startPoint, actualSegmentWidth, actualHeight, startX, align, textColor, null);
            }
            else
            {
                // Without splitting, the caption box spans requiredLength[0] characters of
                // modulesPerCharacter modules each, plus three modules.
                startX = (modulesPerCharacter * barWidth * requiredLength[0] + extraLeft);
                string enc = entireText;
                if (firstDigitWidth > 0)
                {
                    enc = enc.Substring(1);
                }
                if (separateCheckDigit)
                {
                    enc = enc.Substring(0, enc.Length - 1);
                }

                painter.DrawString(enc, font,
                    left + (QuietZoneLeft * barWidth) + firstDigitWidth + 1 + extraLeft, startPoint,
                    startX, actualHeight, startX, align, textColor, null);
            }

            if (separateCheckDigit)
            {
                PdfStringVerticalAlign alignment = barcodeTextPosition == PdfBarcodeTextPosition.TopEmbedded ? PdfStringVerticalAlign.Top : PdfStringVerticalAlign.Bottom;

                // The check digit goes right after the base bar width (quiet zones removed),
                // right-aligned in a box as wide as its text.
                double secondPartWidth = base.GetActualWidth() - ((QuietZoneLeft + QuietZoneRight) * barWidth);
                string lastChar = entireText.Substring(entireText.Length - 1);
                painter.DrawString(lastChar, font,
                    left + (QuietZoneLeft * barWidth) + firstDigitWidth + secondPartWidth, startPoint + (startY / 2),
                    checkDigitWidth, actualHeight - startY, checkDigitWidth, PdfStringHorizontalAlign.Right, alignment, textColor, null);
            }
            // The add-on is drawn last, after the main bars and caption.
            RenderSupplement(actualHeight - ((QuietZoneTop + QuietZoneBottom) * barWidth), startY);
        }

        internal override double DrawSymbol(char code, double x, double y,
            double height, double moduleWidth)
        {
            // tempReducer flips sign at each nonzero element, so any width taken from a bar is
            // given to the following space. With barWidthAdjustment at 0, calc is zero and only
            // the pattern widths matter.
            int tempReducer = 1;
            double tempDouble = 0;
            if (code == '\x0001' || code == '\x0002' || code == '\x0017' || code == '\x0018' ||
                code == '7' || code == '8')
            {
                tempDouble = barWidthAdjustment;
                tempReducer = -1;
            }
            else if (code == '\x0007' || code == '\x0008' || code == '\x0011' || code == '\x0012' ||
                code == '1' || code == '2')
            {
                tempDouble = -barWidthAdjustment;
                tempReducer = 1;
            }

            // If the lookup yields null, nothing is drawn and the advance is 0.
            Pcl.BarcodeCharacter symbol = firstName[code];
            double xCord = x;
            x = left + x;
            if (symbol != null)
            {
                double calc = moduleWidth * tempDouble;
                for (int i = 0; i < symbol.Pattern.Length; i++)
                {
                    // Even positions are bars and odd positions are spaces. A bar is drawn only if
                    // it is still wider than barWidthReduction, and it is offset by half the
                    // reduction so it stays centred in its span.
                    if (i % 2 == 0 && (symbol.Pattern[i] * moduleWidth - barWidthReduction) > 0)
                    {
                        painter.BuildNode(x + (barWidthReduction / 2),
                                                     y,
                                                     symbol.Pattern[i] * moduleWidth - barWidthReduction -
                                                     calc,
                                                     height,
                                                     barColor);
                    }
                    // Zero-width elements neither advance x nor flip tempReducer, so a leading 0
                    // only makes the symbol start with a space.
                    if (symbol.Pattern[i] > 0)
                    {
                        x += symbol.Pattern[i] * moduleWidth + tempReducer * calc;

                        tempReducer = -tempReducer;

                    }
                }
            }
            // The advance is relative to the caller's x and excludes left.
            return x - left - xCord;
        }

        /// <summary>
        /// Draws the add-on right-aligned in Width and centred vertically in currentHgt. Its height
        /// includes the caption band when a caption is shown, and its block width is the supplement
        /// width minus the gap.
        /// </summary>
        private void RenderSupplement(double currentHgt, double startY)
        {
            if ((supplement != null) && (supplement.Length > 0))
            {
                double halfXdim = xDimension;
                double realSuppCaptionHeight = supplementYDimension;
                double suppHeight = realSuppCaptionHeight;
                if (supplementTextPosition != PdfBarcodeTextPosition.None)
                {
                    suppHeight += startY;
                }
                double suppWidth = GetSupplementWidth() - (supplementGap * halfXdim);
                // suppWidth still includes the right quiet zone, so that strip stays empty after
                // the last add-on bar.
                double currentX = Width - suppWidth;

                // Example: currentHgt 50, supplementYDimension 40 and font size 8 with a caption
                // give suppHeight 48, so the block starts (50 − 48) / 2 = 1 below the top quiet
                // zone.
                double startSuppY = Top + (QuietZoneTop * halfXdim) + ((currentHgt - suppHeight) / 2);
                double barsY = startSuppY;
                // Top captions push the add-on bars down by the caption height so the text fits
                // above them.
                if ((supplementTextPosition == PdfBarcodeTextPosition.Top) || (supplementTextPosition == PdfBarcodeTextPosition.TopEmbedded))
                {
                    barsY += startY;
                }

                string code = GetSupplementSymbols();
                for (int i = 0; i < code.Length; i++)
                {
                    double calcWidth = DrawSymbol(code[i], currentX, barsY, realSuppCaptionHeight, halfXdim);
                    currentX += calcWidth;
                }

                //Rendering supplement caption text
                if (supplementTextPosition != PdfBarcodeTextPosition.None)
                {
                    PdfStringVerticalAlign align =
                        ((supplementTextPosition == PdfBarcodeTextPosition.TopEmbedded)
                         || (supplementTextPosition == PdfBarcodeTextPosition.Top))
                            ? PdfStringVerticalAlign.Top
                            : PdfStringVerticalAlign.Bottom;

                    // The caption uses the same box as the add-on block and aligns to its top or
                    // bottom.
                    double strWidth = font.GetTextWidth(supplement);
                    this.painter.DrawString(supplement, font, left + Width - suppWidth, startSuppY, suppWidth,
                                                 suppHeight, strWidth, align,
                                                 textColor, null);
                }
            }
        }
        #endregion Protected Methods
    }
}
