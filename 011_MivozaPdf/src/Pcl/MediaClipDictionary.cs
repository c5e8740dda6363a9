using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Wraps a media clip dictionary, keeping its name, content type and data entries in step with
    /// the wrapped objects.
    /// </summary>
    internal class MediaClipDictionary
    {
        private PdfCosDictionaryContainer logID;

        private FileSpecification childWindow;

        /// <summary>
        /// A new clip starts with subtype MCD and a P dictionary whose TF entry is "TEMPACCESS";
        /// only N, CT and D change afterwards.
        /// </summary>
        internal MediaClipDictionary()
        {
            logID = new PdfCosDictionaryContainer();
            logID[PdfNames.S] = PdfNames.MCD;

            PdfCosDictionary targetDict = new PdfCosDictionary();
            targetDict[PdfNames.TF] = new PdfCosString("TEMPACCESS");
            logID[PdfNames.P] = targetDict;
        }

        internal PdfCosDictionaryContainer DisconnectDockingPane
        {
            get { return logID; }
            set { logID = value; }
        }

        internal string BuildNode
        {
            // An absent N reads back as an empty string, so an empty name and no name look the
            // same.
            get { return logID.GetKeyValueAsString("/N", ""); }
            set { logID[PdfNames.N] = new PdfCosString(value); }
        }

        public string DisconnectEditor
        {
            get { return logID.GetKeyValueAsString("/CT", ""); }
            set { logID[PdfNames.CT] = new PdfCosString(value); }
        }

        /// <summary>
        /// Setting this also replaces D with the wrapped dictionary of the new value, or sets D to
        /// null when the value is null.
        /// </summary>
        internal FileSpecification QuoteOptions
        {
            get { return childWindow; }
            set
            {
                childWindow = value;
                if (childWindow != null)
                {
                    logID[PdfNames.D] = childWindow.DisconnectDockingPane;
                }
                else
                {
                    logID[PdfNames.D] = null;
                }
            }
        }
    }
}
