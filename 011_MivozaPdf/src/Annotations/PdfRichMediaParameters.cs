/*
 * Wraps a rich media parameters dictionary and exposes its /FlashVars string as Variables.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    public class PdfRichMediaParameters
    {
        private PdfCosDictionary _dictionary;

        public PdfRichMediaParameters()
        {
            // New parameters get /Type, a /Binding of /Background and an empty /FlashVars string.
            _dictionary = new PdfCosDictionaryContainer();
            _dictionary[PdfNames.Type] = PdfNames.RichMediaParams;
            _dictionary[PdfNames.Binding] = PdfNames.Background;
            _dictionary[PdfNames.FlashVars] = new PdfCosString("");
        }

        internal PdfRichMediaParameters(PdfCosDictionary dictionary)
        {
            _dictionary = dictionary;
        }

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return _dictionary;
            }
            set
            {
                _dictionary = value;
            }
        }

        public string Variables
        {
            get
            {
                // Reads by the literal key "/FlashVars" and passes an empty string as the default.
                return _dictionary.GetKeyValueAsString("/FlashVars", "");
            }
            set
            {
                // Null is stored as an empty string, so reading back after setting null gives an
                // empty string, not null.
                _dictionary[PdfNames.FlashVars] = new PdfCosString(value != null ? value : "");
            }
        }
    }
}
