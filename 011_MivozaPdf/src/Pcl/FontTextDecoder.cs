/*
 * Turns the bytes of a shown string into one glyph per character code, with each glyph's Unicode
 * text. The constructor does all the setup: it picks the code lengths to try and fills per-length
 * code-to-text tables from the font's ToUnicode CMap, if it has one. Nothing changes that state
 * afterwards. DecodeGlyphs then walks the bytes, trying each length from shortest to longest. It
 * takes text from the CMap first, then from the simple font's encoding, and otherwise from the
 * code itself.
 */
namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Text;
    using Mivoza.Pdf.Content;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Encodings;
    using Mivoza.Pdf.Graphics;

    /// <summary>
    /// Decodes the strings a font shows into glyphs with Unicode text. A simple font reads one byte
    /// per code through its encoding; a Type0 font reads two-byte codes (or the lengths of its
    /// ToUnicode code space). A ToUnicode CMap, when present, gives the text of each code.
    /// </summary>
    internal class FontTextDecoder
    {
        private readonly PdfEncoding encoding;
        private readonly bool composite;
        private readonly bool unicodeCodes;
        /// <summary>
        /// Indexed by code length in bytes, from 1 to 4; slot 0 is never filled because Map clamps
        /// every length into 1..4.
        /// </summary>
        private readonly Dictionary<int, string>[] toUnicode = new Dictionary<int, string>[5];
        /// <summary>
        /// Lengths found in the CMap's codespacerange, kept without duplicates and sorted ascending
        /// once parsing ends.
        /// </summary>
        private readonly List<int> codeLengths = new List<int>();

        internal FontTextDecoder(PdfCosDictionary font, PdfEncodingCollection encodings)
        {
            this.composite = font.GetKeyValueAsString("/Subtype", "") == "/Type0";
            // The predefined UCS-2 CMaps (UniJIS-UCS2-H, UniGB-UCS2-V ...) take Unicode values as codes.
            this.unicodeCodes = this.composite && font.GetKeyValueAsString("/Encoding", "").Contains("-UCS2-");
            if (!this.composite)
            {
                // A given collection supplies the encoding; without one, it is built straight from
                // the /Encoding entry.
                this.encoding = encodings != null ? encodings.GetEncoding(font[PdfNames.Encoding]) : PdfEncoding.FromEncodingEntry(font[PdfNames.Encoding]);
            }

            PdfCosStream cmap = font[PdfNames.ToUnicode] as PdfCosStream;
            if (cmap != null && cmap.InternalStream != null)
            {
                MemoryStream data = new MemoryStream();
                cmap.DecodedStream.CopyTo(data);
                // Code page 28591 (ISO-8859-1) maps each byte to the char of the same value, so
                // the CMap's ASCII syntax reads unchanged.
                this.ParseCMap(Encoding.GetEncoding(28591).GetString(data.ToArray()));
            }

            // This default means DecodeGlyphs always has at least one length, so reading
            // codeLengths[0] cannot fail.
            if (this.codeLengths.Count == 0)
            {
                this.codeLengths.Add(this.composite ? 2 : 1);
            }
        }

        /// <summary>
        /// The encoding of a simple font; null for a Type0 font.
        /// </summary>
        internal PdfEncoding FontEncoding
        {
            get { return this.encoding; }
        }

        /// <summary>
        /// Splits the bytes into codes and gives one glyph per code.
        /// </summary>
        internal List<PdfTextGlyph> DecodeGlyphs(byte[] data)
        {
            List<PdfTextGlyph> glyphs = new List<PdfTextGlyph>();
            if (data == null)
            {
                return glyphs;
            }

            int index = 0;
            while (index < data.Length)
            {
                // Starts at the shortest length. If no candidate finds a mapping, length ends up
                // as the longest one that still fits. With lengths {1,2} and bytes 01 41, the
                // 1-byte code 01 has no entry and the 2-byte code 0141 does, so length becomes 2.
                int length = this.codeLengths[0];
                string text = null;
                int code = 0;
                foreach (int candidate in this.codeLengths)
                {
                    if (index + candidate > data.Length)
                    {
                        continue;
                    }

                    code = 0;
                    for (int i = 0; i < candidate; i++)
                    {
                        code = (code << 8) | data[index + i];
                    }

                    length = candidate;
                    if (this.toUnicode[candidate] != null && this.toUnicode[candidate].TryGetValue(code, out text))
                    {
                        break;
                    }
                }

                // When every candidate is too long for the remaining bytes, the shortest length is
                // cut to what remains, so trailing bytes still give a glyph. The code is then
                // rebuilt so it matches the final length.
                length = Math.Min(length, data.Length - index);
                code = 0;
                for (int i = 0; i < length; i++)
                {
                    code = (code << 8) | data[index + i];
                }

                if (text == null)
                {
                    char[] characters = this.encoding != null ? this.encoding.GetUnicode(code) : null;
                    // Without a CMap or encoding result, a Type0 font gives empty text, because
                    // its codes are not Unicode. A UCS-2 Type0 font or a simple font uses the code
                    // itself as the character.
                    text = characters != null ? new string(characters) : this.composite && !this.unicodeCodes ? string.Empty : ((char)code).ToString();
                }

                glyphs.Add(new PdfTextGlyph { Text = text, DisconnectEditor = code, QuoteOptions = length, GlyphCorners = new PdfPoint[4] { new PdfPoint(), new PdfPoint(), new PdfPoint(), new PdfPoint() } });
                // Length is at least 1 here, so the loop always advances.
                index += length;
            }

            return glyphs;
        }

        /// <summary>
        /// Reads the codespacerange, bfchar and bfrange sections of a ToUnicode CMap.
        /// </summary>
        private void ParseCMap(string cmap)
        {
            List<string> tokens = Tokenize(cmap);
            for (int i = 0; i < tokens.Count; i++)
            {
                if (tokens[i] == "begincodespacerange")
                {
                    // Entries come in low/high pairs, and the length comes from the low bound's
                    // hex digits: <0000> <FFFF> gives 2 bytes.
                    for (i++; i + 1 < tokens.Count && tokens[i] != "endcodespacerange"; i += 2)
                    {
                        int length = tokens[i].Length / 2;
                        if (length > 0 && length < 5 && !this.codeLengths.Contains(length))
                        {
                            this.codeLengths.Add(length);
                        }
                    }
                }
                else if (tokens[i] == "beginbfchar")
                {
                    for (i++; i + 1 < tokens.Count && tokens[i] != "endbfchar"; i += 2)
                    {
                        // Pairs of source code and destination text.
                        this.Map(tokens[i], HexToInt(tokens[i]), HexToText(tokens[i + 1]));
                    }
                }
                else if (tokens[i] == "beginbfrange")
                {
                    for (i++; i + 2 < tokens.Count && tokens[i] != "endbfrange"; i += 3)
                    {
                        int low = HexToInt(tokens[i]);
                        int high = HexToInt(tokens[i + 1]);
                        if (tokens[i + 2] == "[")
                        {
                            int j = i + 3;
                            // Array entries map consecutive codes from low; the high bound is not
                            // checked. Setting i to j - 2 makes the outer i += 3 land just past
                            // "]".
                            for (int code = low; j < tokens.Count && tokens[j] != "]"; code++, j++)
                            {
                                this.Map(tokens[i], code, HexToText(tokens[j]));
                            }

                            i = j - 2;
                        }
                        else
                        {
                            string start = HexToText(tokens[i + 2]);
                            // At most 65536 codes are mapped per range.
                            for (int code = low; code <= high && code - low < 65536; code++)
                            {
                                // The last character counts up through the range.
                                this.Map(tokens[i], code, start.Substring(0, start.Length - 1) + (char)(start[start.Length - 1] + code - low));
                            }
                        }
                    }
                }
            }

            this.codeLengths.Sort();
        }

        private void Map(string hexCode, int code, string text)
        {
            // The table is chosen by the source code's hex length, so <0041> goes into the 2-byte
            // table. This is the same length DecodeGlyphs uses for its lookup.
            int length = Math.Max(1, Math.Min(4, hexCode.Length / 2));
            if (this.toUnicode[length] == null)
            {
                this.toUnicode[length] = new Dictionary<int, string>();
            }

            this.toUnicode[length][code] = text;
        }

        /// <summary>
        /// Splits CMap text into operators, hex strings (without brackets) and array brackets.
        /// </summary>
        private static List<string> Tokenize(string text)
        {
            List<string> tokens = new List<string>();
            int i = 0;
            while (i < text.Length)
            {
                char c = text[i];
                if (c == '<')
                {
                    int end = text.IndexOf('>', i);
                    if (end < 0)
                    {
                        break;
                    }

                    // Whitespace inside hex strings is removed; a '<' with no closing '>' stops
                    // tokenizing.
                    tokens.Add(text.Substring(i + 1, end - i - 1).Replace(" ", "").Replace("\r", "").Replace("\n", ""));
                    i = end + 1;
                }
                else if (c == '[' || c == ']')
                {
                    tokens.Add(c.ToString());
                    i++;
                }
                else if (c == '%')
                {
                    // A comment runs to the end of its line and produces no token.
                    while (i < text.Length && text[i] != '\n' && text[i] != '\r')
                    {
                        i++;
                    }
                }
                else if (char.IsWhiteSpace(c))
                {
                    i++;
                }
                else
                {
                    int start = i;
                    // Operators and other words run until whitespace or a delimiter.
                    while (i < text.Length && !char.IsWhiteSpace(text[i]) && "<[]%".IndexOf(text[i]) < 0)
                    {
                        i++;
                    }

                    tokens.Add(text.Substring(start, i - start));
                }
            }

            return tokens;
        }

        private static int HexToInt(string hex)
        {
            int value;
            // Text that is not valid hex, or too long for an int, gives 0.
            return int.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out value) ? value : 0;
        }

        /// <summary>
        /// UTF-16BE text of a hex string.
        /// </summary>
        private static string HexToText(string hex)
        {
            if (hex.Length % 2 == 1)
            {
                // An odd-length string is padded with a trailing zero, so "4" reads as 40.
                hex += "0";
            }

            byte[] bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = (byte)HexToInt(hex.Substring(2 * i, 2));
            }

            // A single byte becomes the char of that value; longer strings decode as UTF-16BE, so
            // 00410042 gives "AB".
            return bytes.Length == 1 ? ((char)bytes[0]).ToString() : Encoding.BigEndianUnicode.GetString(bytes);
        }
    }
}
