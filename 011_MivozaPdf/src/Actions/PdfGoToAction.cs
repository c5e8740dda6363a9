using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Destinations;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents a PDF action that changes the view to a specified place in the current document.
    /// </summary>
    public class PdfGoToAction : PdfAction
    {
        PdfDestination currentHandler;
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfGoToAction"/> class.
        /// </summary>
        public PdfGoToAction()
        {
            this.CosAction[PdfNames.S] = PdfNames.GoTo;
        }
        internal PdfGoToAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
            PdfCosArray destArray = cosAction[PdfNames.D] as PdfCosArray;
            if (destArray != null)
            {
                // An integer first element means a page number rather than a page object
                // reference.
                if (destArray[0] is PdfCosNumber)
                {
                    currentHandler = new PdfPageNumberDestination(destArray);
                }
                else
                {
                    currentHandler = new PdfPageDirectDestination(destArray);
                }
            }
            else
            {
                // A string under /D is a named destination looked up in the document; any other
                // kind of value leaves Destination null.
                PdfCosString destString = cosAction[PdfNames.D] as PdfCosString;
                if (destString != null)
                {
                    currentHandler = new PdfNamedDestination();
                    (currentHandler as PdfNamedDestination).CleanWindow = destString;
                }
            }
        }
        /// <summary>
        /// Gets or sets the destination to jump to.
        /// If the Destination property is null, the <see cref="PdfGoToAction"/> effectively does nothing.
        /// </summary>
        public PdfDestination Destination
        {
            get { return currentHandler; }
            set
            {
                // The same instance is ignored, so reassigning it does not rewrite /D.
                if (currentHandler != value)
                {
                    currentHandler = value;

                    if (currentHandler == null)
                    {
                        this.CosAction[PdfNames.D] = null;
                    }
                    else
                    {
                        PdfNamedDestination destString = currentHandler as PdfNamedDestination;
                        if (destString != null)
                        {
                            // A named destination is stored as its string, not as an array.
                            this.CosAction[PdfNames.D] = destString.CleanWindow;
                        }
                        else
                        {
                            this.CosAction[PdfNames.D] = currentHandler.DestinationArray;
                        }
                    }
                }
            }
        }
    }
}
