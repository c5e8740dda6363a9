/*
 * Converts between single-byte PDF character codes and Unicode text. Each encoding holds a
 * 256-entry code-to-character table in which '\0' marks an undefined code, and builds the reverse
 * character-to-code map only when an encoding method first needs it. Create picks a base table by
 * name: a system code page, a copy of the PDF document encoding table, or the built-in
 * StandardEncoding list. FromEncodingEntry starts from such a base and writes a font's
 * /Differences over it. GetUnicode and GetString decode through the table, while Encodes,
 * CanEncode and GetBytes encode through the reverse map.
 */
using System.Collections.Generic;

namespace Mivoza.Pdf.Core.Encodings
{
    /// <summary>
    /// Single-byte encoding: maps each of the 256 codes to a Unicode character and back.
    /// </summary>
    public class PdfEncoding
    {
        protected readonly char[] codeToUnicode = new char[256];
        private Dictionary<char, byte> unicodeToCode;

        internal PdfEncoding(char[] codeToUnicode)
        {
            // The table is copied, so changes made through /Differences never reach the caller's
            // array or a shared instance; an array shorter than 256 makes Array.Copy throw.
            System.Array.Copy(codeToUnicode, this.codeToUnicode, 256);
        }

        /// <summary>
        /// True when the text holds a character that PDFDocEncoding cannot write, so it has to be
        /// written as UTF-16.
        /// </summary>
        internal static bool NeedsUnicode(string value)
        {
            // An empty string returns false; a null string throws when Length is read.
            for (int i = 0; i < value.Length; i++)
            {
                if (!Mivoza.Pdf.Pcl.PdfDocEncoding.Instance.Encodes(value[i]))
                {
                    return true;
                }
            }

            return false;
        }

        internal bool Encodes(char c)
        {
            // The reverse map is built once and cached, so table entries written after the first
            // encoding call are not seen by Encodes or GetBytes.
            this.BuildReverse();
            return this.unicodeToCode.ContainsKey(c);
        }

        private void BuildReverse()
        {
            if (this.unicodeToCode == null)
            {
                Dictionary<char, byte> map = new Dictionary<char, byte>();
                // Walking down from 255 lets lower codes overwrite higher ones, so a character
                // found at both 0x41 and 0xC1 encodes as 0x41.
                for (int i = 255; i >= 0; i--)
                {
                    // Undefined slots are skipped, but code 0 is always added, so the character
                    // '\0' encodes as byte 0.
                    if (this.codeToUnicode[i] != '\0' || i == 0)
                    {
                        map[this.codeToUnicode[i]] = (byte)i;
                    }
                }

                this.unicodeToCode = map;
            }
        }

        /// <summary>
        /// Encodes text; a character the encoding lacks is written as '?'.
        /// </summary>
        internal byte[] GetBytes(string value)
        {
            this.BuildReverse();
            // One byte per UTF-16 char, so each half of a surrogate pair is looked up on its own
            // and usually becomes '?'.
            byte[] result = new byte[value.Length];
            for (int i = 0; i < value.Length; i++)
            {
                byte code;
                result[i] = this.unicodeToCode.TryGetValue(value[i], out code) ? code : (byte)'?';
            }

            return result;
        }

        /// <summary>
        /// The base encodings by name: /WinAnsiEncoding, /MacRomanEncoding, /PDFDocEncoding, and
        /// /StandardEncoding for any other name (also the empty one).
        /// </summary>
        internal static PdfEncoding Create(string name)
        {
            switch (name)
            {
                case "/WinAnsiEncoding":
                    return FromCodePage(1252);
                case "/MacRomanEncoding":
                    return FromCodePage(10000);
                case "/PDFDocEncoding":
                    return new PdfEncoding(Mivoza.Pdf.Pcl.PdfDocEncoding.Instance.codeToUnicode);
                default:
                    return Standard();
            }
        }

