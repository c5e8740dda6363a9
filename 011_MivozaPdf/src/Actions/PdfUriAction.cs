using System;
using System.Text;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents the URI action
    /// </summary>
    public class PdfUriAction: PdfAction
    {
        /// <summary>
        /// Creates new instance of PdfUriAction
        /// </summary>
        public PdfUriAction()
        {
            // Setting /S marks the dictionary as a URI action before any URI is assigned.
            CosAction[PdfNames.S] = PdfNames.URI;
        }

        /// <summary>
        /// Creates new instance of PdfUriAction and sets Uri
        /// </summary>
        /// <param name="uri"></param>
        public PdfUriAction(string uri)
            : this()
        {
            URI = uri;
        }

        internal PdfUriAction(PdfCosDictionary cosAction): base(cosAction)
        {

        }

        /// <summary>
        /// Gets or sets the Uniform Resource Identifier
        /// </summary>
        public string URI
        {
            get
            {
                string uri = "";

                // A missing /URI, or one that is not a string, gives an empty string.
                PdfCosString cosUri = CosAction[PdfNames.URI] as PdfCosString;

                if (cosUri != null)
                {
                    if (cosUri.BinaryValue != null)
                    {
                        // When raw bytes are present, they take priority and are decoded as UTF-8
                        // rather than read through Value.
                        uri = Encoding.UTF8.GetString(cosUri.BinaryValue, 0, cosUri.BinaryValue.Length);
                    }
                    else
                    {
                        uri = cosUri.Value;
                    }
                }

                return uri;
            }
            set
            {
                if (value == null)
                {
                    // A null URI is rejected. To clear the link, an empty string is needed
                    // instead.
                    throw new ArgumentNullException("URI");
                }

                CosAction[PdfNames.URI] = new PdfCosString(value);
            }
        }
    }
}
