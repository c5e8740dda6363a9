using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents an action that launches an application, usually to display a file.
    /// </summary>
    public class PdfLaunchAction : PdfAction
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfLaunchAction"/> class.
        /// </summary>
        public PdfLaunchAction()
        {
            this.CosAction[PdfNames.S] = PdfNames.Launch;
        }
        internal PdfLaunchAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
        }
        /// <summary>
        /// Gets or sets the file name of the application to be launched or the document to be opened or printed.
        /// </summary>
        public string FileName
        {
            get
            {
                string fileName = "";

                // The Windows entry takes precedence over the file specification and the plain /F
                // string.
                PdfCosDictionary winLaunch = this.CosAction[PdfNames.Win] as PdfCosDictionary;
                if (winLaunch != null)
                {
                    fileName = winLaunch.GetKeyValueAsString("/F", "");
                }

                if (fileName == "")
                {
                    PdfCosDictionary os2Launch = this.CosAction[PdfNames.F] as PdfCosDictionary;
                    if (os2Launch != null)
                    {
                        fileName = os2Launch.GetKeyValueAsString("/F", "");
                    }
                    else
                    {
                        // /F may be a plain string rather than a dictionary.
                        fileName = this.CosAction.GetKeyValueAsString("/F", "");
                    }
                }
                return fileName;
            }
            set
            {
                // The name is written to both the file specification and the Windows entry so that
                // either lookup in the getter finds it.
                PdfCosDictionary os2Launch = this.CosAction[PdfNames.F] as PdfCosDictionary;
                if (os2Launch == null)
                {
                    os2Launch = new PdfCosDictionary();
                    os2Launch[PdfNames.Type] = PdfNames.Filespec;
                    this.CosAction[PdfNames.F] = os2Launch;
                }
                os2Launch[PdfNames.F] = new PdfCosString(value);

                PdfCosDictionary winLaunch = this.CosAction[PdfNames.Win] as PdfCosDictionary;
                if (winLaunch == null)
                {
                    winLaunch = new PdfCosDictionary();
                    this.CosAction[PdfNames.Win] = winLaunch;
                }
                winLaunch[PdfNames.F] = new PdfCosString(value);
            }
        }
        /// <summary>
        /// Gets or sets the paramaters to be supplied to the application named by the FileName property.
        /// </summary>
        public string Parameters
        {
            get
            {
                string pdfParams = "";

                PdfCosDictionary winLaunch = this.CosAction[PdfNames.Win] as PdfCosDictionary;
                if (winLaunch != null)
                {
                    // Parameters are read only from the Windows entry; the empty string means none
                    // are set.
                    pdfParams = winLaunch.GetKeyValueAsString("/P", "");
                }
                return pdfParams;
            }
            set
            {
                PdfCosDictionary winLaunch = this.CosAction[PdfNames.Win] as PdfCosDictionary;
                if (winLaunch == null)
                {
                    winLaunch = new PdfCosDictionary();
                    this.CosAction[PdfNames.Win] = winLaunch;
                }
                winLaunch[PdfNames.P] = new PdfCosString(value);
            }
        }
        /// <summary>
        /// Gets or sets a value indicating whether to open the destination document in a new window.
        /// </summary>
        public bool NewWindow
        {
            get { return this.CosAction.GetKeyValueAsBool("/NewWindow", false); }
            set { this.CosAction[PdfNames.NewWindow] = new PdfCosBoolean(value); }
        }
    }
}
