/*
 * Models a JavaScript action whose /JS entry is always kept as a stream. When an action is loaded
 * with /JS as a string, the constructor converts it to a stream, and the Script getter decodes the
 * stream's bytes back to text. The constructor and the setter encode the same way: a U+FEFF marker
 * plus the script in big-endian UTF-16. Encodings longer than 64 bytes are flate-compressed and
 * tagged with /Filter; shorter ones are stored raw.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using System.Text;
using Mivoza.Pdf.Pcl;
using System.IO;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents an action that is specified as the name of a JavaScript function within the current JavaScript context.
    /// </summary>
    public class PdfJavaScriptAction : PdfAction
    {
        /// <summary>
        /// Creates an instance the PdfJavaScriptAction class.
        /// </summary>
        public PdfJavaScriptAction()
        {
            this.CosAction[PdfNames.S] = PdfNames.JavaScript;
        }

        internal PdfJavaScriptAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
            // A /JS that is already a stream is kept untouched.
            PdfCosStream jsStream = (cosAction[PdfNames.JS] as PdfCosStream);
            if (jsStream == null)
            {
                jsStream = new PdfCosStream();

                // When no string value is found, the "" default leaves the new stream empty, and
                // it is still stored under /JS.
                string jsString = cosAction.GetKeyValueAsString("/JS", "");
                if (jsString != "")
                {
                    // U+FEFF encodes as FE FF, then two bytes per character. A 31-character script
                    // gives 64 bytes and stays raw; 32 characters give 66 bytes and are
                    // compressed.
                    byte[] btstr = Encoding.BigEndianUnicode.GetBytes("\uFEFF" + jsString);
                    if (btstr.Length > 64)
                    {
                        jsStream.InternalStream = StreamFilters.FlateEncode(new MemoryStream(btstr));
                        jsStream[PdfNames.Filter] = PdfNames.FlateDecode;
                    }
                    else
                    {
                        jsStream.Stream = btstr;
                    }
                }
                cosAction[PdfNames.JS] = jsStream;
            }
        }
        /// <summary>
        /// Gets or sets the text of the JavaScript script.
        /// </summary>
        public string Script
        {
            get
            {
                PdfCosStream jsStream = this.CosAction[PdfNames.JS] as PdfCosStream;
                if (jsStream == null)
                {
                    return "";
                }
                // The decoded stream, with any filter already undone, is turned into a byte array
                // that still begins with the FE FF marker.
                byte[] bts = (jsStream.DecodedStream as Core.PdfBlockStream).ToArray();
                return PdfStringHelper.DecodeTextString(bts, 0, bts.Length);
            }
            set
            {
                if (value == null)
                {
                    // Null is treated as an empty script, which encodes to just the two marker
                    // bytes and takes the raw path.
                    value = "";
                }
                PdfCosStream jsStream = this.CosAction[PdfNames.JS] as PdfCosStream;
                if (jsStream == null)
                {
                    jsStream = new PdfCosStream();
                    this.CosAction[PdfNames.JS] = jsStream;
                }
                byte[] btstr = Encoding.BigEndianUnicode.GetBytes("\uFEFF" + value);
                if (btstr.Length > 64)
                {
                    // The long path reuses the existing stream object and replaces its data with
                    // the compressed bytes.
                    jsStream.InternalStream = StreamFilters.FlateEncode(new MemoryStream(btstr));
                    jsStream[PdfNames.Filter] = PdfNames.FlateDecode;
                }
                else
                {
                    // Short scripts replace the stream with a new one holding uncompressed bytes.
                    jsStream = new PdfCosStream();
                    this.CosAction[PdfNames.JS] = jsStream;
                    // A fresh stream carries no /Filter, so a /FlateDecode left by an earlier long
                    // script is not applied to these raw bytes.
                    jsStream.InternalStream = new Core.PdfBlockStream();
                    jsStream.InternalStream.Write(btstr, 0, btstr.Length);
                }
            }
        }
    }
}
