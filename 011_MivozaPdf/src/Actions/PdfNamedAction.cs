using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents an action that executes an action predefined by the viewer application.
    /// </summary>
    public class PdfNamedAction : PdfAction
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfNamedAction"/> class.
        /// </summary>
        public PdfNamedAction()
        {
            this.CosAction[PdfNames.S] = PdfNames.Named;
            // New actions default to NextPage, so /N is always present.
            this.NamedAction = PdfActionName.NextPage;
        }
        internal PdfNamedAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
        }

        /// <summary>
        /// Gets or sets the predefined action name to be executed.
        /// The default value is <see cref="PdfActionName.NextPage"/>.
        /// </summary>
        public PdfActionName NamedAction
        {
            get
            {
                // Unknown or missing names are reported as FirstPage.
                PdfActionName actionName = PdfActionName.FirstPage;
                string cosName = this.CosAction.GetKeyValueAsString("/N", "");
                if (cosName == "/FirstPage")
                    actionName = PdfActionName.FirstPage;
                else if (cosName == "/LastPage")
                    actionName = PdfActionName.LastPage;
                else if (cosName == "/NextPage")
                    actionName = PdfActionName.NextPage;
                else if (cosName == "/PrevPage")
                    actionName = PdfActionName.PrevPage;
                else if (cosName == "/Print")
                    actionName = PdfActionName.Print;

                return actionName;
            }
            set
            {
                // The enum member name becomes the PDF name. For example PrevPage is written as
                // "/PrevPage".
                this.CosAction[PdfNames.N] = PdfNames.GetMatchingName("/" + value.ToString());
            }
        }
    }
}
