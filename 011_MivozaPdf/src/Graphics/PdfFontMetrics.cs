/*
 * Builds and holds font metrics for a font, either from given values or from a parsed PDF font
 * dictionary. CreateFromFontDictionary takes one of three paths: Type3 fonts, simple fonts, and
 * composite fonts. Simple fonts use the font descriptor and Widths array when present, and
 * otherwise fall back to built-in standard tables looked up by base font name. Composite fonts are
 * read through their first descendant font. Simple results are SimpleFontMetrics with a 256-entry
 * width table indexed by character code, while composite results are CidFontMetrics with a default
 * width plus per-CID widths. The base GetGlyphWidth yields 0 unless a derived type overrides it.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Encodings;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents metrics of PDF font.
	/// </summary>
	public class PdfFontMetrics
	{
		#region Internal Fields

        string _name;

        double _ascent, _descent, _leading, _capHeight, _xHeight, _stemV;

        double _stemH, _averageWidth, _maxWidth;

		PdfStandardRectangle _boundingBox;

		#endregion		

		#region Internal Constructors

		/// <summary>
		/// Only the first four entries of boundingBox are read into the rectangle, so the array
		/// must hold at least four values or indexing throws.
		/// </summary>
		internal PdfFontMetrics(string name, double ascent, double descent, double leading, double capHeight, double xHeight, double stemV, double stemH, double averageWidth, double maxWidth, double[] boundingBox)
		{
            this._name = name;

            this._ascent = ascent;

            this._descent = descent;

            this._leading = leading;

            this._capHeight = capHeight;

            this._xHeight = xHeight;

            this._stemV = stemV;

            this._stemH = stemH;

            this._averageWidth = averageWidth;

            this._maxWidth = maxWidth;

            this._boundingBox = new PdfStandardRectangle(boundingBox[0], boundingBox[1], boundingBox[2], boundingBox[3]);
		}

        /// <summary>
        /// Copies every stored value from another instance field by field.
        /// </summary>
        internal PdfFontMetrics(PdfFontMetrics value)
        {
            this._name = value._name;

            this._ascent = value._ascent;

            this._descent = value._descent;

            this._leading = value._leading;

            this._capHeight = value._capHeight;

            this._xHeight = value._xHeight;

            this._stemV = value._stemV;

            this._stemH = value._stemH;

            this._averageWidth = value._averageWidth;

            this._maxWidth = value._maxWidth;

            this._boundingBox = value._boundingBox;
        }
        #endregion		

		#region Public Properties

        public string Name
        {
            get { return this._name; }
        }



        public double Ascent
        {
            get { return this._ascent; }
        }



        public double Descent
        {
            get { return this._descent; }
        }



        public double Leading
        {
            get { return this._leading; }
        }



        public double CapHeight
        {
            get { return this._capHeight; }
        }



        public double XHeight
        {
            get { return this._xHeight; }
        }



        public double StemV
        {
            get { return this._stemV; }
        }



        public double StemH
		{
			get { return this._stemH; }
		}


		
		public double AverageWidth
		{
			get { return this._averageWidth; }
		}



		public double MaxWidth
		{
			get { return this._maxWidth; }
		}



		public PdfStandardRectangle BoundingBox
		{
			get { return this._boundingBox; }
		}

		#endregion

		#region Internal Methods

		/// <summary>
		/// Returns 0 for any code point at this level.
		/// </summary>
		internal virtual int GetGlyphWidth(int unicodePosition)
		{
			return 0;
		}

		#endregion

		#region Public Methods

		#region Non-public

		/// <summary>
		/// Returns null when the dictionary has no DescendantFonts and no FontDescriptor, and its
		/// BaseFont matches neither a standard name nor one of the listed aliases. The encoding is
		/// consulted only when a standard face from Helvetica up to, but not including, Courier is
		/// chosen.
		/// </summary>
		internal static PdfFontMetrics CreateFromFontDictionary(Mivoza.Pdf.Core.Cos.PdfCosDictionary fontDictionary, PdfEncoding encoding)
		{
			PdfFontMetrics font = null;

			string baseFont = fontDictionary.GetKeyValueAsString("/BaseFont", "");

			string subtype = fontDictionary.GetKeyValueAsString(PdfNames.Subtype, "");

			if (subtype == "/Type3")
			{
				// These defaults stand when FontBBox is missing or does not hold exactly four
				// entries.
				double ascent = 750;

				double descent = 0;

				double capHeight = 750;

				PdfCosArray bBox = fontDictionary[PdfNames.FontBBox] as PdfCosArray;

				if (bBox != null && bBox.Length == 4)
				{
					double[] b = bBox.ReadArrayData();

					// Ascent becomes the box height, for example FontBBox [0 -200 1000 800] gives
					// |800 - (-200)| = 1000, and descent stays 0.
					ascent = Math.Abs(b[3] - b[1]);

					capHeight = ascent;
				}

				SimpleFontMetrics ts = new SimpleFontMetrics(baseFont, ascent, descent, 0, capHeight, 0, 0, 0, 0, 0, new double[4]);
                
				ts.Widths = new int[256];

				// The Courier table is used only when the dictionary has no Widths array.
				int[] widths = StandardFontMetrics.CodeWidths[(int)PdfStandardFontFace.Courier]; // just a reasonable default

				PdfCosArray pdfWidths = fontDictionary[PdfNames.Widths] as PdfCosArray;

				if (pdfWidths != null)
				{
					widths = pdfWidths.ToIntArray();
				}

				int firstChar = fontDictionary.GetKeyValueAsInteger("/FirstChar", 0);

				int lastChar = fontDictionary.GetKeyValueAsInteger("/LastChar", 255);

				// Codes outside FirstChar..LastChar get 500. Codes inside take widths[i -
				// firstChar], repeating the last entry once Widths runs out. For example,
				// FirstChar 32 with three widths gives code 34 the third width and codes 35..255
				// that same value. With an empty Widths array, codes in range stay 0.
				for (int i = 0; i < ts.Widths.Length; i++)
				{
					if (i < firstChar || i > lastChar)
					{
						ts.Widths[i] = 500;
					}
					else if (widths.Length > 0)
					{
						ts.Widths[i] = i - firstChar < widths.Length ? widths[i - firstChar] : widths[widths.Length - 1];
					}
				}

				font = ts;
			}
			else
			{
				PdfCosDictionary fontDescriptor = null;

				int fontRecordId;

				// A DescendantFonts array marks a composite font, and its presence decides the
				// branch.
				PdfCosArray descendantFonts = fontDictionary[PdfNames.DescendantFonts] as PdfCosArray;

				if (descendantFonts == null)
				{
					fontDescriptor = fontDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;

					if (fontDescriptor == null)
					{
						// IndexOf gives -1 when the name is not one of the standard base font
						// names.
						fontRecordId = Array.IndexOf(StandardFontMetrics.BaseFontNames, baseFont);

						if (fontRecordId == -1)
						{
							// Four common non-standard names are mapped onto standard faces. Any
							// other unknown name keeps -1 and yields no metrics.
							switch (baseFont)
							{
								case "/Arial":
									fontRecordId = (int)PdfStandardFontFace.Helvetica;
									break;
								case "/TimesNewRoman":
									fontRecordId = (int)PdfStandardFontFace.TimesRoman;
									break;
								case "/CourierNew":
									fontRecordId = (int)PdfStandardFontFace.Courier;
									break;
								case "/CourierNew,Bold":
									fontRecordId = (int)PdfStandardFontFace.CourierBold;
									break;
							}
						}

						if (fontRecordId != -1)
						{
							SimpleFontMetrics ts = new SimpleFontMetrics(baseFont, StandardFontMetrics.Ascents[fontRecordId], StandardFontMetrics.Descents[fontRecordId], 0, StandardFontMetrics.CapHeights[fontRecordId], StandardFontMetrics.XHeights[fontRecordId], 0, 0, StandardFontMetrics.AverageWidths[fontRecordId], 0, StandardFontMetrics.FontBBoxes[fontRecordId]);

							// Cloning keeps later per-font changes to Widths from altering the
							// shared standard table.
							ts.Widths = (int[])StandardFontMetrics.CodeWidths[fontRecordId].Clone();

							// This relies on the enum order, where Helvetica through the face
							// before Courier form one contiguous range. For those faces each code
							// 0..255 is decoded through the encoding, and its first Unicode
							// character's width replaces the table value. Codes that decode to
							// nothing, or to an unknown character, keep the cloned width.
							if (fontRecordId >= (int)PdfStandardFontFace.Helvetica && fontRecordId < (int)PdfStandardFontFace.Courier)
							{
								Dictionary<char, int> winAnsiGlyphs = StandardFontMetrics.GetCharacterWidths(fontRecordId);

								for (int c = 0; c < 256; c++)
								{
									char[] strUni = encoding.GetUnicode(c);
									if (strUni != null && strUni.Length > 0 && winAnsiGlyphs.ContainsKey(strUni[0]))
									{
										ts.Widths[c] = winAnsiGlyphs[strUni[0]];
									}
								}
							}

							font = ts;
						}
					}
					else
					{
						// Missing descriptor entries fall back to 750, -250 and 750.
						double ascent = fontDescriptor.GetKeyValueAsNumber("/Ascent", 750);

						double descent = fontDescriptor.GetKeyValueAsNumber("/Descent", -250);

						double capHeight = fontDescriptor.GetKeyValueAsNumber("/CapHeight", 750);

						SimpleFontMetrics ts = new SimpleFontMetrics(baseFont, ascent, descent, 0, capHeight, 0, 0, 0, 0, 0, new double[4]);

						ts.Widths = new int[256];

						// The Helvetica table serves only when Widths is absent.
						int[] widths = StandardFontMetrics.CodeWidths[(int)PdfStandardFontFace.Helvetica];	// just a reasonable default

						PdfCosArray pdfWidths = fontDictionary[PdfNames.Widths] as PdfCosArray;

						if (pdfWidths != null)
						{
							widths = pdfWidths.ToIntArray();
						}

						int firstChar = fontDictionary.GetKeyValueAsInteger("/FirstChar", 0);

						int lastChar = fontDictionary.GetKeyValueAsInteger("/LastChar", 255);

						for (int i = 0; i < ts.Widths.Length; i++)
						{
							if (i < firstChar || i > lastChar)
							{
								ts.Widths[i] = 500;
							}
							else if (widths.Length > 0)
							{
								ts.Widths[i] = i - firstChar < widths.Length ? widths[i - firstChar] : widths[widths.Length - 1];
							}
						}

						font = ts;
					}
				}
				else
				{
					// Only the first descendant is used, and reassigning fontDictionary makes the
					// DW and W reads below come from it rather than from the parent dictionary.
					fontDictionary = descendantFonts[0] as PdfCosDictionary;

					fontDescriptor = fontDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;

					double ascent = fontDescriptor.GetKeyValueAsNumber("/Ascent", 750);

					double descent = fontDescriptor.GetKeyValueAsNumber("/Descent", -250);

					double capHeight = fontDescriptor.GetKeyValueAsNumber("/CapHeight", 750);

					CidFontMetrics ts = new CidFontMetrics(baseFont, ascent, descent, 0, capHeight, 0, 0, 0, 0, 0, new double[4]);

					// DW supplies the width for CIDs that W does not list, defaulting to 1000.
					ts.DefaultWidth = fontDictionary.GetKeyValueAsNumber("/DW", 1000);

					PdfCosArray pdfWidths = fontDictionary[PdfNames.W] as PdfCosArray;

					// CIDs are limited to the range 0..65535.
					const int maxCid = 65535;

					if (pdfWidths != null)
					{
						// W holds two forms: "c [w1 w2 ...]" gives consecutive CIDs from c, and
						// "cfirst clast w" gives one width to a whole range. The index is advanced
						// past the operands each form consumes. For example, [1 [500 600] 10 12
						// 300] sets CID 1 = 500, CID 2 = 600 and CIDs 10..12 = 300.
						for (int i = 0; i < pdfWidths.Length; i++)
						{
							PdfCosNumber startIdx = pdfWidths[i] as PdfCosNumber;

							// Entries that are not numbers where a start CID is expected are
							// skipped one at a time.
							if (startIdx != null)
							{
								int startId = (int)startIdx.Value;

								if (i + 1 < pdfWidths.Length)
								{
									PdfCosArray wArray = pdfWidths[i + 1] as PdfCosArray;

									if (wArray != null)
									{
										double[] w = wArray.ReadArrayData();

										for (int j = 0; j < w.Length; j++)
										{
											// Adding in long keeps startId + j from overflowing
											// int. CIDs outside 0..65535 are dropped.
											long cid = (long)startId + j;

											if (cid >= 0 && cid <= maxCid)
											{
												ts.Widths[(int)cid] = w[j];
											}
										}

										i++;
									}
									else
									{
										PdfCosNumber endIndex = pdfWidths[i + 1] as PdfCosNumber;

										if (endIndex != null && i + 2 < pdfWidths.Length)
										{
											PdfCosNumber wVal = pdfWidths[i + 2] as PdfCosNumber;

											if (wVal != null)
											{
												int endId = (int)endIndex.Value;

												double w = wVal.Value;

												// The range is clamped to 0..maxCid at both ends, so
												// an end beyond 65535 or a negative start only trims
												// the loop.
												int lastId = Math.Min(endId, maxCid);

												for (int j = Math.Max(startId, 0); j <= lastId; j++)
												{
													ts.Widths[j] = w;
												}

												i += 2;
											}
										}
									}
								}
							}
						}
					}

					font = ts;
				}
			}

			return font;
		}

		#endregion

		#endregion
	}
}
