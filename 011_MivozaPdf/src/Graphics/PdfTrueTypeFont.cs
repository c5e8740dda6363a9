/*
 * Wraps a TrueType font for PDF output, built either from an existing font dictionary or from a
 * font program read from a stream. Stream constructors load the font file and let it build the PDF
 * font dictionary. RefreshMetrics then reads widths and descriptor metrics back out of that
 * dictionary, so the dictionary is the shared source of metrics. A simple /TrueType font writes
 * text through its single-byte encoding, while a composite font writes two-byte glyph IDs as hex
 * strings. Glyphs chosen for output are registered through ClearText or AddGlyphsToSubset, which
 * clip the font file and extend the descendant font's W array.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Encodings;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
  public class PdfTrueTypeFont : PdfFont
  {
    /// <summary>
    /// Loaded font program. It stays null when a parsed dictionary is read without asImage, and
    /// most methods then fall back to the encoding or the width table.
    /// </summary>
    private TrueTypeFont trueTypeFont;
    /// <summary>
    /// Flat triples of first code, last code and width, filled by RefreshWidths and scanned by
    /// GetCharacterWidth only when no font file is loaded.
    /// </summary>
    private ushort[] widths;
    /// <summary>
    /// When true, ClearText also hands the characters to ClipChars.
    /// </summary>
    protected bool enableTextCopy;
    /// <summary>
    /// Initialize sets this to true; the Subset setter acts only while it is true.
    /// </summary>
    private bool subsetFonts;
    private string name;

    internal PdfTrueTypeFont(PdfCosDictionary dictionary, bool asImage)
    {
      CosDictionary = dictionary;
      PdfCosDictionary fontDesc = CosDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;
      if (fontDesc != null)
      {
        PdfCosStream fontStream = fontDesc[PdfNames.FontFile2] as PdfCosStream;
        // The embedded font program is loaded only when asImage is true. Otherwise the name comes
        // from /BaseFont with the leading slash and any subset tag removed, so /ABCDEF+Arial
        // becomes Arial.
        if (fontStream != null && asImage != false)
        {
          trueTypeFont = new TrueTypeFontFile(fontStream.DecodedStream);
          name = trueTypeFont.Name;
        }
        else
        {
          name = dictionary.GetKeyValueAsString("/BaseFont", "/").Substring(1);
          // remove prefix
          int prefixIndex = name.IndexOf("+");
          if (prefixIndex != -1)
          {
            name = name.Substring(prefixIndex + 1);
          }
        }
      }

      // /Encoding may be a name or a dictionary holding /BaseEncoding. When neither yields a name,
      // an empty string is passed to PdfEncoding.Create.
      PdfCosName encodingName = dictionary[PdfNames.Encoding] as PdfCosName;
      if (encodingName == null)
      {
        PdfCosDictionary encodingDict = dictionary[PdfNames.Encoding] as PdfCosDictionary;
        if (encodingDict != null)
        {
          encodingName = encodingDict[PdfNames.BaseEncoding] as PdfCosName;
        }
      }
      var baseEncoding = encodingName != null ? encodingName.Value : "";
      encoding = PdfEncoding.Create(baseEncoding);
      enableTextCopy = true;
      // Fills the width table and fontMetrics from the dictionary; fontMetrics is left as is when
      // no descriptor is found.
      RefreshMetrics();
    }

    internal PdfTrueTypeFont(Stream stream, double size, bool embed)
      : this(stream, size, embed, false)
    {
    }

    internal PdfTrueTypeFont(Stream stream, double size, bool embed, bool subsetFonts)
    {
      Size = size;
      trueTypeFont = new TrueTypeFontFile(stream);
      Initialize(embed, subsetFonts);
    }

    /// <summary>
    /// Takes over the source's font file object, dictionary, metrics and encoding. The widths, name
    /// and the two flags are not set here and keep their default values.
    /// </summary>
    internal PdfTrueTypeFont(PdfTrueTypeFont font)
    {
      Size = font.Size;
      trueTypeFont = font.TrueTypeFont;
      CosDictionary = font.CosDictionary;
      fontMetrics = font.fontMetrics;
      encoding = font.Encoding;
    }

    /// <summary>
    /// FontIndex is set before Initialize calls Load, so the chosen index is in place when the file
    /// is read.
    /// </summary>
    internal PdfTrueTypeFont(Stream stream, int index, double size, bool embed, bool subsetFonts)
    {
      Size = size;
      trueTypeFont = new TrueTypeFontFile(stream) { FontIndex = index };
      Initialize(embed, subsetFonts);
    }

    /// <summary>
    /// The component that embeds the font program when the document is saved.
    /// </summary>
    internal TrueTypeFontEmbedder Embedder { get; set; }

    internal TrueTypeFont TrueTypeFont
    {
      get { return trueTypeFont; }
      set { trueTypeFont = value; }
    }

    /// <summary>
    /// The setter has an effect only while the current value is true, so once turned off it cannot
    /// be turned on again. Turning it off also strips the subset tag from /BaseFont and writes the
    /// result to /Name too, so /ABCDEF+Arial becomes /Arial. A name without a plus sign is written
    /// back unchanged.
    /// </summary>
    internal bool Subset
    {
      get { return subsetFonts; }
      set
      {
        if (subsetFonts)
        {
          subsetFonts = value;
          trueTypeFont.Subset = subsetFonts;
          if (!subsetFonts)
          {
            // remove prefix
            string fontBaseFont = CosDictionary.GetKeyValueAsString("/BaseFont", "");
            int prefixIndex = fontBaseFont.IndexOf("+");
            if (prefixIndex >= 0)
            {
              fontBaseFont = ("/" + fontBaseFont.Substring(prefixIndex + 1));
            }

            CosDictionary[PdfNames.BaseFont] = new PdfCosName(fontBaseFont);
            CosDictionary[PdfNames.Name] = new PdfCosName(fontBaseFont);
          }
        }
      }
    }

    /// <summary>
    /// Ascent in text space: /Ascent from the descriptor, else /CapHeight, else 750, multiplied by
    /// Size / 1000. Only negative values fall through, so an ascent of 0 is kept. With Size 12 and
    /// /Ascent 900 the result is 10.8. Composite fonts read the descriptor of the first descendant
    /// font.
    /// </summary>
    internal override double Extra
    {
      get
      {
        var ascent = 750d;
        PdfCosDictionary fontDesc = null;
        if (IsSimpleFont)
        {
          fontDesc = CosDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;
        }
        else
        {
          PdfCosArray fonts = CosDictionary[PdfNames.DescendantFonts] as PdfCosArray;
          PdfCosDictionary cidFontDict = fonts[0] as PdfCosDictionary;
          fontDesc = cidFontDict[PdfNames.FontDescriptor] as PdfCosDictionary;
        }

        ascent = fontDesc.GetKeyValueAsNumber("/Ascent", -1);
        if (ascent < 0)
        {
          ascent = fontDesc.GetKeyValueAsNumber("/CapHeight", -1);
          if (ascent < 0)
          {
            ascent = 750;
          }
        }
        return (Size * ascent / 1000d);
      }
    }

    /// <summary>
    /// Equals Size unless ascent plus the magnitude of descent passes 1000 units, in which case
    /// Size is scaled by that sum. For example, ascent 1100 and descent -300 give 1400, so Size 10
    /// yields 14.
    /// </summary>
    internal override double Height
    {
      get
      {
        var sz = Size;
        var _height = fontMetrics.Ascent + Math.Abs(fontMetrics.Descent);
        if (_height > 1000)
        {
          sz = (_height / 1000d) * Size;
        }
        return sz;
      }
    }

    /// <summary>
    /// True when the font descriptor (of the font, or of its descendant CIDFont) holds the font file.
    /// </summary>
    internal override bool IsEmbedded
    {
      get
      {
        PdfCosDictionary font = CosDictionary;
        PdfCosArray descendants = font[PdfNames.DescendantFonts] as PdfCosArray;
        if (descendants != null && descendants.Length > 0)
        {
          font = descendants[0] as PdfCosDictionary;
        }

        PdfCosDictionary descriptor = font != null ? font[PdfNames.FontDescriptor] as PdfCosDictionary : null;
        return descriptor != null && descriptor[PdfNames.FontFile2] != null;
      }
    }

    /// <summary>
    /// Replaces the ligature characters (U+FB00 to U+FB06) by the letters they join, as a simple
    /// font's encoding has no codes for them.
    /// </summary>
    private static string ExpandLigatures(string text)
    {
      return text.Replace("\uFB00", "ff").Replace("\uFB01", "fi").Replace("\uFB02", "fl").Replace("\uFB03", "ffi").Replace("\uFB04", "ffl").Replace("\uFB05", "\u017Ft").Replace("\uFB06", "st");
    }

    /// <summary>
    /// Only /Subtype /TrueType counts as simple; any other subtype, such as a Type0 font, takes the
    /// glyph-ID paths.
    /// </summary>
    internal bool IsSimpleFont
    {
      get { return CosDictionary.GetKeyValueAsString("/Subtype", "") == "/TrueType"; }
    }

    public string Name
    {
      get { return name; }
    }

    /// <summary>
    /// Load must run before Name and CreateDictionary are read, and RefreshMetrics must run last
    /// because it reads the newly created dictionary. subsetFonts becomes true whatever the subset
    /// argument; that argument goes only to CreateDictionary.
    /// </summary>
    private void Initialize(bool embed, bool subset)
    {
      subsetFonts = true;
      enableTextCopy = true;
      encoding = FontEncodings.Default;
      trueTypeFont.Load();
      name = trueTypeFont.Name;
      CosDictionary = trueTypeFont.CreateDictionary(embed, subset);
      RefreshMetrics();
    }

    /// <summary>
    /// The descriptor is taken from the font dictionary itself or, failing that, from the first
    /// descendant CIDFont.
    /// </summary>
    private void RefreshMetrics()
    {
      RefreshWidths();
      PdfCosDictionary fontDesc = CosDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;
      if (fontDesc == null)
      {
        PdfCosArray fonts = CosDictionary[PdfNames.DescendantFonts] as PdfCosArray;
        if (fonts != null)
        {
          PdfCosDictionary cidFontDict = fonts[0] as PdfCosDictionary;
          if (cidFontDict != null)
          {
            fontDesc = cidFontDict[PdfNames.FontDescriptor] as PdfCosDictionary;
          }
        }
      }

      if (fontDesc != null)
      {
        // /FontName loses its leading slash before normalizing; a missing entry yields an empty
        // name.
        string fontName = FontNameUtility.Normalize(fontDesc.GetKeyValueAsString("/FontName", "/").Substring(1));
        PdfCosArray fontBBox = fontDesc[PdfNames.FontBBox] as PdfCosArray;
        if (fontBBox == null)
        {
          // A missing /FontBBox becomes four zeros, and each missing numeric entry below reads as
          // 0.
          fontBBox = new PdfCosArray(new double[4]);
        }

        var ascent = fontDesc.GetKeyValueAsNumber("/Ascent", 0);
        var descent = fontDesc.GetKeyValueAsNumber("/Descent", 0);
        var leading = fontDesc.GetKeyValueAsNumber("/Leading", 0);
        var capHeight = fontDesc.GetKeyValueAsNumber("/CapHeight", 0);
        var xHeight = fontDesc.GetKeyValueAsNumber("/XHeight", 0);
        var stemV = fontDesc.GetKeyValueAsNumber("/StemV", 0);
        var stemH = fontDesc.GetKeyValueAsNumber("/StemH", 0);
        var avgWidth = fontDesc.GetKeyValueAsNumber("/AvgWidth", 0);
        var maxWidth = fontDesc.GetKeyValueAsNumber("/MaxWidth", 0);
        fontMetrics = new PdfFontMetrics(fontName, ascent, descent, leading, capHeight, xHeight, stemV, stemH, avgWidth, maxWidth, fontBBox.ReadArrayData());
      }
    }

    /// <summary>
    /// Flattens /Widths, or else the descendant font's /W, or else its /DW, into triples. /DW is
    /// used only when /W is absent, and with none of them the table is empty. Widths are cast to
    /// ushort, dropping fractions.
    /// </summary>
    private void RefreshWidths()
    {
      List<ushort> charWidths = new List<ushort>();
      PdfCosArray cidWidths = null;
      PdfCosNumber defaultWidth = null;
      PdfCosArray simpleWidths = CosDictionary[PdfNames.Widths] as PdfCosArray;
      if (simpleWidths == null)
      {
        PdfCosArray fonts = CosDictionary[PdfNames.DescendantFonts] as PdfCosArray;
        if (fonts != null)
        {
          PdfCosDictionary cidFontDict = fonts[0] as PdfCosDictionary;
          if (cidFontDict != null)
          {
            cidWidths = cidFontDict[PdfNames.W] as PdfCosArray;
            defaultWidth = cidFontDict[PdfNames.DW] as PdfCosNumber;
          }
        }
      }

      if (simpleWidths != null)
      {
        // Each simple width becomes a one-code range starting at /FirstChar, so FirstChar 32 with
        // Widths [278 355] gives (32,32,278) and (33,33,355).
        int charCode = CosDictionary.GetKeyValueAsInteger("/FirstChar", 0);
        for (int i = 0; i < simpleWidths.Length; i++)
        {
          double charWidth = simpleWidths.GetElementAsNumber(i);
          charWidths.Add((ushort)charCode);
          charWidths.Add((ushort)charCode);
          charWidths.Add((ushort)charWidth);
          charCode++;
        }
      }
      else if (cidWidths != null)
      {
        int index = 0;
        // /W mixes two entry forms, c [w1 w2 ...] and cFirst cLast w. For example, [3 [500 600] 10
        // 20 700] gives (3,3,500), (4,4,600) and (10,20,700).
        while (index < cidWidths.Length)
        {
          ushort firstGlyph = (ushort)cidWidths.GetElementAsNumber(index);
          PdfCosArray glyphWidths = cidWidths[index + 1] as PdfCosArray;
          if (glyphWidths != null)
          {
            int count = glyphWidths.Length;
            for (ushort offset = 0; offset < count; offset++)
            {
              ushort glyphWidth = (ushort)glyphWidths.GetElementAsNumber(offset);
              charWidths.Add((ushort)(firstGlyph + offset));
              charWidths.Add((ushort)(firstGlyph + offset));
              charWidths.Add(glyphWidth);
            }
            index += 2;
          }
          else
          {
            ushort lastGlyph = (ushort)cidWidths.GetElementAsNumber(index + 1);
            ushort rangeWidth = (ushort)cidWidths.GetElementAsNumber(index + 2);
            charWidths.Add(firstGlyph);
            charWidths.Add(lastGlyph);
            charWidths.Add(rangeWidth);
            index += 3;
          }
        }
      }
      else if (defaultWidth != null)
      {
        // /DW alone covers every code from 0 to 65535 with one width.
        charWidths.Add((ushort)0);
        charWidths.Add((ushort)65535);
        charWidths.Add((ushort)defaultWidth.Value);
      }

      widths = charWidths.ToArray();
    }

    /// <summary>
    /// Without a font file it first tries the embedded /FontFile2, then a system font looked up by
    /// the /BaseFont family name, storing what it finds on this instance. Only with a font file
    /// does it return a new instance, whose dictionary is rebuilt with both embed and subset
    /// arguments true; otherwise it returns this.
    /// </summary>
    internal PdfTrueTypeFont CloneAsLocal()
    {
      PdfTrueTypeFont result = this;
      if (trueTypeFont == null)
      {
        // if the font file is not loaded reacquire it
        PdfCosDictionary fontDesc = CosDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;
        if (fontDesc != null)
        {
          PdfCosStream fontStream = fontDesc[PdfNames.FontFile2] as PdfCosStream;
          if (fontStream != null)
          {
            // the font was embedded into document try to acquire it from here
            trueTypeFont = new TrueTypeFontFile(fontStream.DecodedStream);
            trueTypeFont.Load();
          }
          else
          {
            // the font is not embedded thus try to acquire it from system fonts
            Stream systemFont = TrueTypeFont.FontStreamFromFamily(FontNameUtility.Normalize(BaseFontValue.Substring(1)), 0);
            if (systemFont != null)
            {
              trueTypeFont = new TrueTypeFontFile(systemFont);
              trueTypeFont.Load();
              systemFont = null;
            }
          }
        }
      }

      if (trueTypeFont != null)
      {
        // The constructor reads metrics from the old dictionary, and the initializer then replaces
        // that dictionary with one built from the font file, so RefreshMetrics must run again. The
        // copy's subsetFonts stays false, since this constructor does not set it.
        result = new PdfTrueTypeFont(CosDictionary, false) { TrueTypeFont = trueTypeFont, CosDictionary = trueTypeFont.CreateDictionary(true, true), Size = Size };
        result.RefreshMetrics();
      }
      return result;
    }

    /// <summary>
    /// Encodes string to its byte representation according to font's encoding.
    /// </summary>
    /// <param name="text">String to encode, must not be null.</param>
    /// <returns>Byte representation of string.</returns>
    public override byte[] EncodeString(string text)
    {
      if (text == null)
      {
        throw new ArgumentNullException("text");
      }

      byte[] result = null;
      // Simple fonts give one encoded byte per character after ligature expansion; composite fonts
      // with a font file give two bytes per character.
      if (IsSimpleFont)
      {
        text = ExpandLigatures(text);
        result = encoding.GetBytes(text);
      }
      else if (trueTypeFont != null)
      {
        // encode
        result = new byte[text.Length * 2];
        // Each character takes two bytes, high byte first, so glyph 291 becomes 0x01 0x23. A
        // character without a glyph leaves its two bytes as zero, which keeps the output length at
        // twice the text length.
        for (int idx = 0; idx < text.Length; idx++)
        {
          int glyph = trueTypeFont.GetGlyphID(text[idx]);
          if (glyph >= 0)
          {
            result[2 * idx] = (byte)((glyph >> 8) & 0xff);
            result[2 * idx + 1] = (byte)(glyph & 0xff);
          }
        }
      }
      else
      {
        // A composite font without a font file falls back to its encoding bytes.
        result = encoding.GetBytes(text);
      }
      return result;
    }

    /// <summary>
    /// Builds a string operand for a content stream: a literal (...) string for simple fonts,
    /// otherwise a hex string &lt;...&gt;.
    /// </summary>
    internal override byte[] InternalEncodeString(string text)
    {
      byte[] bytes = null;
      if (IsSimpleFont)
      {
        // Parentheses are added after escaping and before encoding, so the whole operand passes
        // through the font's encoding.
        text = "(" + EscapeText(ExpandLigatures(text)) + ")";
        bytes = encoding.GetBytes(text);
      }
      else
      {
        var hexText = new System.Text.StringBuilder("<");
        if (trueTypeFont != null)
        {
          // Writes four hex digits per glyph. Characters with no glyph are left out entirely,
          // whereas EncodeString writes zeros for them.
          for (int i = 0; i < text.Length; i++)
          {
            var glyph = trueTypeFont.GetGlyphID(text[i]);
            if (glyph >= 0)
            {
              hexText.AppendFormat(CultureInfo.InvariantCulture, "{0:X02}{1:X02}", (glyph >> 8) & 0xff, glyph & 0xff);
            }
          }
        }
        else
        {
          // Without a font file, each encoded byte becomes two hex digits.
          bytes = encoding.GetBytes(text);
          for (int i = 0; i < bytes.Length; i++)
          {
            hexText.AppendFormat(CultureInfo.InvariantCulture, "{0:X02}", bytes[i]);
          }
        }

        hexText.Append(">");
        // The hex text is plain ASCII, so the default encoding turns it into bytes.
        bytes = FontEncodings.Default.GetBytes(hexText.ToString());
      }
      return bytes;
    }

    /// <summary>
    /// Writes the given glyph IDs as one hex string of four digits each, skipping negative IDs and
    /// keeping only the low 16 bits, so [36, 291] gives &lt;00240123&gt;.
    /// </summary>
    internal byte[] ShowString(int[] glyphs)
    {
      byte[] bytes = null;

      var hexText = new System.Text.StringBuilder("<");
      for (var i = 0; i < glyphs.Length; i++)
      {
        var glyph = glyphs[i];
        if (glyph >= 0)
        {
          hexText.AppendFormat(CultureInfo.InvariantCulture, "{0:X02}{1:X02}", (glyph >> 8) & 0xff, glyph & 0xff);
        }
      }

      hexText.Append(">");
      bytes = FontEncodings.Default.GetBytes(hexText.ToString());
      return bytes;
    }

    internal override byte[] InsertText(string text, double wordSpacing)
    {
      byte[] bytes = null;
      if (IsSimpleFont)
      {
        bytes = base.InsertText(text, wordSpacing);
      }
      else
      {
        // The gap between wordSpacing and GetTextWidth(text) is shared over the spaces and written
        // before each space as a number between closed and reopened hex strings. With wordSpacing
        // 100, width 88, 3 spaces and Size 12, the value is 1000 * 12 / 3 / 12, written as
        // >-333.333333<.
        int spacesCount = 0;
        for (int i = 0; i < text.Length; i++)
        {
          if (text[i] == ' ')
          {
            spacesCount++;
          }
        }

        var spaceAdjustment = "";
        if (spacesCount > 0)
        {
          var width = 1000d * (wordSpacing - GetTextWidth(text)) / spacesCount / Size;
          spaceAdjustment = String.Format(CultureInfo.InvariantCulture, ">-{0:0.######}<", width);
        }

        var hexText = new System.Text.StringBuilder("<");
        for (int i = 0; i < text.Length; i++)
        {
          if (text[i] == ' ')
          {
            hexText.Append(spaceAdjustment);
          }
          // Without a loaded font file the character is written in the font's encoding, as
          // InternalEncodeString writes it.
          if (trueTypeFont == null)
          {
            // Only the first encoded byte of the character is written, as two hex digits.
            hexText.AppendFormat(CultureInfo.InvariantCulture, "{0:X02}", encoding.GetBytes(text.Substring(i, 1))[0]);
            continue;
          }
          var glyph = trueTypeFont.GetGlyphID(text[i]);
          // Missing glyphs are written as glyph 0 here, whereas InternalEncodeString leaves them
          // out.
          if (glyph == -1)
          {
            glyph = 0;
          }

          hexText.AppendFormat(CultureInfo.InvariantCulture, "{0:X02}{1:X02}", (glyph >> 8) & 0xff, glyph & 0xff);
        }

        hexText.Append(">");
        bytes = FontEncodings.Default.GetBytes(hexText.ToString());
      }
      return bytes;
    }

    /// <summary>
    /// Requires a loaded font file. After the font file is clipped to these glyphs, composite fonts
    /// get a /W entry of the form glyph [width] appended for each non-negative glyph that no
    /// existing entry covers. A repeated glyph is appended once, because the later pass finds the
    /// new entry. The flat widths field is not updated.
    /// </summary>
    internal void AddGlyphsToSubset(int[] glyphs)
    {
      trueTypeFont.ClipGlyphIDs(glyphs);
      if (IsSimpleFont == false)
      {
        PdfCosArray fonts = CosDictionary[PdfNames.DescendantFonts] as PdfCosArray;
        PdfCosDictionary cidFontDict = fonts[0] as PdfCosDictionary;
        // Assumes a first descendant font with a /W array; this local widths is that /W array, not
        // the field.
        PdfCosArray widths = cidFontDict[PdfNames.W] as PdfCosArray;

        for (int i = 0; i < glyphs.Length; i++)
        {
          var added = false;
          var glyph = glyphs[i];
          if (glyph >= 0)
          {
            // Walks /W entry by entry. A range form c1 c2 w matches inclusively and is skipped by
            // 3; an array form c [...] matches c through c plus its length minus one and is
            // skipped by 2. With [10 20 700 30 [500 600]], glyph 31 matches the second entry and
            // glyph 40 matches none.
            for (int index = 0; index < widths.Length; index++)
            {
              var startChar = widths.GetElementAsNumber(index);
              PdfCosNumber endNumber = widths.GetElement(index + 1) as PdfCosNumber;
              if (endNumber != null)
              {
                var endChar = endNumber.Value;
                if ((startChar <= glyph) && (glyph <= endChar))
                {
                  added = true;
                  break;
                }
                index += 2;
              }
              else
              {
                PdfCosArray glyphWidths = widths[index + 1] as PdfCosArray;
                if (glyphWidths != null)
                {
                  if ((startChar <= glyph) && (glyph < (startChar + glyphWidths.Length)))
                  {
                    added = true;
                    break;
                  }
                  index++;
                }
              }
            }

            if (added == false)
            {
              // Widths appended here come from the font file's GetGlyphWidth.
              var glyphWidth = trueTypeFont.GetGlyphWidth(glyph);
              var glyphWidthArray = new PdfCosArray(new[] { (double)glyphWidth });
              widths.Add(new PdfCosNumber(glyph));
              widths.Add(glyphWidthArray);
            }
          }
        }
      }
    }

    /// <summary>
    /// Does nothing without a font file. Characters with no glyph are dropped before registering,
    /// while ClipChars gets the full string when text copy is enabled.
    /// </summary>
    internal override void ClearText(string chars)
    {
      if (trueTypeFont != null)
      {
        List<int> glyphs = new List<int>();
        for (int i = 0; i < chars.Length; i++)
        {
          int glyphID = trueTypeFont.GetGlyphID(chars[i]);
          if (glyphID >= 0)
          {
            glyphs.Add(glyphID);
          }
        }

        AddGlyphsToSubset(glyphs.ToArray());
        if (enableTextCopy)
        {
          trueTypeFont.ClipChars(chars);
        }
      }
    }

    /// <summary>
    /// Rounds to nearest: 1139 design units give 1139 * 1000 / 2048 + 0.5 = 556.65, truncated to
    /// 556. It returns 0 without a font file.
    /// </summary>
    internal ushort GetGlyphWidth(int glyph)
    {
      ushort width = 0;
      if (trueTypeFont != null)
      {
        width = trueTypeFont.GetGlyphEmWidth(glyph);
        // Convert 2048 per em to 1000 per em
        width = (ushort)(((double)width * 1000d) / 2048d + 0.5);
      }
      return width;
    }

    /// <summary>
    /// Sums the 1000-per-em widths of the glyphs; an empty array gives 0.
    /// </summary>
    internal int GetStringWidth(int[] glyphs)
    {
      int width = 0;
      for (int i = 0; i < glyphs.Length; i++)
      {
        width += GetGlyphWidth(glyphs[i]);
      }
      return width;
    }

    /// <summary>
    /// Gets glyph width in font design units.
    /// </summary>
    /// <param name="glyph">Glyph to measure.</param>
    /// <returns>Glyph width in font design units.</returns>
    public int GetGlyphEmWidth(int glyph)
    {
      // Returns 0 without a font file.
      int width = 0;
      if (trueTypeFont != null)
      {
        width = trueTypeFont.GetGlyphEmWidth(glyph);
      }
      return width;
    }

    /// <summary>
    /// Updates chars used in document. Call this method before text output.
    /// </summary>
    /// <param name="chars">Chars array.</param>
    public void UpdateCharsSubset(char[] chars)
    {
      // Hands the characters to ClearText as one string, so it has no effect without a font file.
      string sChars = new string(chars);
      ClearText(sChars);
    }

    /// <summary>
    /// Updates glyphs used in document. Call this method before text output with optional call after non Latin characters appears in text.
    /// </summary>
    /// <param name="glyphs">Glyphs array.</param>
    public void UpdateGlyphsSubset(int[] glyphs)
    {
      AddGlyphsToSubset(glyphs);
    }

    /// <summary>
    /// Gets character width in unscaled units.
    /// </summary>
    /// <param name="ch">Character to measure.</param>
    /// <returns>Character width in unscaled units.</returns>
    internal override double GetCharacterWidth(char ch)
    {
      double width = 0;
      if (trueTypeFont != null)
      {
        int glyph = trueTypeFont.GetGlyphID(ch);
        width = trueTypeFont.GetGlyphWidth(glyph);
      }
      else
      {
        // Without a font file the first triple whose range holds the code wins, and both no match
        // and a width of 0 give 1000. With (32,32,278), a space gives 278 and 'A' gives 1000.
        if (widths != null)
        {
          for (int index = 0; index < widths.Length; index += 3)
          {
            if ((ch >= widths[index]) && (ch <= widths[index + 1]))
            {
              width = widths[index + 2];
              break;
            }
          }
        }

        if (width == 0)
        {
          width = 1000;
        }
      }
      return width;
    }
  }
}
