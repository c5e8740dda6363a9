using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Destinations;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents a PDF action that changes the view to a different PDF document.
    /// </summary>
    public class PdfRemoteGoToAction : PdfAction
    {
        string namedDestination;
        PdfPageNumberDestination currentHandler;
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfRemoteGoToAction"/> class.
        /// </summary>
        public PdfRemoteGoToAction()
        {
            this.CosAction[PdfNames.S] = PdfNames.GoToR;
        }
        internal PdfRemoteGoToAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
            PdfCosArray destArray = cosAction[PdfNames.D] as PdfCosArray;
            if (destArray != null)
            {
                // A /D array here is always read as a page number destination, never as a page
                // reference.
                currentHandler = new PdfPageNumberDestination(destArray);
            }
            else
            {
                PdfCosString destString = cosAction[PdfNames.D] as PdfCosString;
                if (destString != null)
                {
                    // A string destination is kept only as text and is not exposed through
                    // Destination.
                    namedDestination = destString.Value;
                }
            }
        }

        internal string CleanWindow
        {
            get { return namedDestination; }
        }
        /// <summary>
        /// Gets or sets the destination in the target document to jump to. 
        /// The target document must be provided by the value 
        /// of the <see cref="PdfRemoteGoToAction.FileName"/> property.
        /// </summary>
        public PdfPageNumberDestination Destination
        {
            get { return currentHandler; }
            set
            {
                // The same instance is ignored, so reassigning it leaves /D untouched.
                if (currentHandler != value)
                {
                    currentHandler = value;
                    if (currentHandler == null)
                    {
                        this.CosAction[PdfNames.D] = null;
                    }
                    else
                    {
                        this.CosAction[PdfNames.D] = currentHandler.DestinationArray;
                    }
                }
            }
        }
        /// <summary>
        /// Gets or sets the name of a file.
        /// </summary>
        public string FileName
        {
            get
            {
                string fileName = "";
                PdfCosDictionary fileSpec = this.CosAction[PdfNames.F] as PdfCosDictionary;
                if (fileSpec != null)
                {
                    fileName = fileSpec.GetKeyValueAsString("/F", "");
                    if (fileName == "")
                    {
                        // /UF is used only when the /F entry of the file specification is empty.
                        fileName = fileSpec.GetKeyValueAsString("/UF", "");
                    }
                }
                else
                {
                    fileName = this.CosAction.GetKeyValueAsString("/F", "");
                }
                return fileName;
            }
            set
            {
                PdfCosDictionary fileSpec = this.CosAction[PdfNames.F] as PdfCosDictionary;
                if (fileSpec == null)
                {
                    fileSpec = new PdfCosDictionary();
                    fileSpec[PdfNames.Type] = PdfNames.Filespec;
                    this.CosAction[PdfNames.F] = fileSpec;
                }
                // Only /F is written; an existing /UF entry is left unchanged.
                fileSpec[PdfNames.F] = new PdfCosString(value);
            }
        }
        /// <summary>
        /// Gets or sets a value indicating whether to open the destination document in a new window.
        /// <para>True to open a new window; false to replace the current document in the existing window</para>
        /// </summary>
        public bool NewWindow
        {
            get { return this.CosAction.GetKeyValueAsBool("/NewWindow", false); }
            set { this.CosAction[PdfNames.NewWindow] = new PdfCosBoolean(value); }
        }
    }
}
