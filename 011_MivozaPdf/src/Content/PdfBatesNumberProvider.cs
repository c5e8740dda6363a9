using System.Globalization;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// Represents Bates number provider.
	/// </summary>
	public class PdfBatesNumberProvider
	{
		/// <summary>
		/// Defaults give 000001 for the first page.
		/// </summary>
		public PdfBatesNumberProvider()
		{
			this.startNumber = 1;
			this.numberOfDigits = 6;
			this.prefix = "";
			this.suffix = "";
		}

		/// <summary>
		/// Gets or sets the Bates number start value.
		/// </summary>
		public int StartNumber
		{
			get 
            { 
                return this.startNumber; 
            }
			set 
            { 
                this.startNumber = value; 
            }
		}

		/// <summary>
		/// Gets or sets the Bates number length - maximum number of digits for the Bates number.
		/// For example, if length = 6, then 1 will be formatted as 000001.
		/// </summary>
		public int NumberOfDigits
		{
			get 
            { 
                return this.numberOfDigits; 
            }
			set 
            { 
                this.numberOfDigits = value; 
            }
		}

		/// <summary>
		/// Gets or sets the Bates number prefix.
		/// </summary>
		public string Prefix
		{
			get 
            { 
                return this.prefix; 
            }
			set 
            { 
                this.prefix = value ?? ""; 
            }
		}

		/// <summary>
		/// Gets or sets the Bates number suffix.
		/// </summary>
		public string Suffix
		{
			get 
            { 
                return this.suffix; 
            }
			set 
            { 
                this.suffix = value ?? ""; 
            }
		}

        /// <summary>
        /// Builds the XML-like Bates descriptor; prefix and suffix are inserted without escaping.
        /// </summary>
        internal string DisconnectEditor()
        {
            string format = string.Format(CultureInfo.InvariantCulture, "<Bates start=\"{0}\" ndigits=\"{1}\" prefix=\"{2}\" suffix=\"{3}\"/>", this.startNumber, this.numberOfDigits, this.prefix, this.suffix);
            return format;
        }

		internal string QuoteOptions(int index)
		{
			// PadLeft only widens, so a longer number is kept whole: start 1, index 4, 6 digits
			// gives 000005, and 1234567 stays seven digits.
			string format = string.Format(CultureInfo.InvariantCulture, "{0}", this.startNumber + index).PadLeft(this.numberOfDigits, '0');
			string options = this.prefix + format + this.suffix;
			return options;
		}

		private int startNumber;
		private int numberOfDigits;
		private string prefix;
		private string suffix;
	}
}
