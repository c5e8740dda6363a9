/*
 * Writes a set-font-and-size operator as the font resource name, a space and the size, followed by
 * the base output. Assigning a font object through Font marks it for registration. The next write
 * then stores the font's dictionary in the Resources Font dictionary under the same name, provided
 * Context is set.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetTextFontAndSizeOperator : PdfContentStreamOperator
	{
		private PdfCosName fontName;
		private double size;
		private bool fontChanged;
		private PdfFont font;

		public PdfSetTextFontAndSizeOperator()
			: base(PdfContentStreamOperatorType.SetTextFontAndSize)
		{
		}

		public PdfSetTextFontAndSizeOperator(PdfCosName fontID, double fontSize)
			: base(PdfContentStreamOperatorType.SetTextFontAndSize)
		{
			fontName = fontID;
			size = fontSize;
		}

		internal PdfSetTextFontAndSizeOperator(PdfCosName fontID, double fontSize, PdfFont fontResource)
			: this(fontID, fontSize)
		{
			font = fontResource;
		}

		public PdfCosName FontID
		{
			get { return fontName; }
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("FontID");
				}
				fontName = value;
			}
		}

		public double FontSize
		{
			get { return size; }
			set
			{
				size = value;
			}
		}

		public PdfFont Font
		{
			get { return font; }
			set
			{
				// Reflects only the latest assignment: setting font A over none sets the flag, but
				// setting A again clears it, so A would then not be registered. A font passed to
				// the internal constructor is never flagged.
				fontChanged = !ReferenceEquals(value, font);
				font = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (fontName != null)
			{
				PdfSyntaxWriter.WriteText(stream, fontName.Value);
				stream.WriteByte((byte)' ');
				PdfSyntaxWriter.WriteReals(stream, new double[] {size});
				base.WriteTo(stream);
				if (fontChanged)
				{
					if (font != null)
					{
						if (Context != null)
						{
							// The Resources and Font dictionaries are created when absent, and an
							// existing entry under this font name is overwritten.
							var resources = Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
							if (resources == null)
							{
								resources = new PdfCosDictionary();
								Context.ContentStreamContainer[PdfNames.Resources] = resources;
							}
							var fonts = resources[PdfNames.Font] as PdfCosDictionary;
							if (fonts == null)
							{
								fonts = new PdfCosDictionary();
								resources[PdfNames.Font] = fonts;
							}
							fonts[fontName] = font.CosDictionary;
						}
					}
				}
			}
		}
	}
}
