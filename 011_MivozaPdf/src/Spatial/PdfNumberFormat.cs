using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Spatial
{
	/// <summary>
	/// Represents number format object.
	/// </summary>
	public class PdfNumberFormat
	{
		private PdfCosDictionary cosNumberFormat;

		/// <summary>
		/// Initializes a new instance of PdfNumberFormat object.
		/// </summary>
		public PdfNumberFormat()
			: base()
		{
			// A new format gets its own dictionary tagged with the NumberFormat type.
			this.cosNumberFormat = new PdfCosDictionaryContainer();
			this.cosNumberFormat[PdfNames.Type] = PdfNames.NumberFormat;
		}

		internal PdfNumberFormat(PdfCosDictionary fs)
		{
			this.cosNumberFormat = fs;
		}

		internal PdfCosDictionary CosDictionary
		{
			get
			{
				return (this.cosNumberFormat);
			}
		}

		/// <summary>
		/// Gets or sets measure unit for number format.
		/// </summary>
		public string MeasureUnit
		{
			get
			{
				return (this.cosNumberFormat.GetKeyValueAsString("/U", null));
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("MeasureUnit");
				}

				this.cosNumberFormat[PdfNames.U] = new PdfCosString(value);
			}
		}

		/// <summary>
		/// Gets or sets conversion factor for number format.
		/// </summary>
		public double ConversionFactor
		{
			get
			{
				// A missing conversion factor reads as 0.
				return (this.cosNumberFormat.GetKeyValueAsNumber("/C", 0));
			}
			set
			{
				this.cosNumberFormat[PdfNames.C] = new PdfCosNumber(value);
			}
		}

		/// <summary>
		/// Gets or sets fraction display type for number format.
		/// </summary>
		public PdfFractionDisplay FractionDisplay
		{
			get
			{
				PdfFractionDisplay result = PdfFractionDisplay.Decimal;
				// A missing F entry defaults to D, and any name not matched below also reads as
				// Decimal.
				string cosNumberFormat = this.cosNumberFormat.GetKeyValueAsString("/F", "/D");

				switch (cosNumberFormat)
				{
					case "/F":
						result = PdfFractionDisplay.Fraction;
						break;
					case "/R":
						result = PdfFractionDisplay.Round;
						break;
					case "/T":
						result = PdfFractionDisplay.Truncate;
						break;
				}

				return (result);
			}
			set
			{
				switch (value)
				{
					case PdfFractionDisplay.Decimal:
						this.cosNumberFormat[PdfNames.F] = PdfNames.D;
						break;
					case PdfFractionDisplay.Fraction:
						this.cosNumberFormat[PdfNames.F] = PdfNames.F;
						break;
					case PdfFractionDisplay.Round:
						this.cosNumberFormat[PdfNames.F] = PdfNames.R;
						break;
					case PdfFractionDisplay.Truncate:
						this.cosNumberFormat[PdfNames.F] = PdfNames.T;
						break;
				}
			}
		}

		/// <summary>
		/// Gets or sets precision for number format.
		/// </summary>
		public int Precision
		{
			get
			{
				// Precision and Denominator share the D entry, so setting one replaces the other;
				// -1 means the entry is missing.
				return (this.cosNumberFormat.GetKeyValueAsInteger("/D", -1));
			}
			set
			{
				// Only multiples of 10 are accepted, such as 10, 100 or 1000; 0 also passes this
				// check.
				if ((value % 10) != 0)
				{
					throw new ArgumentOutOfRangeException("Precision");
				}

				this.cosNumberFormat[PdfNames.D] = new PdfCosNumber(value);
			}
		}

		/// <summary>
		/// Gets or sets denominator for number format.
		/// </summary>
		public int Denominator
		{
			get
			{
				return (this.cosNumberFormat.GetKeyValueAsInteger("/D", -1));
			}
			set
			{
				// Zero is rejected because it cannot serve as a denominator.
				if (value == 0)
				{
					throw new ArgumentOutOfRangeException("Denominator");
				}

				this.cosNumberFormat[PdfNames.D] = new PdfCosNumber(value);
			}
		}

		/// <summary>
		/// Gets or sets if fraction should be reduced for number format.
		/// </summary>
		public bool ReduceFraction
		{
			get
			{
				return (this.cosNumberFormat.GetKeyValueAsBool("/FD", false));
			}
			set
			{
				this.cosNumberFormat[PdfNames.FD] = value ? PdfCosBoolean.True : PdfCosBoolean.False;
			}
		}

		/// <summary>
		/// Gets or sets thousands separator for number format.
		/// </summary>
		public string ThousandsSeparator
		{
			get
			{
				return (this.cosNumberFormat.GetKeyValueAsString("/RT", null));
			}
			set
			{
				if (value != null)
				{
					this.cosNumberFormat[PdfNames.RT] = new PdfCosString(value);
				}
				else
				{
					// Assigning null removes the entry instead of storing an empty string.
					this.cosNumberFormat[PdfNames.RT] = null;	
				}
			}
		}

		/// <summary>
		/// Gets or sets decimal separator for number format.
		/// </summary>
		public string DecimalSeparator
		{
			get
			{
				return (this.cosNumberFormat.GetKeyValueAsString("/RD", null));
			}
			set
			{
				if (value != null)
				{
					this.cosNumberFormat[PdfNames.RD] = new PdfCosString(value);
				}
				else
				{
					this.cosNumberFormat[PdfNames.RD] = null;
				}
			}
		}

		/// <summary>
		/// Gets or sets prefix text for number format.
		/// </summary>
		public string Prefix
		{
			get
			{
				return (this.cosNumberFormat.GetKeyValueAsString("/PS", null));
			}
			set
			{
				if (value != null)
				{
					this.cosNumberFormat[PdfNames.PS] = new PdfCosString(value);
				}
				else
				{
					this.cosNumberFormat[PdfNames.PS] = null;
				}
			}
		}

		/// <summary>
		/// Gets or sets suffix text for number format.
		/// </summary>
		public string Suffix
		{
			get
			{
				return (this.cosNumberFormat.GetKeyValueAsString("/SS", null));
			}
			set
			{
				if (value != null)
				{
					this.cosNumberFormat[PdfNames.SS] = new PdfCosString(value);
				}
				else
				{
					this.cosNumberFormat[PdfNames.SS] = null;
				}
			}
		}

		/// <summary>
		/// Gets or sets display measure unit as prefix indicator.
		/// </summary>
		public bool DisplayMeasureUnitAsPrefix
		{
			get
			{
				// O is the name P (unit before the number) or S (after it, the default).
				return (this.cosNumberFormat.GetKeyValueAsString("/O", "/S") == "/P");
			}
			set
			{
				this.cosNumberFormat[PdfNames.O] = value ? (PdfCosObject)PdfNames.P : (PdfCosObject)PdfNames.S;
			}
		}
	}
}
