using System;
using System.Text;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Encodings;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents one of standard PDF fonts.
	/// </summary>
	public class PdfStandardFont : PdfFont
	{
		#region Private Fields

        private PclFontStandard _extendedFont;

        private PdfStandardFontFace _fontFace;

		#endregion
		
		#region Internal Constructors

        internal PdfStandardFont(Mivoza.Pdf.Core.Cos.PdfCosDictionary fontFace)
		{
			CosDictionary = fontFace;

			string baseFont = fontFace.GetKeyValueAsString("/BaseFont", null);

			if (baseFont == "/Helvetica")
			{
				_fontFace = PdfStandardFontFace.Helvetica;
			}
            else if (baseFont == "/Helvetica-Bold")
			{
				_fontFace = PdfStandardFontFace.HelveticaBold;
			}
            else if( baseFont == "/Helvetica-Oblique" )
			{
				_fontFace = PdfStandardFontFace.HelveticaItalic;
			}
            else if( baseFont == "/Helvetica-BoldOblique" )
			{
				_fontFace = PdfStandardFontFace.HelveticaBoldItalic;
			}
            else if (baseFont == "/Times-Roman")
			{
				_fontFace = PdfStandardFontFace.TimesRoman;
			}
            else if (baseFont == "/Times-Bold")
			{
				_fontFace = PdfStandardFontFace.TimesRomanBold;
			}
            else if (baseFont == "/Times-Italic")
			{
				_fontFace = PdfStandardFontFace.TimesRomanItalic;
			}
            else if (baseFont == "/Times-BoldItalic")
			{
				_fontFace = PdfStandardFontFace.TimesRomanBoldItalic;
			}
            else if (baseFont == "/Courier")
			{
				_fontFace = PdfStandardFontFace.Courier;
			}
            else if (baseFont == "/Courier-Bold")
			{
				_fontFace = PdfStandardFontFace.CourierBold;
			}
            else if (baseFont == "/Courier-Oblique")
			{
				_fontFace = PdfStandardFontFace.CourierItalic;
			}
            else if (baseFont == "/Courier-BoldOblique")
			{
				_fontFace = PdfStandardFontFace.CourierBoldItalic;
			}
            else if (baseFont == "/Symbol")
			{
				_fontFace = PdfStandardFontFace.Symbol;
			}
            else if (baseFont == "/ZapfDingbats")
			{
				_fontFace = PdfStandardFontFace.ZapfDingbats;
			}

			SetFromGraphicsState();
		}

		#endregion

		#region Public Constructors

		/// <overloads>
		/// <summary>
		/// Initializes a new instance of the <see cref="PdfStandardFont"/> class.
		/// </summary>		
		/// </overloads>
		/// <summary>
		/// initializes new instance of the <see cref="PdfStandardFont"/> class with default settings.
		/// </summary>				
		/// <remarks/>
		public PdfStandardFont()
			: this(PdfStandardFontFace.Helvetica, 10)
		{
		}



		/// <summary>
		/// initializes new instance of the <see cref="PdfStandardFont"/> class with default settings.
		/// </summary>		
		/// <param name="fontFace">
		/// Instance of <see cref="PdfStandardFontFace"/> that represents font to use.
		/// </param>
		/// <param name="size">
		/// Font size in points.
		/// </param>
		/// <overloads>
		/// <summary>
		/// initializes new instance of the <see cref="PdfStandardFont"/> class with default settings.
		/// </summary>	
		/// </overloads>
		/// <remarks/>
		public PdfStandardFont(PdfStandardFontFace fontFace, double size)
		{
			Size = size;
            
            _fontFace = fontFace;

			Underline = false;

			Strikethrough = false;

			CosDictionary = CreateFontDictionary();
		}



		/// <summary>
		/// Initializes a new instance of the <see cref="PdfStandardFont"/> class that is a copy of the specified <see cref="PdfStandardFont"/>.
		/// </summary>		
		/// <param name="font">
		/// <see cref="PdfStandardFont"/> to copy.
		/// </param>
		/// <overloads>
		/// <summary>
		/// Initializes a new instance of the <see cref="PdfStandardFont"/> class that is a copy of the specified <see cref="PdfStandardFont"/>.
		/// </summary>		
		/// </overloads>
		/// <remarks/>
		public PdfStandardFont(PdfStandardFont font)
		{
			Size = font.Size;

            _fontFace = font.FontFace;

			Italic = font.Italic;

			Bold = font.Bold;

			Underline = font.Underline;

			Strikethrough = font.Strikethrough;

			CosDictionary = CreateFontDictionary();
		}

		#endregion

		#region Public Properties

		/// <summary>
		/// Gets or sets standard font for this instance.
		/// </summary>
		/// <value>
		/// Instance of <see cref="PdfStandardFontFace"/> that represents specific standard font.
		/// </value>
		/// <remarks/>
		public PdfStandardFontFace FontFace
		{
			get
			{
                return this._fontFace;
			}
			set
			{
                if (this._fontFace != value)
				{
                    this._fontFace = value;

					CosDictionary = CreateFontDictionary();					
				}
			}
		}



		/// <summary>
		/// Gets or sets a value indicating weather font should use bold face bold font is specified.
		/// </summary>
		/// <value>
		/// <c>true</c> if font should use bold face; <c>false</c> otherwise.
		/// </value>
		/// <overloads>
		/// <summary>
		/// Gets or sets a value indicating weather font should use bold face bold font is specified.
		/// </summary>		
		/// </overloads>
		/// <remarks/>
		public override bool Bold
		{
			get
			{
				bool b = true;
                switch (this._fontFace)
				{
					case PdfStandardFontFace.Helvetica:
					case PdfStandardFontFace.HelveticaItalic:
					case PdfStandardFontFace.TimesRoman:
					case PdfStandardFontFace.TimesRomanItalic:
					case PdfStandardFontFace.Courier:
					case PdfStandardFontFace.CourierItalic:
					case PdfStandardFontFace.Symbol:
					case PdfStandardFontFace.ZapfDingbats:
						b = false;
						break;
				}

				return b;
			}
			set
			{
				base.Bold = value;

                PdfStandardFontFace f = this._fontFace;

                switch (this._fontFace)
				{
					case PdfStandardFontFace.Helvetica:
						if (value)
						{
							f = PdfStandardFontFace.HelveticaBold;
						}
						break;
					case PdfStandardFontFace.HelveticaBold:
						if (!value)
						{
							f = PdfStandardFontFace.Helvetica;
						}
						break;
					case PdfStandardFontFace.HelveticaItalic:
						if (value)
						{
							f = PdfStandardFontFace.HelveticaBoldItalic;
						}
						break;
					case PdfStandardFontFace.HelveticaBoldItalic:
						if (!value)
						{
							f = PdfStandardFontFace.HelveticaItalic;
						}
						break;
					case PdfStandardFontFace.Courier:
						if (value)
						{
							f = PdfStandardFontFace.CourierBold;
						}
						break;
					case PdfStandardFontFace.CourierBold:
						if (!value)
						{
							f = PdfStandardFontFace.Courier;
						}
						break;
					case PdfStandardFontFace.CourierItalic:
						if (value)
						{
							f = PdfStandardFontFace.CourierBoldItalic;
						}
						break;
					case PdfStandardFontFace.CourierBoldItalic:
						if (!value)
						{
							f = PdfStandardFontFace.CourierItalic;
						}
						break;
					case PdfStandardFontFace.TimesRoman:
						if (value)
						{
							f = PdfStandardFontFace.TimesRomanBold;
						}
						break;
					case PdfStandardFontFace.TimesRomanBold:
						if (!value)
						{
							f = PdfStandardFontFace.TimesRoman;
						}
						break;
					case PdfStandardFontFace.TimesRomanItalic:
						if (value)
						{
							f = PdfStandardFontFace.TimesRomanBoldItalic;
						}
						break;
					case PdfStandardFontFace.TimesRomanBoldItalic:
						if (!value)
						{
							f = PdfStandardFontFace.TimesRomanItalic;
						}
						break;
					case PdfStandardFontFace.Symbol:
					case PdfStandardFontFace.ZapfDingbats:
                        f = this._fontFace;
						break;
				}

                if (f != this._fontFace)
				{
					FontFace = f;
				}
			}
		}



		/// <summary>
		/// Gets or sets a value indicating weather font should use italic faceitalic font is specified.
		/// </summary>
		/// <value>
		/// <c>true</c> if font should use italic faceitalic; <c>false</c> otherwise.
		/// </value>
		/// <overloads>
		/// <summary>
		/// Gets or sets a value indicating weather font should use italic faceitalic font is specified.
		/// </summary>		
		/// </overloads>
		/// <remarks/>
		public override bool Italic
		{
			get
			{
				bool b = true;
                switch (this._fontFace)
				{
					case PdfStandardFontFace.Helvetica:
					case PdfStandardFontFace.HelveticaBold:
					case PdfStandardFontFace.TimesRoman:
					case PdfStandardFontFace.TimesRomanBold:
					case PdfStandardFontFace.Courier:
					case PdfStandardFontFace.CourierBold:
					case PdfStandardFontFace.Symbol:
					case PdfStandardFontFace.ZapfDingbats:
						b = false;
						break;
				}

				return b;
			}
			set
			{
				base.Italic = value;

                PdfStandardFontFace f = this._fontFace;

                switch (this._fontFace)
				{
					case PdfStandardFontFace.Helvetica:
						if (value)
						{
							f = PdfStandardFontFace.HelveticaItalic;
						}
						break;
					case PdfStandardFontFace.HelveticaBold:
						if (value)
						{
							f = PdfStandardFontFace.HelveticaBoldItalic;
						}
						break;
					case PdfStandardFontFace.HelveticaItalic:
						if (!value)
						{
							f = PdfStandardFontFace.Helvetica;
						}
						break;
					case PdfStandardFontFace.HelveticaBoldItalic:
						if (!value)
						{
							f = PdfStandardFontFace.HelveticaBold;
						}
						break;
					case PdfStandardFontFace.Courier:
						if (value)
						{
							f = PdfStandardFontFace.CourierItalic;
						}
						break;
					case PdfStandardFontFace.CourierBold:
						if (value)
						{
							f = PdfStandardFontFace.CourierBoldItalic;
						}
						break;
					case PdfStandardFontFace.CourierItalic:
						if (!value)
						{
							f = PdfStandardFontFace.Courier;
						}
						break;
					case PdfStandardFontFace.CourierBoldItalic:
						if (!value)
						{
							f = PdfStandardFontFace.CourierBold;
						}
						break;
					case PdfStandardFontFace.TimesRoman:
						if (value)
						{
							f = PdfStandardFontFace.TimesRomanItalic;
						}
						break;
					case PdfStandardFontFace.TimesRomanBold:
						if (value)
						{
							f = PdfStandardFontFace.TimesRomanBoldItalic;
						}
						break;
					case PdfStandardFontFace.TimesRomanItalic:
						if (!value)
						{
							f = PdfStandardFontFace.TimesRoman;
						}
						break;
					case PdfStandardFontFace.TimesRomanBoldItalic:
						if (!value)
						{
							f = PdfStandardFontFace.TimesRomanBold;
						}
						break;
					case PdfStandardFontFace.Symbol:
					case PdfStandardFontFace.ZapfDingbats:
                        f = this._fontFace;
						break;
				}

                if (f != this._fontFace)
				{
					FontFace = f;
				}
			}
		}

		#endregion

		#region Internal Methods

		internal override double GetCharacterWidth(char character)
		{
            if (this._extendedFont == null)
            {
                byte[] b = TextEncoding.GetBytes(character.ToString());

                return StandardFontMetrics.CodeWidths[(int)this._fontFace][b[0]];
            }
            return this._extendedFont.GetCharacterWidth(character);
		}

		

		internal override double Extra
		{
			get
			{
                if (this._extendedFont == null)
                {
                    return Size * StandardFontMetrics.CapHeights[(int)this._fontFace] / 1000;
                }
                else
                {
                    // The extended font took the size at creation; a later Size counts too.
                    this._extendedFont.Size = Size;

                    return this._extendedFont.Extra;
                }

			}
		}



		internal override double Height
		{
			get
			{
                if (this._extendedFont == null)
                {
                    return Size;
                }
                else
                {
                    this._extendedFont.Size = Size;

                    return this._extendedFont.Height;
                }

			}
		}



		internal override bool IsEmbedded
		{
			get
			{
                if (this._extendedFont == null)
                {
                    return true;
                }
                else
                {
                    return this._extendedFont.IsEmbedded;
                }
			}
		}

		

		private PdfCosDictionaryContainer CreateFontDictionary()
		{
			PdfCosDictionaryContainer font = null;

            int stdFontId = (int)this._fontFace;

			if (stdFontId < 100)
			{
                this._extendedFont = null;

				font = new PdfCosDictionaryContainer();

                font[PdfNames.Type] = PdfNames.Font;

				font[PdfNames.Subtype] = PdfNames.Type1;

                if (stdFontId < (int)PdfStandardFontFace.Symbol)
				{
                    font[PdfNames.Encoding] = PdfNames.WinAnsiEncoding;
                }

                font[PdfNames.BaseFont] = new PdfCosName(StandardFontMetrics.BaseFontNames[stdFontId]);

                encoding = TextEncoding;
			}
			else
			{
                this._extendedFont = new PclFontStandard(this._fontFace, Size);

                font = this._extendedFont.CosDictionary as PdfCosDictionaryContainer;

                encoding = new CjkEncoding();
			}

			SetFromGraphicsState();

			return font;
		}



		private void SetFromGraphicsState()
		{
            if (this._extendedFont == null)
            {
                int stdFontId = (int)this._fontFace;

                System.String fontName = StandardFontMetrics.BaseFontNames[stdFontId].Substring(1);

                System.Double[] fontBBox = StandardFontMetrics.FontBBoxes[stdFontId];

                System.Double fontAscent = StandardFontMetrics.Ascents[stdFontId];

                System.Double fontDescent = StandardFontMetrics.Descents[stdFontId];

                System.Double fontLeading = 0;

                System.Double fontCapHeight = StandardFontMetrics.CapHeights[stdFontId];

                System.Double fontXHeight = StandardFontMetrics.XHeights[stdFontId];

                System.Double fontStemV = 0;

                System.Double fontStemH = 0;

                System.Double fontAverageWidth = StandardFontMetrics.AverageWidths[stdFontId];

                System.Double fontMaxWidth = 0;

                this.fontMetrics = new PdfFontMetrics(fontName, fontAscent, fontDescent, fontLeading, fontCapHeight, fontXHeight, fontStemV, fontStemH, fontAverageWidth, fontMaxWidth, fontBBox);
            }
            else
            {
                this.fontMetrics = this._extendedFont.Metrics;
            }
		}



		internal override byte[] InternalEncodeString(string enableSetting)
		{
            if (this._extendedFont != null)
            {
                return this._extendedFont.InternalEncodeString(enableSetting);
            }
            else
            {

                enableSetting = "(" + EscapeText(enableSetting) + ")";

                return TextEncoding.GetBytes(enableSetting);
            }
		}

		// The Latin faces are written in /WinAnsiEncoding, as their dictionaries say and their
		// width tables are indexed; Symbol and ZapfDingbats keep their built-in encodings.
		private PdfEncoding TextEncoding
		{
			get
			{
				return (int)this._fontFace < (int)PdfStandardFontFace.Symbol ? FontEncodings.Default : PdfDocEncoding.Instance;
			}
		}

		#endregion
	}
}
