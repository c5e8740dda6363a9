/*
 * Reads a TrueType font's table directory and the metrics the PDF writer needs from the byte
 * buffer in the protected fields, then maps characters to glyph IDs and measures advance widths.
 * Load must run before any other member, because it fills the table offsets, metrics and character
 * map they read, and it throws when a required table is missing. ClipChars and ClipGlyphIDs
 * collect shown glyphs into a sorted map that WriteToUnicode turns into a ToUnicode CMap.
 * CreateDictionary then builds either a simple WinAnsi TrueType font or a Type0 font over an
 * Identity CID font, and either embeds the program at once or defers it to a pending object.
 */
namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Text;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Graphics.Fonts.TrueType;

    /// <summary>
    /// A TrueType font program: its tables (head, hhea, hmtx, maxp, cmap, OS/2, post, name), glyph
    /// lookup and widths, and the PDF font dictionaries that embed it as a Type0/CIDFontType2
    /// font with Identity-H encoding and a ToUnicode CMap of the characters shown.
    /// </summary>
    internal abstract class TrueTypeFont
    {
        /// <summary>
        /// Whole font file bytes; all table offsets read by Load index into this array from its
        /// start.
        /// </summary>
        protected byte[] data;
        /// <summary>
        /// Start of this font's offset table inside data, which is not zero when the font sits
        /// inside a collection.
        /// </summary>
        protected int fontOffset;
        /// <summary>
        /// Table tag to table offset, taken from the table directory as stored; Table turns a
        /// missing tag into an exception.
        /// </summary>
        private readonly Dictionary<string, int> tables = new Dictionary<string, int>();
        private readonly HeadTable head = new HeadTable();
        private readonly HheaTable hhea = new HheaTable();
        private readonly HmtxTable hmtx = new HmtxTable();
        private readonly MaxpTable maxp = new MaxpTable();
        private readonly OS2Table os2 = new OS2Table();
        private readonly PostTable post = new PostTable();
        private readonly CmapTable cmap = new CmapTable();
        /// <summary>
        /// Filled only by ReadCmap; code points above U+FFFF from a format 12 table never get in
        /// because keys are single chars.
        /// </summary>
        private readonly Dictionary<char, int> characterToGlyph = new Dictionary<char, int>();
        /// <summary>
        /// Glyph ID to the character it shows, with '\0' for glyphs recorded without a character.
        /// Sorting keeps the CMap entries in ascending glyph order.
        /// </summary>
        private readonly SortedDictionary<int, char> usedGlyphs = new SortedDictionary<int, char>();
        /// <summary>
        /// Set by the Type0 branch of CreateDictionary and cleared by the simple-font branch, so
        /// ClipChars rewrites a CMap only after a Type0 dictionary was built.
        /// </summary>
        private PdfCosStream toUnicode;

        /// <summary>
        /// Gets the PostScript name of the font.
        /// </summary>
        internal string Name { get; private set; }

        /// <summary>
        /// Gets or sets whether the font name carries a subset tag. The whole font program is
        /// embedded either way.
        /// </summary>
        internal bool Subset { get; set; }

        /// <summary>
        /// The ToUnicode CMap stream of the dictionary built last.
        /// </summary>
        internal PdfCosStream ToUnicode
        {
            get { return this.toUnicode; }
        }

        /// <summary>
        /// The font program.
        /// </summary>
        internal byte[] Program
        {
            // Calls the virtual FontProgram on every read, so a subclass decides which bytes count
            // as the program.
            get { return this.FontProgram(); }
        }

        /// <summary>
        /// Reads the font tables.
        /// </summary>
        internal void Load()
        {
            // numTables is at byte 4 of the offset table, and the 16-byte table records start at
            // byte 12. Each record holds a tag, checksum, offset and length, and only the tag and
            // the offset at +8 are kept.
            int numTables = this.UShort(this.fontOffset + 4);
            for (int i = 0; i < numTables; i++)
            {
                int entry = this.fontOffset + 12 + (16 * i);
                this.tables[Encoding.ASCII.GetString(this.data, entry, 4)] = (int)this.UInt(entry + 8);
            }

            int p = this.Table("head");
            // Reads the head fields unitsPerEm at 18, the xMin, yMin, xMax and yMax bounds at 36
            // to 42, and macStyle at 44. Every width and descriptor value later divides by
            // UnitsPerEm.
            this.head.UnitsPerEm = (ushort)this.UShort(p + 18);
            this.head.Bounds = new double[] { this.Short(p + 36), this.Short(p + 38), this.Short(p + 40), this.Short(p + 42) };
            this.head.MacStyle = (ushort)this.UShort(p + 44);

            p = this.Table("hhea");
            this.hhea.Ascender = this.Short(p + 4);
            this.hhea.Descender = this.Short(p + 6);
            // Only numberOfHMetrics advance widths are stored; glyphs past it take the last width,
            // see AdvanceWidth.
            this.hhea.NumberOfHMetrics = this.UShort(p + 34);

            p = this.Table("maxp");
            this.maxp.NumGlyphs = (uint)this.UShort(p + 4);

            p = this.Table("hmtx");
            this.hmtx.AdvanceWidth = new ushort[this.hhea.NumberOfHMetrics];
            for (int i = 0; i < this.hhea.NumberOfHMetrics; i++)
            {
                // Reads the 4-byte hmtx records, each an advance width followed by a left side
                // bearing, keeping only the width.
                this.hmtx.AdvanceWidth[i] = (ushort)this.UShort(p + (4 * i));
            }

            if (this.tables.ContainsKey("OS/2"))
            {
                p = this.Table("OS/2");
                this.os2.WeightClass = this.UShort(p + 4);
                this.os2.TypoAscender = this.Short(p + 68);
                this.os2.TypoDescender = this.Short(p + 70);
                // sCapHeight exists only from OS/2 version 2 on, so older tables, and fonts with
                // no OS/2 table, fall back to the hhea ascender. WeightClass then stays at its
                // default, which gives StemV 80.
                this.os2.CapHeight = this.UShort(p) >= 2 ? this.Short(p + 88) : this.hhea.Ascender;
            }
            else
            {
                this.os2.CapHeight = this.hhea.Ascender;
            }

            if (this.tables.ContainsKey("post"))
            {
                p = this.Table("post");
                // italicAngle is a 16.16 fixed number: the signed high half plus the fraction. For
                // example 0xFFF3 and 0x8000 give -13 + 0.5 = -12.5.
                this.post.ItalicAngle = this.Short(p + 4) + (this.UShort(p + 6) / 65536.0);
                this.post.IsFixedPitch = this.UInt(p + 12);
            }

            // The cmap and name tables are read last. ReadCmap throws if there is no cmap, while a
            // missing name table only yields a fallback name.
            this.ReadCmap();
            this.Name = this.ReadName();
        }

        /// <summary>
        /// The glyph of a character, or -1 when the font has none.
        /// </summary>
        internal int GetGlyphID(char character)
        {
            int glyph;
            return this.characterToGlyph.TryGetValue(character, out glyph) ? glyph : -1;
        }

        /// <summary>
        /// The advance width of a glyph in thousandths of the font size.
        /// </summary>
        internal int GetGlyphWidth(int glyph)
        {
            // Scales font units to thousandths of an em. For example an advance of 1229 with 2048
            // units per em gives round(600.1) = 600.
            return (int)Math.Round(this.AdvanceWidth(glyph) * 1000.0 / this.head.UnitsPerEm);
        }

        /// <summary>
        /// The advance width of a glyph in units of a 2048-unit em.
        /// </summary>
        internal ushort GetGlyphEmWidth(int glyph)
        {
            // Rescales to a 2048-unit em. For example 500 units with 1000 units per em gives 1024.
            return (ushort)Math.Round(this.AdvanceWidth(glyph) * 2048.0 / this.head.UnitsPerEm);
        }

        /// <summary>
        /// Records the glyphs shown with the font.
        /// </summary>
        internal void ClipGlyphIDs(int[] glyphs)
        {
            foreach (int glyph in glyphs)
            {
                // Negative IDs from failed lookups are dropped, and a glyph already present keeps
                // its character instead of being reset to '\0'.
                if (glyph >= 0 && !this.usedGlyphs.ContainsKey(glyph))
                {
                    // '\0' marks a glyph with no known character, so WriteToUnicode leaves it out
                    // of the CMap.
                    this.usedGlyphs[glyph] = '\0';
                }
            }
        }

        /// <summary>
        /// Records the characters shown with the font, and rewrites the ToUnicode CMap with them.
        /// </summary>
        internal void ClipChars(string characters)
        {
            foreach (char character in characters)
            {
                int glyph = this.GetGlyphID(character);
                if (glyph >= 0)
                {
                    // Overwrites any earlier entry, so when two characters share a glyph the last
                    // one clipped is the one the CMap maps back to.
                    this.usedGlyphs[glyph] = character;
                }
            }

            // Only a Type0 dictionary has a CMap stream. Before CreateDictionary, or after a
            // simple font was built, the characters are just recorded.
            if (this.toUnicode != null)
            {
                this.WriteToUnicode();
            }
        }

        /// <summary>
        /// Builds the Type0 font dictionary, or without subset a simple TrueType font dictionary.
        /// With embed the font program goes into /FontFile2: at once, or with subset when the
        /// document is saved.
        /// </summary>
        internal PdfCosDictionary CreateDictionary(bool embed, bool subset)
        {
            double scale = 1000.0 / this.head.UnitsPerEm;
            // Spaces are removed from the name, for example "Arial Bold" becomes /ArialBold. With
            // subset a fresh random tag is prefixed, giving for example /QWERTY+ArialBold.
            string baseFont = "/" + this.Name.Replace(" ", string.Empty);
            if (subset)
            {
                baseFont = "/" + SubsetTag() + "+" + baseFont.Substring(1);
            }

            PdfCosDictionaryContainer descriptor = new PdfCosDictionaryContainer();
            descriptor[PdfNames.Type] = PdfNames.FontDescriptor;
            descriptor[PdfNames.FontName] = new PdfCosName(baseFont);
            // Descriptor flag bits: 1 for fixed pitch, 32 for nonsymbolic (always set), and 64 for
            // italic. For example a proportional italic font gives 96.
            int flags = (this.post.IsFixedPitch != 0 ? 1 : 0) | 32 | (this.post.ItalicAngle != 0 ? 64 : 0);
            descriptor[PdfNames.Flags] = new PdfCosNumber(flags);
            // Scales the head bounds to glyph space. For example an xMax of 2048 with 2048 units
            // per em becomes 1000.
            descriptor[PdfNames.FontBBox] = new PdfCosArray(new double[] { this.head.Bounds[0] * scale, this.head.Bounds[1] * scale, this.head.Bounds[2] * scale, this.head.Bounds[3] * scale });
            descriptor[PdfNames.ItalicAngle] = new PdfCosNumber(this.post.ItalicAngle);
            descriptor[PdfNames.Ascent] = new PdfCosNumber(this.hhea.Ascender * scale);
            descriptor[PdfNames.Descent] = new PdfCosNumber(this.hhea.Descender * scale);
            descriptor[PdfNames.CapHeight] = new PdfCosNumber(this.os2.CapHeight * scale);
            // The OS/2 weight class chooses StemV: 700 (bold) gives 120, while 400 or a missing
            // OS/2 table gives 80.
            descriptor[PdfNames.StemV] = new PdfCosNumber(this.os2.WeightClass > 500 ? 120 : 80);
            if (embed && !subset)
            {
                PdfCosStream fontFile = new PdfCosStream();
                byte[] program = this.FontProgram();
                fontFile.InternalStream = new PdfBlockStream();
                fontFile.InternalStream.Write(program, 0, program.Length);
                // Length1 records the uncompressed program length, which a PDF reader needs for an
                // embedded TrueType program.
                fontFile[PdfNames.Length1] = new PdfCosNumber(program.Length);
                descriptor[PdfNames.FontFile2] = fontFile;
            }

            if (!subset)
            {
                // A font that is not subset is a simple TrueType font: one byte a character, codes
                // of WinAnsiEncoding from 32 to 255 (PdfAnsiTrueTypeFont).
                double[] widths = new double[224];
                for (int code = 32; code < 256; code++)
                {
                    // Each WinAnsi code is mapped to its Unicode character and then to a glyph.
                    // Widths are indexed from code 32, so code 65 goes in slot 33, and a character
                    // the font lacks gets width 0.
                    int glyph = this.GetGlyphID(FontEncodings.Default.GetUnicode(code)[0]);
                    widths[code - 32] = glyph >= 0 ? this.GetGlyphWidth(glyph) : 0;
                }

                PdfCosDictionaryContainer simpleFont = new PdfCosDictionaryContainer();
                simpleFont[PdfNames.Type] = PdfNames.Font;
                simpleFont["/Subtype"] = new PdfCosName("/TrueType");
                simpleFont[PdfNames.BaseFont] = new PdfCosName(baseFont);
                simpleFont[PdfNames.FirstChar] = new PdfCosNumber(32);
                simpleFont[PdfNames.LastChar] = new PdfCosNumber(255);
                simpleFont[PdfNames.Widths] = new PdfCosArray(widths);
                simpleFont[PdfNames.Encoding] = PdfNames.WinAnsiEncoding;
                simpleFont[PdfNames.FontDescriptor] = descriptor;
                // Without a ToUnicode stream, later ClipChars calls only record glyphs and write
                // no CMap.
                this.toUnicode = null;
                return simpleFont;
            }

            PdfCosDictionary systemInfo = new PdfCosDictionary();
            systemInfo[PdfNames.Registry] = new PdfCosString("Adobe");
            systemInfo[PdfNames.Ordering] = new PdfCosString("Identity");
            systemInfo[PdfNames.Supplement] = new PdfCosNumber(0);

            PdfCosDictionaryContainer cidFont = new PdfCosDictionaryContainer();
            cidFont[PdfNames.Type] = PdfNames.Font;
            cidFont[PdfNames.Subtype] = PdfNames.CIDFontType2;
            cidFont[PdfNames.BaseFont] = new PdfCosName(baseFont);
            cidFont[PdfNames.CIDSystemInfo] = systemInfo;
            cidFont[PdfNames.FontDescriptor] = descriptor;
            // DW 1000 is the width of every CID not listed in W, and the W array here is left
            // empty.
            cidFont[PdfNames.DW] = new PdfCosNumber(1000);
            cidFont[PdfNames.W] = new PdfCosArray();
            // With Identity-H encoding and an Identity CIDToGIDMap, the two-byte codes in content
            // strings are glyph IDs themselves, which is why the ToUnicode CMap is keyed by glyph
            // ID.
            cidFont[PdfNames.CIDToGIDMap] = PdfNames.Identity;

            this.toUnicode = new PdfCosStream();
            this.toUnicode.InternalStream = new PdfBlockStream();
            // Writes the CMap of the characters clipped so far. Later ClipChars calls rewrite the
            // same stream, which the font dictionary refers to.
            this.WriteToUnicode();

            PdfCosArray descendants = new PdfCosArray();
            descendants.Add(cidFont);
            PdfCosDictionaryContainer font = new PdfCosDictionaryContainer();
            font[PdfNames.Type] = PdfNames.Font;
            font[PdfNames.Subtype] = PdfNames.Type0;
            font[PdfNames.BaseFont] = new PdfCosName(baseFont);
            font[PdfNames.Encoding] = PdfNames.IdentityH;
            font[PdfNames.DescendantFonts] = descendants;
            font[PdfNames.ToUnicode] = this.toUnicode;
            if (embed && subset)
            {
                // The program is embedded when the document is saved (PageHelper), together
                // with the ToUnicode CMap of the characters shown by then.
                font["/XFPDF:P"] = new PendingFontProgram(new TrueTypeFontEmbedder(this));
            }

            return font;
        }

        /// <summary>
        /// Finds an installed font file of a family (file names compared without spaces, case
        /// ignored), or null.
        /// </summary>
        internal static Stream FontStreamFromFamily(string family, int style)
        {
            if (string.IsNullOrEmpty(family))
            {
                return null;
            }

            string wanted = family.Replace(" ", string.Empty).ToLowerInvariant();
            // Folders are searched in this order and the first matching file wins. An empty folder
            // path, for example when the platform has no Fonts special folder, is skipped.
            string[] folders =
            {
                Environment.GetFolderPath(Environment.SpecialFolder.Fonts),
                "/usr/share/fonts",
                "/usr/local/share/fonts",
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".fonts")
            };
            foreach (string folder in folders)
            {
                if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder))
                {
                    continue;
                }

                foreach (string file in Directory.GetFiles(folder, "*.ttf", SearchOption.AllDirectories))
                {
                    // The file name loses spaces and hyphens, but the wanted name only loses
                    // spaces. For example "Open Sans" with style 0 matches OpenSans-Regular.ttf as
                    // "opensansregular", while any other style needs an exact match such as
                    // OpenSans.ttf.
                    string name = Path.GetFileNameWithoutExtension(file).Replace(" ", string.Empty).Replace("-", string.Empty).ToLowerInvariant();
                    if (name == wanted || (style == 0 && name == wanted + "regular"))
                    {
                        // The file is read whole into memory, so no file handle stays open with
                        // the returned stream.
                        return new MemoryStream(File.ReadAllBytes(file));
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// The bytes of this font's program (one font of a collection is taken out whole).
        /// </summary>
        protected virtual byte[] FontProgram()
        {
            return this.data;
        }

        private double AdvanceWidth(int glyph)
        {
            if (this.hmtx.AdvanceWidth == null || this.hmtx.AdvanceWidth.Length == 0)
            {
                return 0;
            }

            // Glyphs from numberOfHMetrics on, and out-of-range IDs, reuse the last stored
            // advance. For example with 3 metrics, glyph 7 takes AdvanceWidth[2].
            return glyph >= 0 && glyph < this.hmtx.AdvanceWidth.Length ? this.hmtx.AdvanceWidth[glyph] : this.hmtx.AdvanceWidth[this.hmtx.AdvanceWidth.Length - 1];
        }

        private void WriteToUnicode()
        {
            StringBuilder cmapText = new StringBuilder();
            cmapText.Append("/CIDInit /ProcSet findresource begin\n12 dict begin\nbegincmap\n");
            cmapText.Append("/CIDSystemInfo << /Registry (Adobe) /Ordering (UCS) /Supplement 0 >> def\n/CMapName /Adobe-Identity-UCS def\n/CMapType 2 def\n");
            cmapText.Append("1 begincodespacerange\n<0000> <FFFF>\nendcodespacerange\n");
            List<KeyValuePair<int, char>> mapped = new List<KeyValuePair<int, char>>();
            foreach (KeyValuePair<int, char> entry in this.usedGlyphs)
            {
                // Glyphs recorded by ClipGlyphIDs with no character get no CMap entry.
                if (entry.Value != '\0')
                {
                    mapped.Add(entry);
                }
            }

            // Writes bfchar blocks of at most 100 entries each, so for example 250 mapped glyphs
            // give blocks of 100, 100 and 50.
            for (int start = 0; start < mapped.Count; start += 100)
            {
                int count = Math.Min(100, mapped.Count - start);
                cmapText.Append(count.ToString(CultureInfo.InvariantCulture)).Append(" beginbfchar\n");
                for (int i = start; i < start + count; i++)
                {
                    // Each entry maps a glyph ID to a UTF-16 code unit as four hex digits, for
                    // example glyph 36 showing 'A' gives <0024> <0041>.
                    cmapText.AppendFormat(CultureInfo.InvariantCulture, "<{0:X4}> <{1:X4}>\n", mapped[i].Key, (int)mapped[i].Value);
                }

                cmapText.Append("endbfchar\n");
            }

            cmapText.Append("endcmap\nCMapName currentdict /CMap defineresource pop\nend\nend\n");
            byte[] bytes = Encoding.ASCII.GetBytes(cmapText.ToString());
            // Clears the stream before writing, so each call replaces the whole CMap instead of
            // appending to it.
            this.toUnicode.InternalStream.SetLength(0);
            this.toUnicode.InternalStream.Write(bytes, 0, bytes.Length);
        }

        private static string SubsetTag()
        {
            // Builds a six-letter tag of A to Z from a new Random on each call, so every subset
            // dictionary gets its own tag.
            Random random = new Random();
            char[] tag = new char[6];
            for (int i = 0; i < tag.Length; i++)
            {
                tag[i] = (char)('A' + random.Next(26));
            }

            return new string(tag);
        }

        /// <summary>
        /// Reads the Unicode subtable of the cmap (platform 3 encoding 10 or 1, else platform 0),
        /// formats 4 and 12.
        /// </summary>
        private void ReadCmap()
        {
            int p = this.Table("cmap");
            this.cmap.NumTables = (ushort)this.UShort(p + 2);
            this.cmap.EncodingRecords = new EncodingRecord[this.cmap.NumTables];
            int best = -1;
            int bestRank = 0;
            for (int i = 0; i < this.cmap.NumTables; i++)
            {
                EncodingRecord record = new EncodingRecord();
                record.PlatformID = (ushort)this.UShort(p + 4 + (8 * i));
                record.EncodingID = (ushort)this.UShort(p + 6 + (8 * i));
                record.Offset = (int)this.UInt(p + 8 + (8 * i));
                record.Format = (ushort)this.UShort(p + record.Offset);
                this.cmap.EncodingRecords[i] = record;
                // Ranks the encodings as 3/10 = 4, 3/1 = 3, platform 0 = 2 and 3/0 = 1. Only
                // formats 4 and 12 qualify, ties keep the earlier record, and rank 0 is never
                // chosen.
                int rank = record.PlatformID == 3 && record.EncodingID == 10 ? 4 : record.PlatformID == 3 && record.EncodingID == 1 ? 3 : record.PlatformID == 0 ? 2 : record.PlatformID == 3 && record.EncodingID == 0 ? 1 : 0;
                if ((record.Format == 4 || record.Format == 12) && rank > bestRank)
                {
                    best = i;
                    bestRank = rank;
                }
            }

            if (best < 0)
            {
                // With no usable subtable the character map stays empty, so GetGlyphID returns -1
                // for every character.
                return;
            }

            EncodingRecord chosen = this.cmap.EncodingRecords[best];
            int t = p + chosen.Offset;
            if (chosen.Format == 4)
            {
                int segments = this.UShort(t + 6) / 2;
                int ends = t + 14;
                // Format 4 stores segCountX2 at +6 and four parallel arrays of segCount values
                // from +14: endCode, then startCode after a 2-byte pad, then idDelta, then
                // idRangeOffset.
                int starts = ends + (2 * segments) + 2;
                int deltas = starts + (2 * segments);
                int rangeOffsets = deltas + (2 * segments);
                for (int s = 0; s < segments; s++)
                {
                    int end = this.UShort(ends + (2 * s));
                    int start = this.UShort(starts + (2 * s));
                    int delta = this.Short(deltas + (2 * s));
                    int rangeOffset = this.UShort(rangeOffsets + (2 * s));
                    // The 0xFFFF check leaves out the terminating segment that format 4 tables end
                    // with.
                    for (int c = start; c <= end && c != 0xFFFF; c++)
                    {
                        int glyph;
                        if (rangeOffset == 0)
                        {
                            // The delta is added modulo 65536. For example 'A' (0x41) with delta
                            // -29 gives glyph 36.
                            glyph = (c + delta) & 0xFFFF;
                        }
                        else
                        {
                            // idRangeOffset counts bytes from the position of its own entry, so
                            // the glyph index array is reached through that entry's address plus 2
                            // bytes per code after the start.
                            int address = rangeOffsets + (2 * s) + rangeOffset + (2 * (c - start));
                            glyph = this.UShort(address);
                            if (glyph != 0)
                            {
                                glyph = (glyph + delta) & 0xFFFF;
                            }
                        }

                        // Glyph 0 is .notdef, so characters that map to it stay absent and
                        // GetGlyphID reports them as -1.
                        if (glyph != 0)
                        {
                            this.characterToGlyph[(char)c] = glyph;
                        }
                    }
                }
            }
            else
            {
                uint groups = this.UInt(t + 12);
                for (uint g = 0; g < groups; g++)
                {
                    // Format 12 stores numGroups at +12 and 12-byte groups from +16 holding start
                    // code, end code and start glyph. For example a group from 0x20 to 0x7E
                    // starting at glyph 3 maps 'A' to 36.
                    int group = t + 16 + (int)(12 * g);
                    uint start = this.UInt(group);
                    uint end = this.UInt(group + 4);
                    uint glyph = this.UInt(group + 8);
                    for (uint c = start; c <= end && c <= 0xFFFF; c++, glyph++)
                    {
                        this.characterToGlyph[(char)c] = (int)glyph;
                    }
                }
            }

            foreach (KeyValuePair<char, int> entry in this.characterToGlyph)
            {
                // Copies the decoded map into the chosen record, so the record holds the same
                // mapping the lookups use.
                chosen.EncodingMap[entry.Key] = entry.Value;
            }
        }

        /// <summary>
        /// The PostScript name (name ID 6), else the full name (4) or family (1).
        /// </summary>
        private string ReadName()
        {
            if (!this.tables.ContainsKey("name"))
            {
                return "TrueTypeFont";
            }

            int p = this.Table("name");
            int count = this.UShort(p + 2);
            int strings = p + this.UShort(p + 4);
            // Name IDs are tried in the order 6, 4, 1, and within each ID the first record with a
            // non-empty string on a readable platform is returned.
            foreach (int wanted in new[] { 6, 4, 1 })
            {
                for (int i = 0; i < count; i++)
                {
                    int record = p + 6 + (12 * i);
                    int platform = this.UShort(record);
                    int nameId = this.UShort(record + 6);
                    int length = this.UShort(record + 8);
                    int offset = this.UShort(record + 10);
                    if (nameId != wanted || length == 0)
                    {
                        continue;
                    }

                    if (platform == 3 || platform == 0)
                    {
                        // Platforms 3 and 0 store UTF-16 big-endian strings. Other platforms are
                        // skipped, apart from platform 1.
                        return Encoding.BigEndianUnicode.GetString(this.data, strings + offset, length);
                    }

                    if (platform == 1)
                    {
                        return Encoding.ASCII.GetString(this.data, strings + offset, length);
                    }
                }
            }

            return "TrueTypeFont";
        }

        private int Table(string tag)
        {
            int offset;
            if (!this.tables.TryGetValue(tag, out offset))
            {
                // Thrown during Load for a missing head, hhea, maxp, hmtx or cmap table, which are
                // read without a presence check.
                throw new Mivoza.Pdf.Core.Exceptions.PdfInvalidDataException("The font has no " + tag + " table.");
            }

            return offset;
        }

        private int UShort(int offset)
        {
            // Big-endian, as in every TrueType table. For example bytes 0x12 and 0x34 give 0x1234.
            return (this.data[offset] << 8) | this.data[offset + 1];
        }

        private short Short(int offset)
        {
            // Reinterprets the 16 bits as signed, so 0xFFFF becomes -1.
            return (short)this.UShort(offset);
        }

        private uint UInt(int offset)
        {
            return ((uint)this.data[offset] << 24) | ((uint)this.data[offset + 1] << 16) | ((uint)this.data[offset + 2] << 8) | this.data[offset + 3];
        }
    }
}
