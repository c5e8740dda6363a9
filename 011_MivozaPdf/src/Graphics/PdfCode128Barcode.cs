/*
 * Encodes Code 128 data that can mix subsets A, B and C in one symbol. GetDataToEncode walks the
 * input, chooses a start subset, inserts switch and shift symbols, and builds a weighted checksum
 * as it goes. It also rebuilds the firstName table so that each key in the returned string maps to
 * the entry of the subset it was encoded in. Keys that would clash are moved up in steps of 256 by
 * FindFreeKey, and the shift applied to the check key is kept in checkKeyOffset.
 * GetCheckSumSymbols runs GetDataToEncode again before it reads that offset, so firstName and
 * checkKeyOffset always belong to the current data.
 */
namespace Mivoza.Pdf.Graphics
{
    using System;
    using System.Text;
    using Mivoza.Pdf.Pcl;
    
    /// <summary>
    /// Represents "Code 128" barcode symbology.
    /// </summary>    
    public class PdfCode128Barcode : Mivoza.Pdf.Graphics.Pdf1DBarcode
    {
        /// <summary>
        /// When true, the check character is found by the remapped key (checksum + checkKeyOffset).
        /// When false, it is found by symbol value through GetSymbolByValue. Single-subset classes
        /// set it to false.
        /// </summary>
        protected bool isMixedBarcode;
        /// <summary>
        /// Offset between the raw check value and the key it was stored under after FindFreeKey
        /// moved it. It is only valid after GetDataToEncode has run for the current data.
        /// </summary>
        private int checkKeyOffset;
        /// <summary>
        /// Initializes a new instance of the PdfCode128Barcode class.
        /// </summary>
        public PdfCode128Barcode()
        {
            // Both quiet zones are set to 10 units here, before any data is assigned.
            QuietZones.Left = QuietZones.Right = 10d;
            isMixedBarcode = true;
        }
        
        /// <summary>
        /// Initializes a new instance of the PdfCode128Barcode class with the specified data.
        /// </summary>
        /// <param name="data">The data of this barcode.</param>        
        public PdfCode128Barcode(System.String data) : 
                this()
        {
            // Assigned after this() has run, so the quiet zones and the mixed flag are already set
            // when the data arrives.
            Data = data;
        }
        
        protected override void Initialize()
        {
            // Uses the stop key that the subset A table defines.
            stopSymbol = 'ÿ';
            // Covers ASCII 0 to 127 plus the five extra key characters. The encoder below then
            // sorts each character into a subset.
            allowedSymbols = "" + '\0' + '\u0001' + '\u0002' + '\u0003' + '\u0004' + '\u0005' + '\u0006' + '\a' +
                '\b' + '\t' + '\n' + '\v' + '\f' + '\r' + '\u000e' + '\u000f' +
                '\u0010' + '\u0011' + '\u0012' + '\u0013' + '\u0014' + '\u0015' + '\u0016' + '\u0017' +
                '\u0018' + '\u0019' + '\u001a' + '\u001b' + '\u001c' + '\u001d' + '\u001e' + '\u001f' +
                " !\"#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\\]^_`abcdefghijklmnopqrstuvwxyz{|}~" + '\u007f' +
                "ðñòóô";

            // Code 128 symbols sit directly next to each other, so no gap is inserted between
            // them.
            intercharacterGapSize = 0d;
            enableCheckSum = true;
            
            showCheckSum = false;
        }
        
        /// <summary>
        /// Gets symbols that represent the control character in this barcode.
        /// </summary>
        /// <returns>Control characters of this barcode.</returns>
        protected override internal System.Char[] GetCheckSumSymbols()
        {
            // When checksums are disabled, the method returns null rather than an empty array.
            if (enableCheckSum)
            {
                // This call also clears and refills firstName and resets checkKeyOffset, so the
                // lookups below see the table that matches this data.
                System.String encodedData = GetDataToEncode(data);
                
                // The start symbol's value seeds the sum, and each encoded key then adds its value
                // times its 1-based position.
                BarcodeCharacter pointerProvider = firstName[startSymbol];
                
                System.Int32 fileType = pointerProvider.Data;
                System.Int32 len;
                
                for (len = 0; len < encodedData.Length; len++)
                {
                    pointerProvider = firstName[encodedData[len]];
                    // A key that has no table entry adds nothing to the sum.
                    if (null != pointerProvider)
                    {
                        fileType += pointerProvider.Data * (len + 1);
                    }
                }
                
                // The weighted sum is reduced modulo 103, so the result is a value from 0 to 102.
                fileType %= 103;

                System.Char byteData = '\0';
                
                if (isMixedBarcode)
                {
                    // The offset maps the check value back to the key it was stored under. For
                    // example, if the sum is 5 and key 5 already held a data entry, FindFreeKey
                    // stored the check entry at 261 and the offset is 256, so 5 + 256 gives 261.
                    byteData = (System.Char)(fileType + checkKeyOffset);
                }
                else
                {
                    // Subset classes never move keys, so the check value can be looked up directly
                    // as a symbol.
                    byteData = GetSymbolByValue(fileType);
                }
                
                System.Char[] checkSums = new System.Char[1];
                checkSums[0] = byteData;
                return checkSums;
            }
            
            return null;
        }
        
