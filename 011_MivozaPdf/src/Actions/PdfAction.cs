/*
 * Abstract base for PDF actions: it wraps a COS dictionary, and subclasses read and write their
 * entries straight through it. CreateAction looks at the /S name and builds the matching subclass.
 * The constructor wraps an existing /Next array in a PdfActionCollection, which calls CreateAction
 * on each dictionary element, so a chain of follow-up actions is built recursively. The Actions
 * setter keeps the field and the /Next entry in step.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Specifies the base class for PDF actions.
    /// </summary>
    public abstract class PdfAction
    {
        /// <summary>
        /// Shared backing dictionary; every subclass property reads and writes its entries through
        /// CosAction.
        /// </summary>
        PdfCosDictionary cosAction;
        protected PdfAction()
            : this(new PdfCosDictionary())
        {
        }
        protected PdfAction(PdfCosDictionary cosAction)
        {
            this.cosAction = cosAction;
            // The `as` cast yields null for anything but an array, so a /Next holding a single
            // dictionary leaves nextActions null.
            PdfCosArray actions = cosAction[PdfNames.Next] as PdfCosArray;
            if (actions != null)
            {
                nextActions = new PdfActionCollection(actions);
            }
        }
        PdfActionCollection nextActions;
        /// <summary>
        /// Gets the <see cref="PdfCosDictionary"/> that represents this PDF action.
        /// </summary>
        public PdfCosDictionary CosAction
        {
            get { return cosAction; }
        }
        /// <summary>
        /// Gets or sets actions that should be performed after the action represented by this <see cref="PdfAction"/> object.
        /// </summary>
        public PdfActionCollection Actions
        {
            get { return nextActions; }
            set
            {
                nextActions = value;
                if (value != null)
                {
                    // The collection's own array is stored, so later adds and removes on the
                    // collection change /Next in place with no further assignment.
                    this.cosAction[PdfNames.Next] = value.DisableActivator;
                }
                else
                {
                    this.cosAction[PdfNames.Next] = null;
                }
            }
        }
        /// <summary>
        /// Creates the <see cref="PdfAction"/> from the specified <see cref="PdfCosDictionary"/> that represents this Pdf action.
        /// </summary>
        public static PdfAction CreateAction(PdfCosDictionary cosAction)
        {
            PdfAction pdfAction = null;
            if (cosAction != null)
            {
                // A missing /S gives the default "", which matches no branch below.
                string actionName = cosAction.GetKeyValueAsString("/S", "");
                if (actionName == "/GoTo")
                {
                    pdfAction = new PdfGoToAction(cosAction);
                }
                else if (actionName == "/GoToR")
                {
                    pdfAction = new PdfRemoteGoToAction(cosAction);
                }
                else if (actionName == "/Launch")
                {
                    pdfAction = new PdfLaunchAction(cosAction);
                }
                else if (actionName == "/URI")
                {
                    pdfAction = new PdfUriAction(cosAction);
                }
                else if (actionName == "/JavaScript")
                {
                    pdfAction = new PdfJavaScriptAction(cosAction);
                }
                else if (actionName == "/SubmitForm")
                {
                    pdfAction = new PdfSubmitFormAction(cosAction);
                }
                else if (actionName == "/ResetForm")
                {
                    pdfAction = new PdfResetFormAction(cosAction);
                }
                else if (actionName == "/Hide")
                {
                    pdfAction = new PdfHideAction(cosAction);
                }
                else if (actionName == "/Named")
                {
                    pdfAction = new PdfNamedAction(cosAction);
                }
                else if (actionName == "/GoTo3DView")
                {
                    pdfAction = new PdfGoTo3DViewAction(cosAction);
                }
            }
            // Null for null input or an unrecognised /S; PdfActionCollection inserts this result
            // into its list as it is, including null.
            return pdfAction;
        }
    }
}
