/*
 * Describes one page labeling range: the document page where it starts, plus a dictionary giving
 * the label's starting number (/St), prefix (/P) and numbering style (/S). Only the start page is
 * kept in a field. The other values are read from and written to the dictionary on every access.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf
{
	public class PdfPageLabelingRange
	{
			/// <summary>
        /// Page labeling range cos dictionary.
        /// </summary>
        private PdfCosDictionary _dic;

        /// <summary>
        /// First page in the range.
        /// </summary>
        private int _first;

        /// <summary>
        /// Initializes a new instance of PdfPageLabelingRange class.
        /// </summary>
        public PdfPageLabelingRange()
        {
            _dic = new PdfCosDictionary();

            // A new range starts at page 0 with Arabic labels counting from 1 and no prefix.
            this.DocumentPageNumber = 0;
            this.LabelPageNumber = 1;
            this.Prefix = "";
            this.PageLabelNumberStyle = PdfPageLabelNumberStyle.Arabic;
        }

        /// <summary>
        /// Internal constructor.
        /// </summary>
        internal PdfPageLabelingRange(PdfCosDictionary dic)
        {
            _dic = dic;
        }

        #region Internal

        /// <summary>
        /// Internal propety, gets or sets value if page label range cos dictionary.
        /// </summary>
        internal PdfCosDictionary RangeDictionary
        {
            get
            {
                return _dic;
            }

            set
            {
                _dic = value;
            }
        }

        #endregion

        /// <summary>
        /// Gets or sets the page number of first page in the document.
        /// </summary>
        public int DocumentPageNumber
        {
            get
            {
                // Stored outside the dictionary, so a range wrapped from an existing dictionary
                // reads 0 here until set.
                return _first;
            }

            set
            {
                _first = value;
            }
        }

		public int LabelPageNumber
		{
			get
			{
				// Defaults to 1 when /St is absent.
				return _dic.GetKeyValueAsInteger("/St", 1);
			}
			set
			{
				_dic[PdfNames.St] = new PdfCosNumber(value);
			}
		}

		public string Prefix
		{
			get
			{
				return _dic.GetKeyValueAsString("/P", "");
			}
			set
			{
				_dic[PdfNames.P] = new PdfCosString(value);
			}
		}

		public PdfPageLabelNumberStyle PageLabelNumberStyle
		{
			get
			{
				PdfPageLabelNumberStyle val = PdfPageLabelNumberStyle.None;

				string strVal = _dic.GetKeyValueAsString("/S", "");

				// A missing /S, or any name other than the five below, reads as None.
				switch (strVal)
				{
					case "/D":
						val = PdfPageLabelNumberStyle.Arabic;
						break;
					case "/R":
						val = PdfPageLabelNumberStyle.UppercaseRoman;
						break;
					case "/r":
						val = PdfPageLabelNumberStyle.LowercaseRoman;
						break;
					case "/A":
						val = PdfPageLabelNumberStyle.UppercaseLetter;
						break;
					case "/a":
						val = PdfPageLabelNumberStyle.LowercaseLetter;
						break;
				}

				return val;
			}
			set
			{
				string val = "";

				// None, and any value without a case, write a name built from the empty initial
				// string rather than removing /S.
				switch (value)
				{
					case PdfPageLabelNumberStyle.Arabic:
						val = "/D";
						break;
					case PdfPageLabelNumberStyle.UppercaseRoman:
						val = "/R";
						break;
					case PdfPageLabelNumberStyle.LowercaseRoman:
						val = "/r";
						break;
					case PdfPageLabelNumberStyle.UppercaseLetter:
						val = "/A";
						break;
					case PdfPageLabelNumberStyle.LowercaseLetter:
						val = "/a";
						break;
				}

				_dic[PdfNames.S] = new PdfCosName(val);
			}
		}
	}
}