        /// <summary>
        /// The encoding a font's /Encoding entry gives: a base encoding name, or a dictionary with
        /// /BaseEncoding and /Differences [code /glyph /glyph ... code /glyph ...].
        /// </summary>
        internal static PdfEncoding FromEncodingEntry(Mivoza.Pdf.Core.Cos.PdfCosObject encodingEntry)
        {
            Mivoza.Pdf.Core.Cos.PdfCosName name = encodingEntry as Mivoza.Pdf.Core.Cos.PdfCosName;
            if (name != null)
            {
                return Create(name.Value);
            }

            Mivoza.Pdf.Core.Cos.PdfCosDictionary dictionary = encodingEntry as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
            if (dictionary == null)
            {
                // Any entry that is neither a name nor a dictionary falls back to
                // StandardEncoding.
                return Create("");
            }

            PdfEncoding encoding = Create(dictionary.GetKeyValueAsString("/BaseEncoding", ""));
            Mivoza.Pdf.Core.Cos.PdfCosArray differences = dictionary["/Differences"] as Mivoza.Pdf.Core.Cos.PdfCosArray;
            if (differences != null)
            {
                // A number sets the next code, and each following glyph name takes that code and
                // then one more: [24 /a /b 40 /c] writes codes 24, 25 and 40.
                int code = 0;
                for (int i = 0; i < differences.Length; i++)
                {
                    Mivoza.Pdf.Core.Cos.PdfCosNumber number = differences[i] as Mivoza.Pdf.Core.Cos.PdfCosNumber;
                    Mivoza.Pdf.Core.Cos.PdfCosName glyph = differences[i] as Mivoza.Pdf.Core.Cos.PdfCosName;
                    char character;
                    if (number != null)
                    {
                        // A fractional number is truncated by the cast, so 65.7 becomes code 65.
                        code = (int)number.Value;
                    }
                    else if (glyph != null)
                    {
                        // Substring(1) drops the leading slash of the name. A code outside 0 to
                        // 255 or an unknown glyph name leaves the table unchanged, but the code
                        // still advances below.
                        if (code >= 0 && code < 256 && PdfAdobeGlyphList.TryGetChar(glyph.Value.Substring(1), out character))
                        {
                            encoding.codeToUnicode[code] = character;
                        }

                        code++;
                    }
                }
            }

            return encoding;
        }

        private static PdfEncoding FromCodePage(int codePage)
        {
            System.Text.Encoding codePageEncoding = System.Text.Encoding.GetEncoding(codePage);
            char[] table = new char[256];
            for (int i = 0; i < 256; i++)
            {
                // Each byte is decoded alone and only the first resulting char is kept.
                table[i] = codePageEncoding.GetChars(new byte[] { (byte)i })[0];
            }

            return new PdfEncoding(table);
        }

        /// <summary>
        /// Adobe StandardEncoding: ASCII with typographic quotes at 0x27 and 0x60, and the named
        /// glyphs of the upper half.
        /// </summary>
        private static PdfEncoding Standard()
        {
            char[] table = new char[256];
            // Only printable ASCII (32 to 126) is filled here; control codes, 127 and unlisted
            // upper codes stay '\0', which means undefined.
            for (int i = 32; i < 127; i++)
            {
                table[i] = (char)i;
            }

            table[0x27] = '\u2019';
            table[0x60] = '\u2018';
            string[] upper =
            {
                "A1 exclamdown", "A2 cent", "A3 sterling", "A4 fraction", "A5 yen", "A6 florin", "A7 section", "A8 currency",
                "A9 quotesingle", "AA quotedblleft", "AB guillemotleft", "AC guilsinglleft", "AD guilsinglright", "AE fi", "AF fl",
                "B1 endash", "B2 dagger", "B3 daggerdbl", "B4 periodcentered", "B6 paragraph", "B7 bullet", "B8 quotesinglbase",
                "B9 quotedblbase", "BA quotedblright", "BB guillemotright", "BC ellipsis", "BD perthousand", "BF questiondown",
                "C1 grave", "C2 acute", "C3 circumflex", "C4 tilde", "C5 macron", "C6 breve", "C7 dotaccent", "C8 dieresis",
                "CA ring", "CB cedilla", "CD hungarumlaut", "CE ogonek", "CF caron", "D0 emdash", "E1 AE", "E3 ordfeminine",
                "E8 Lslash", "E9 Oslash", "EA OE", "EB ordmasculine", "F1 ae", "F5 dotlessi", "F8 lslash", "F9 oslash", "FA oe",
                "FB germandbls"
            };
            foreach (string entry in upper)
            {
                char character;
                if (PdfAdobeGlyphList.TryGetChar(entry.Substring(3), out character))
                {
                    // Each entry is a two-digit hex code, a space, then a glyph name, so "A1
                    // exclamdown" puts the exclamdown glyph at code 161; a name the glyph list
                    // lacks leaves its code undefined.
                    table[System.Convert.ToInt32(entry.Substring(0, 2), 16)] = character;
                }
            }

            return new PdfEncoding(table);
        }

        /// <summary>
        /// The Unicode text of a code, or null for a code the encoding leaves undefined.
        /// </summary>
        internal char[] GetUnicode(int code)
        {
            // Only the low byte is used, so code 0x141 reads slot 0x41.
            char character = this.codeToUnicode[code & 0xFF];
            return character == '\0' ? null : new char[] { character };
        }

        /// <summary>
        /// True when every character of the text has a code in this encoding.
        /// </summary>
        internal bool CanEncode(string text)
        {
            for (int i = 0; i < text.Length; i++)
            {
                if (!this.Encodes(text[i]))
                {
                    return false;
                }
            }

            return true;
        }

        internal string GetString(byte[] data)
        {
            return this.GetString(data, 0, data.Length);
        }

        internal string GetString(byte[] data, int offset, int length)
        {
            char[] result = new char[length];
            for (int i = 0; i < length; i++)
            {
                // Undefined codes come out as '\0' characters in the string; they are not skipped.
                result[i] = this.codeToUnicode[data[offset + i]];
            }

            return new string(result);
        }
    }
}