        /// <summary>
        /// The method returns a string of table keys rather than the original text. Each key is
        /// paired in firstName with the subset entry it was encoded from, and checkSum mirrors the
        /// weighted sum that GetCheckSumSymbols computes later.
        /// </summary>
        protected override System.String GetDataToEncode(System.String originalData)
        {
            System.Int32 checkSum = 0;
            
            BarcodeCharacter pointerProvider = null;
            
            // These instances are used only as sources of tables, start and stop keys, and allowed
            // sets.
            PdfCode128ABarcode code128A = new PdfCode128ABarcode();
            PdfCode128BBarcode code128B = new PdfCode128BBarcode();
            PdfCode128CBarcode code128C = new PdfCode128CBarcode();
            
            // The table is rebuilt from scratch on every call, so no entry from earlier data is
            // left behind.
            firstName.Clear();
            
            // Null or empty data keeps only the start and stop entries and the '\0' entry from
            // subset A, and yields an empty string.
            if (System.String.IsNullOrEmpty(originalData))
            {
                startSymbol = code128A.StartSymbol;
                firstName[code128A.StartSymbol] = code128A.SymbolMap[code128A.StartSymbol];
                
                stopSymbol = code128A.StopSymbol;
                firstName[code128A.StopSymbol] = code128A.SymbolMap[code128A.StopSymbol];

                firstName['\0'] = code128A.SymbolMap['\0'];

                return "";
            }
            
            // A single character gets no remapping. It uses subset A if A holds it, otherwise
            // subset B, and its check key is the check symbol itself (checkKeyOffset is the
            // offset from the check value to it).
            if (1 == originalData.Length)
            {
                if (-1 != code128A.AllowedSymbols.IndexOf(originalData[0]))
                {
                    // The sum is seeded with the subset A start value. For "A": 103 + 33 = 136,
                    // and 136 mod 103 = 33, so GetSymbolByValue(33) gives the check symbol.
                    // checkKeyOffset is then that symbol's code minus 33.
                    checkSum = 103;
                    
                    startSymbol = code128A.StartSymbol;
                    firstName[code128A.StartSymbol] = code128A.SymbolMap[code128A.StartSymbol];
                    
                    stopSymbol = code128A.StopSymbol;
                    firstName[code128A.StopSymbol] = code128A.SymbolMap[code128A.StopSymbol];
                    
                    firstName[originalData[0]] = code128A.SymbolMap[originalData[0]];
                    
                    pointerProvider = code128A.SymbolMap[originalData[0]];
                    checkSum = (checkSum + pointerProvider.Data) % 103;
                    
                    System.Char byteData = code128A.GetSymbolByValue(checkSum);
                    
                    checkKeyOffset = byteData - checkSum;
                    firstName[byteData] = code128A.SymbolMap[byteData];
                    
                    return originalData;
                }
                
                // The character is not in subset A, so the sum is seeded with 104, the Code 128
                // start value for subset B.
                checkSum = 104;

                startSymbol = code128B.StartSymbol;
                firstName[code128B.StartSymbol] = code128B.SymbolMap[code128B.StartSymbol];
                
                stopSymbol = code128B.StopSymbol;
                firstName[code128B.StopSymbol] = code128B.SymbolMap[code128B.StopSymbol];

                firstName[originalData[0]] = code128B.SymbolMap[originalData[0]];

                pointerProvider = code128B.SymbolMap[originalData[0]];
                checkSum = (checkSum + pointerProvider.Data) % 103;

                System.Char byteData2 = code128B.GetSymbolByValue(checkSum);

                checkKeyOffset = byteData2 - checkSum;
                firstName[byteData2] = code128B.SymbolMap[byteData2];
                
                return originalData;
            }
            
            // Names the subset in use, "A", "B" or "C". The loop below branches on it.
            System.String crntObj = "";

            System.Int32 index = 0;

            System.Text.StringBuilder pcyEncodedData = new System.Text.StringBuilder();

            // This is the position weight for the next symbol; the start symbol takes no weight.
            System.Int32 logPosition = 1;
            
            // Two leading digits start in subset C, which packs each pair of digits into one
            // symbol.
            if (System.Char.IsDigit(originalData[0]) && System.Char.IsDigit(originalData[1]))
            {
                crntObj = "C";

                checkSum = 105;

                startSymbol = code128C.StartSymbol;
                firstName[code128C.StartSymbol] = code128C.SymbolMap[code128C.StartSymbol];

                // Turns the digit pair into a number from 0 to 99 and uses it as a key. For
                // example, "42" gives (4×10 + 2) = 42.
                System.Char byteData = (System.Char)((originalData[0] - '0') * 10 + (originalData[1] - '0'));

                System.Char result = FindFreeKey(byteData);

                firstName[result] = code128C.SymbolMap[byteData];

                pcyEncodedData.Append(result);

                index += 2;

                pointerProvider = code128C.SymbolMap[byteData];

                checkSum += pointerProvider.Data * logPosition;
                logPosition++;
            }
            else if (-1 != code128B.AllowedSymbols.IndexOf(originalData[0]) && 
                     -1 != code128B.AllowedSymbols.IndexOf(originalData[1]))
            {
                crntObj = "B";

                checkSum = 104;

                startSymbol = code128B.StartSymbol;
                firstName[code128B.StartSymbol] = code128B.SymbolMap[code128B.StartSymbol];

                System.Char byteData = FindFreeKey(originalData[0]);

                firstName[byteData] = code128B.SymbolMap[originalData[0]];

                pcyEncodedData.Append(byteData);

                byteData = FindFreeKey(originalData[1]);

                firstName[byteData] = code128B.SymbolMap[originalData[1]];

                pcyEncodedData.Append(byteData);

                index += 2;

                pointerProvider = code128B.SymbolMap[originalData[0]];

                checkSum += pointerProvider.Data * logPosition;
                logPosition++;

                pointerProvider = code128B.SymbolMap[originalData[1]];

                checkSum += pointerProvider.Data * logPosition;
                logPosition++;
            }
            else if (-1 != code128A.AllowedSymbols.IndexOf(originalData[0]) &&
                     -1 != code128A.AllowedSymbols.IndexOf(originalData[1]))
            {
                crntObj = "A";

                checkSum = 103;

                startSymbol = code128A.StartSymbol;
                firstName[code128A.StartSymbol] = code128A.SymbolMap[code128A.StartSymbol];

                System.Char byteData = FindFreeKey(originalData[0]);
                
                firstName[byteData] = code128A.SymbolMap[originalData[0]];

                pcyEncodedData.Append(byteData);

                byteData = FindFreeKey(originalData[1]);
                
                firstName[byteData] = code128A.SymbolMap[originalData[1]];

                pcyEncodedData.Append(byteData);

                index += 2;

                pointerProvider = code128A.SymbolMap[originalData[0]];

                checkSum += pointerProvider.Data * logPosition;
                logPosition++;

                pointerProvider = code128A.SymbolMap[originalData[1]];

                checkSum += pointerProvider.Data * logPosition;
                logPosition++;
            }
            else if (-1 != code128B.AllowedSymbols.IndexOf(originalData[0]))
            {
                crntObj = "B";

                checkSum = 104;

                startSymbol = code128B.StartSymbol;
                firstName[code128B.StartSymbol] = code128B.SymbolMap[code128B.StartSymbol];

                System.Char byteData = FindFreeKey(originalData[0]);

                firstName[byteData] = code128B.SymbolMap[originalData[0]];

                pcyEncodedData.Append(byteData);

                index += 1;

                pointerProvider = code128B.SymbolMap[originalData[0]];

                checkSum += pointerProvider.Data * logPosition;
                logPosition++;
            }
            else
            {
                crntObj = "A";

                checkSum = 103;

                startSymbol = code128A.StartSymbol;
                firstName[code128A.StartSymbol] = code128A.SymbolMap[code128A.StartSymbol];

                System.Char byteData = FindFreeKey(originalData[0]);

                firstName[byteData] = code128A.SymbolMap[originalData[0]];

                pcyEncodedData.Append(byteData);

                index += 1;

                pointerProvider = code128A.SymbolMap[originalData[0]];

                checkSum += pointerProvider.Data * logPosition;
                logPosition++;
            }
            
            // Each pass either encodes input in the current subset and advances index, or appends
            // a switch symbol and leaves index where it is, so the next pass handles the same
            // character in the new subset.
            while (index < originalData.Length)
            {
                if (crntObj == "A")
                {
                    // Counts the run of digits that starts at index.
                    System.Int32 charCounter = 0;

                    for (; index + charCounter < originalData.Length; charCounter++)
                    {
                        if (false == System.Char.IsDigit(originalData[index + charCounter]))
                        {
                            break;
                        }
                    }

                    // A run of four or more digits switches to C by appending 'ü'. For "AB1234",
                    // after A and B the run is 4, so 'ü' is weighted at position 3 and then "12"
                    // and "34" take positions 4 and 5.
                    if (charCounter >= 4)
                    {
                        crntObj = "C";

                        pcyEncodedData.Append('ü');

                        firstName['ü'] = code128A.SymbolMap['ü'];

                        pointerProvider = code128A.SymbolMap['ü'];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;

                        // Skipping to the next pass lets the C block encode the digits.
                        continue;
                    }
                    
                    // A character in A's set is encoded under a free key that points to A's entry
                    // for it.
                    if (-1 != code128A.AllowedSymbols.IndexOf(originalData[index]))
                    {
                        System.Char byteData = FindFreeKey(originalData[index]);

                        pcyEncodedData.Append(byteData);

                        firstName[byteData] = code128A.SymbolMap[originalData[index]];

                        pointerProvider = code128A.SymbolMap[originalData[index]];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;

                        index++;
                    }
                    else if (-1 != code128B.AllowedSymbols.IndexOf(originalData[index]))
                    {
                        // When the next character is also in B, the encoder switches to B for the
                        // rest of the data instead of shifting one character at a time.
                        if (index + 1 < originalData.Length &&
                            -1 != code128B.AllowedSymbols.IndexOf(originalData[index + 1]))
                        {
                            crntObj = "B";

                            pcyEncodedData.Append('û');

                            firstName['û'] = code128A.SymbolMap['û'];

                            pointerProvider = code128A.SymbolMap['û'];

                            checkSum += pointerProvider.Data * logPosition;
                            logPosition++;

                            continue;
                        }

                        // A lone B character is sent as the shift key followed by its B entry.
                        // These are two symbols, so two position weights are used.
                        pcyEncodedData.Append('ô');

                        firstName['ô'] = code128A.SymbolMap['ô'];

                        System.Char byteData = FindFreeKey(originalData[index]);

                        pcyEncodedData.Append(byteData);

                        firstName[byteData] = code128B.SymbolMap[originalData[index]];

                        pointerProvider = code128A.SymbolMap['ô'];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;

                        pointerProvider = code128B.SymbolMap[originalData[index]];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;

                        index++;
                    }
                }

                // This block mirrors the A block with the two subsets swapped. It runs in the same
                // pass only when crntObj is "B".
                if (crntObj == "B")
                {
                    System.Int32 charCounter = 0;

                    for (; index + charCounter < originalData.Length; charCounter++)
                    {
                        if (false == System.Char.IsDigit(originalData[index + charCounter]))
                        {
                            break;
                        }
                    }

                    // The same rule of four digits or more applies here, with the switch entry
                    // taken from B's table.
                    if (charCounter >= 4)
                    {
                        crntObj = "C";

                        pcyEncodedData.Append('ü');

                        firstName['ü'] = code128B.SymbolMap['ü'];

                        pointerProvider = code128B.SymbolMap['ü'];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;

                        continue;
                    }

                    if (-1 != code128B.AllowedSymbols.IndexOf(originalData[index]))
                    {
                        System.Char byteData = FindFreeKey(originalData[index]);

                        pcyEncodedData.Append(byteData);

                        firstName[byteData] = code128B.SymbolMap[originalData[index]];

                        pointerProvider = code128B.SymbolMap[originalData[index]];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;

                        index++;
                    }
                    else if (-1 != code128A.AllowedSymbols.IndexOf(originalData[index]))
                    {
                        // The encoder switches to A with the 'ú' key when the next character is
                        // also in A.
                        if (index + 1 < originalData.Length &&
                            -1 != code128A.AllowedSymbols.IndexOf(originalData[index + 1]))
                        {
                            crntObj = "A";

                            pcyEncodedData.Append('ú');

                            firstName['ú'] = code128B.SymbolMap['ú'];

                            pointerProvider = code128B.SymbolMap['ú'];

                            checkSum += pointerProvider.Data * logPosition;
                            logPosition++;

                            continue;
                        }

                        // Otherwise the character is sent as a one-character shift into A, which
                        // uses two position weights.
                        pcyEncodedData.Append('ô');

                        firstName['ô'] = code128B.SymbolMap['ô'];

                        System.Char byteData = FindFreeKey(originalData[index]);

                        pcyEncodedData.Append(byteData);

                        firstName[byteData] = code128A.SymbolMap[originalData[index]];

                        pointerProvider = code128B.SymbolMap['ô'];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;

                        pointerProvider = code128A.SymbolMap[originalData[index]];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;

                        index++;
                    }
                }

                // In C, each step either packs a digit pair or switches out. A switch leaves index
                // in place.
                if (crntObj == "C")
                {
                    // Digit pairs get their own free key as well, because a value such as 42 can
                    // collide with a text character key already in the table.
                    if (index + 1 < originalData.Length && System.Char.IsDigit(originalData[index]) && System.Char.IsDigit(originalData[index + 1]))
                    {
                        System.Char byteData = (System.Char)((originalData[index] - '0') * 10 + (originalData[index + 1] - '0'));

                        System.Char result = FindFreeKey(byteData);

                        firstName[result] = code128C.SymbolMap[byteData];

                        pcyEncodedData.Append(result);

                        index += 2;

                        pointerProvider = code128C.SymbolMap[byteData];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;
                    }
                    else if (index + 1 < originalData.Length &&
                            -1 != code128B.AllowedSymbols.IndexOf(originalData[index]) &&
                            -1 != code128B.AllowedSymbols.IndexOf(originalData[index+1]))
                    {
                        crntObj = "B";

                        pcyEncodedData.Append('û');

                        firstName['û'] = code128C.SymbolMap['û'];

                        pointerProvider = code128C.SymbolMap['û'];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;
                    }
                    else if (index + 1 < originalData.Length &&
                             -1 != code128A.AllowedSymbols.IndexOf(originalData[index]) &&
                             -1 != code128A.AllowedSymbols.IndexOf(originalData[index]))
                    {
                        crntObj = "A";

                        pcyEncodedData.Append('ú');

                        firstName['ú'] = code128C.SymbolMap['ú'];

                        pointerProvider = code128C.SymbolMap['ú'];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;
                    }
                    else if (-1 != code128B.AllowedSymbols.IndexOf(originalData[index]))
                    {
                        crntObj = "B";

                        pcyEncodedData.Append('û');

                        firstName['û'] = code128C.SymbolMap['û'];

                        pointerProvider = code128C.SymbolMap['û'];

                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;
                    }
                    else
                    {
                        crntObj = "A";
                        
                        pcyEncodedData.Append('ú');
                        
                        firstName['ú'] = code128C.SymbolMap['ú'];
                        
                        pointerProvider = code128C.SymbolMap['ú'];
                        
                        checkSum += pointerProvider.Data * logPosition;
                        logPosition++;
                    }
                }
            }
            
            // Reduces the sum the same way GetCheckSumSymbols does, so both arrive at the same
            // check value.
            checkSum %= 103;

            // The check symbol is taken from the subset A table whatever subset the data ended in.
            System.Char checkSymbol = code128A.GetSymbolByValue(checkSum);

            // The check value is pushed past any key already used in the table, and
            // checkKeyOffset records the shift so the check character can find this entry again.
            System.Char caseLogicId = FindFreeKey((System.Char)checkSum);
            
            // This offset is what GetCheckSumSymbols adds to its own sum to reach this entry.
            checkKeyOffset = caseLogicId - checkSum;
            
            firstName[caseLogicId] = code128A.SymbolMap[checkSymbol];

            // The stop key and its entry come from the subset A table.
            stopSymbol = code128A.StopSymbol;
            firstName[code128A.StopSymbol] = code128A.SymbolMap[code128A.StopSymbol];
            
            // The string holds only keys from firstName. Moved keys can lie above 255.
            return pcyEncodedData.ToString();
        }

        /// <summary>
        /// Finds the first key at or above key, in steps of 256, that has no entry in firstName.
        /// This lets one table hold the same character once for each subset and position that uses
        /// it.
        /// </summary>
        private System.Char FindFreeKey(System.Char key)
        {
            // Each step keeps the low byte of the key. For example, if 'A' (65) is taken the next
            // try is 321, and then 577.
            while (firstName.ContainsKey(key))
            {
                key = (System.Char)(key + 256);
            }

            return key;
        }
    }
}
