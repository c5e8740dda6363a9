/*
 * Wraps a PDF extended graphics state dictionary and exposes typed properties that read and write
 * its entries. Getters look keys up by literal name strings and return a fallback when an entry is
 * absent: false, 0, None or 1. Setters store new COS boolean, number or name objects under
 * PdfNames keys. For blend mode and both alphas, the setter assigns null to the entry instead of
 * writing a value when given the sentinel None or -1.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Extended graphic state.
	/// </summary>
	public class PdfExtendedGraphicState
	{
		/// <summary>
		/// Backing dictionary for every property; it can be swapped through GraphicStateDictionary,
		/// after which all properties act on the new dictionary.
		/// </summary>
		PdfCosDictionaryContainer dictionary;

		/// <summary>
		/// Initializes new instance of the Mivoza.Pdf.Graphics.PdfExtendedGraphicState class.
		/// </summary>		
		public PdfExtendedGraphicState()
			: this(new PdfCosDictionaryContainer())
		{
			// Runs after the chained constructor has stored the fresh dictionary, so the Type
			// entry lands in it.
			this.dictionary[PdfNames.Type] = PdfNames.ExtGState;
		}

		/// <summary>
		/// Wraps an existing dictionary as is, without adding a Type entry.
		/// </summary>
		internal PdfExtendedGraphicState(PdfCosDictionaryContainer dictionary)
		{
			this.dictionary = dictionary;
		}

		internal PdfCosDictionaryContainer GraphicStateDictionary
		{
			get
			{
				return this.dictionary;
			}
			set
			{
				this.dictionary = value;
			}
		}

		/// <summary>
		/// Gets cos dictionary.
		/// </summary>
		public PdfCosDictionary CosDictionary
		{
			get
			{
				return this.dictionary;
			}
		}


		/// <summary>
		/// Gets or sets a flag specifying whether stroking when the stroke overprint flag is true.
		/// </summary>
		public bool StrokeOverprint
		{
			get
			{
				return this.dictionary.GetKeyValueAsBool("/OP", false);
			}
			set
			{
				this.dictionary[PdfNames.OP] = new PdfCosBoolean(value);
			}
		}

		/// <summary>
		/// Gets or sets a flag specifying whether painting when the fill overprint flag is true.
		/// </summary>
		public bool FillOverprint
		{
			get
			{
				return this.dictionary.GetKeyValueAsBool("/op", false);
			}
			set
			{
				this.dictionary[PdfNames.op] = new PdfCosBoolean(value);
			}
		}

		/// <summary>
		/// Gets or sets a overprint mode.
		/// </summary>
		public int OverprintMode
		{
			get
			{
				// An absent /OPM entry reads as mode 0.
				return this.dictionary.GetKeyValueAsInteger("/OPM", 0);
			}
			set
			{
				this.dictionary[PdfNames.OPM] = new PdfCosNumber(value);
			}
		}

		/// <summary>
		/// Gets or sets blend mode.
		/// </summary>
		public PdfBlendMode BlendMode
		{
			get
			{
				PdfBlendMode result = PdfBlendMode.None;

				// A missing /BM falls back to "/None", which matches no branch below, so the
				// result stays PdfBlendMode.None.
				var blendName = this.dictionary.GetKeyValueAsString("/BM", "/None");

				if (blendName == "/Normal")
				{
					result = PdfBlendMode.Normal;
				}
				else if (blendName == "/Multiply")
				{
					result = PdfBlendMode.Multiply;
				}
				else if (blendName == "/Screen")
				{
					result = PdfBlendMode.Screen;
				}
				else if (blendName == "/Overlay")
				{
					result = PdfBlendMode.Overlay;
				}
				else if (blendName == "/Darken")
				{
					result = PdfBlendMode.Darken;
				}
				else if (blendName == "/Lighten")
				{
					result = PdfBlendMode.Lighten;
				}
				else if (blendName == "/ColorBurn")
				{
					result = PdfBlendMode.ColorBurn;
				}
				else if (blendName == "/ColorDodge")
				{
					result = PdfBlendMode.ColorDodge;
				}
				else if (blendName == "/HardLight")
				{
					result = PdfBlendMode.HardLight;
				}
				else if (blendName == "/SoftLight")
				{
					result = PdfBlendMode.SoftLight;
				}
				else if (blendName == "/Difference")
				{
					result = PdfBlendMode.Difference;
				}
				else if (blendName == "/Exclusion")
				{
					result = PdfBlendMode.Exclusion;
				}
				else if (blendName == "/Hue")
				{
					result = PdfBlendMode.Hue;
				}
				else if (blendName == "/Saturation")
				{
					result = PdfBlendMode.Saturation;
				}
				else if (blendName == "/Color")
				{
					result = PdfBlendMode.Color;
				}
				else if (blendName == "/Luminosity")
				{
					result = PdfBlendMode.Luminosity;
				}

				// Any name not listed above, including unknown ones, also yields None.
				return result;
			}
			set
			{
				if (value == PdfBlendMode.None)
				{
					this.dictionary[PdfNames.BM] = null;
				}
				else
				{
					// The name is the enum member's text with a leading slash, so Multiply becomes
					// "/Multiply", which the getter maps back to Multiply.
					this.dictionary[PdfNames.BM] = new PdfCosName("/" + value.ToString());
				}
			}
		}

		/// <summary>
		/// Gets or sets stroking alpha.
		/// </summary>
		public double StrokeAlpha
		{
			get
			{
				// An absent /CA entry reads as fully opaque, 1.
				return this.dictionary.GetKeyValueAsNumber("/CA", 1);
			}
			set
			{
				// -1 is tested before clamping, so it assigns null instead of being clamped to 0.
				if (value == -1)
				{ 
					this.dictionary[PdfNames.CA] = null;
				}
				else
				{
					// Other values are clamped to the range 0 to 1, so -0.3 stores 0 and 1.5
					// stores 1.
					if (value < 0)
					{
						value = 0;
					}

					if (value > 1)
					{
						value = 1;
					}

					this.dictionary[PdfNames.CA] = new PdfCosNumber(value);
				}
			}
		}

		/// <summary>
		/// Gets or sets non-stroking alpha.
		/// </summary>
		public double FillAlpha
		{
			get
			{
				return this.dictionary.GetKeyValueAsNumber("/ca", 1);
			}
			set
			{
				// Same sentinel and clamping rules as StrokeAlpha, applied to the /ca entry.
				if (value == -1)
				{
					this.dictionary[PdfNames.ca] = null;
				}
				else
				{
					if (value < 0)
					{
						value = 0;
					}

					if (value > 1)
					{
						value = 1;
					}

					this.dictionary[PdfNames.ca] = new PdfCosNumber(value);
				}	
			}
		}
	}
}
